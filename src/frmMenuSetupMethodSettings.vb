Public Class frmMenuSetupMethodSettings
    Inherits frm_UIMenuTemplate
End Class
