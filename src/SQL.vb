Public Module SQL
End Module
Public Class sqlcommon
End Class
