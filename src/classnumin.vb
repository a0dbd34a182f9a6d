Public Class classnumin
    Public Enum actionresults
        quit
        entered
    End Enum
End Class
