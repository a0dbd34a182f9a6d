''' <summary>
''' System log filter: one on/off row per event type. filter is a 6-bit mask, 63 = all.
''' </summary>
Public Class frmMenuDataSyslogOptionsFilter
    Inherits frm_UIMenuTemplate
    Public filter As Long = 63
End Class
