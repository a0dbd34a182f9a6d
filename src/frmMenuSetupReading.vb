Public Class frmMenuSetupReading
    Inherits frm_UIMenuTemplate
End Class
