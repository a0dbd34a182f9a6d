''' <summary>
''' Data menu: saved results, system log, local PDF export and memory backup to USB.
''' </summary>
Public Class frmMenuData
    Inherits frm_UIMenuTemplate
End Class
