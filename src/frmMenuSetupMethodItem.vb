Public Class frmMenuSetupMethodItem
    Inherits frm_UIMenuTemplate
    Public titletype As Integer
    Public allowdelete As Boolean
    Public allowadvanced As Boolean
    Public buttonheld As Boolean
    Public deletemethod As Boolean
End Class
