Public Module optics
    Public Class classoptics
    End Class
    Public Class classcalib
        Public Class classcalibwavelen
        End Class
    End Class
End Module
