''' <summary>
''' Main menu, opened by the display's Menu button: Data, Calibration, Setup, Information,
''' Maintenance and Power. A row the logged-in user has no right for shows a grey or padlock icon
''' and asks for a login (globals.login) before it opens.
''' </summary>
Public Class frmMenu
    Inherits frm_UIMenuTemplate

    ''' <summary>True when the logged-in user holds any of the given rights.</summary>
    Friend Shared Function hasright(ByVal right As classusers.enumrights) As Boolean
        Return users.loggedin > 0 AndAlso (users.member(users.loggedin).rights And right) <> 0
    End Function

    ''' <summary>The right is held already, or a login with it succeeds (titled by the row).</summary>
    Friend Shared Function allowed(ByVal right As classusers.enumrights, ByVal title As String) As Boolean
        If hasright(right) Then Return True
        menus.title = title
        Return login(right)
    End Function

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.titles(1)
        menus.item(0).setup(lang.titles(55), 0, "", If(hasright(classusers.enumrights.data), MENUICONS_DATA, MENUICONS_DATAGREY))
        menus.item(1).setup(lang.titles(2), 0, "", If(hasright(classusers.enumrights.cal), MENUICONS_CALIB, MENUICONS_CALIBGREY))
        menus.item(2).setup(lang.names(686), 0, "", If(hasright(classusers.enumrights.setup Or classusers.enumrights.users), MENUICONS_SETUP, MENUICONS_PADLOCK))
        menus.item(3).setup(lang.names(4), 0, "", MENUICONS_INFO)
        menus.item(4).setup(lang.names(289), 0, "", MENUICONS_TOOLS)
        menus.item(5).setup(lang.names(687), 0, "", If(hasright(classusers.enumrights.power), MENUICONS_POWER, MENUICONS_PADLOCK))
        menus.count = 6
        globalheadericon = MENUICONS_MAIN
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case name
            Case lang.titles(55)
                If allowed(classusers.enumrights.data, name) Then frmMenuData.ShowDialog()
            Case lang.titles(2)
                If allowed(classusers.enumrights.cal, name) Then frmMenuCalibration.ShowDialog()
            Case lang.names(686)
                If allowed(classusers.enumrights.setup Or classusers.enumrights.users, name) Then frmMenuSetup.ShowDialog()
            Case lang.names(4)
                frmMenuHelpData.ShowDialog()
            Case lang.names(289)
                frmMenuMaintenanceService.standbymode = False
                frmMenuMaintenanceService.ShowDialog()
            Case lang.names(687)
                If allowed(classusers.enumrights.power, name) Then switchoff()
        End Select
    End Sub

    ''' <summary>
    ''' Switches the instrument off as holding Menu on the display does: after the confirmation the
    ''' display closes, and the start's poweroff stops the read and switches TEC, lamp and fans off.
    ''' </summary>
    Private Sub switchoff()
        If msgpopup.showdialogicons(lang.dialogs(10), lang.dialogsnext(31), lang.keyrefsmuli(18, 19), 5, True, , , MENUICONS_GREENTICK, MENUICONS_REDCROSS) = 1 Then
            syslog.add(classsyslog.types.system, "Instrument switched OFF.")
            menus.quittomeasurementdisplay = True
            ' The display closes as soon as its Menu handler returns, as at the end of a held Menu.
            frmMeasDisp.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub
End Class
