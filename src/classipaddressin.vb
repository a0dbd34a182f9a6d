Public Class classipaddressin
    Public Enum ipaddressinaction
        quit
        enter
    End Enum
End Class
