''' <summary>
''' System log filter: one on/off row per event type (Calibration, Configuration, Error, Power,
''' Information, Security). filter is the 6-bit mask of frmMenuDataSyslogOptions, row n being bit
''' n; 63 shows every type. The caller reads filter back unless Home was pressed.
''' </summary>
Public Class frmMenuDataSyslogOptionsFilter
    Inherits frm_UIMenuTemplate
    Public filter As Long = 63

    ''' <summary>
    ''' Turns event type bit on or off. The last type left on stays on, because a mask of 0 would
    ''' leave the log query without a condition.
    ''' </summary>
    Public Shared Function togglefilter(ByVal filter As Long, ByVal bit As Integer) As Long
        Dim newfilter As Long = filter Xor (1L << bit)
        If (newfilter And 63) = 0 Then Return filter
        Return newfilter
    End Function

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.names(204)
        For i As Integer = 0 To 5
            ' Names 680-685 follow the bit order; values(2)/(3) are the off/on labels.
            menus.item(i).setup(lang.names(680 + i), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(2 + ((filter >> i) And 1)), 0)
        Next
        menus.count = 6
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        filter = togglefilter(filter, menus.curpos)
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        filter = togglefilter(filter, menus.curpos)
    End Sub
End Class
