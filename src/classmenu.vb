Public Class classmenu
    Public Enum menuaction
        none
        quit
        selected
        left
        right
    End Enum
    Public Enum menuflags
        value = 1
        showoptions = 2
        disabled = 4
    End Enum
    Public Enum itemflags
        value = 1
        changevalueonly = 2
        editvalue = 4
    End Enum
End Class
