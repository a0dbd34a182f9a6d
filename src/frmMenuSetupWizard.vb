Public Class frmMenuSetupWizard
    Inherits frm_UIMenuTemplate
End Class
