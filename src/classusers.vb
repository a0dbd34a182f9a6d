Public Class classusers
    Public Enum enumrights
        changeprod = 1
    End Enum
    Public Enum protectionlevels
        med
        high_cfr
        custom
    End Enum
    Public Enum selectiontypes
        userpin
        pinonly
    End Enum
    Public Class classmember
    End Class
End Class
