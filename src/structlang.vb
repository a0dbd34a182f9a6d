Public Class structlang
End Class
