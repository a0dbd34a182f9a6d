Public Class classMaintenance
    Public Class classServiceInspection
        Public Class classEvent
        End Class
    End Class
End Class
