Public Class frmMenuSetupRecording
    Inherits frm_UIMenuTemplate
End Class
