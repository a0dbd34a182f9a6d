Partial Module modpolarimeter
    Public Class classThreadFullRead
        Public Enum readtypes As Byte
            measurement
            zero
            span
        End Enum
        Public Enum stages
            idle
            opening
            lightsourcewarming
            changefilter
            stabilising
            measure
            collectandprocess
            homing
            finished
        End Enum
    End Class
End Module
