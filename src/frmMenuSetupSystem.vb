Public Class frmMenuSetupSystem
    Inherits frm_UIMenuTemplate
End Class
