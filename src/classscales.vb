Public Class classscales
    Public Class classscale
    End Class
End Class
Public Class classtcs
    Public Class classtc
    End Class
End Class
