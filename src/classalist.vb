Public Class classalist
    Public Enum actionresult
        none
        quit
        selected
        held
        quitheld
        optA
        optB
    End Enum
    Public Class classitem
    End Class
End Class
