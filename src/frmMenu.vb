''' <summary>
''' Main menu, opened by the display's Menu button.
''' </summary>
Public Class frmMenu
    Inherits frm_UIMenuTemplate
End Class
