Public Class frmMenuSetupSystemTimeSet
    Inherits frm_UIMenuTemplate
End Class
