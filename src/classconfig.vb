Public Class classconfig
    Public Class classrecord
        Public Enum sortorder
            oldestfirst
            newestfirst
        End Enum
    End Class
    Public Class classdatetime
    End Class
End Class
