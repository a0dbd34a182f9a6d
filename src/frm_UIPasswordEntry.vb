Public Class frm_UIPasswordEntry
    Inherits Form
    Public Enum passwordentryresult
        quit
        enter
        change
    End Enum
End Class
