Public Class classinstrument
    Public Class classInformation
    End Class
End Class
Public Class classsoftware
End Class
