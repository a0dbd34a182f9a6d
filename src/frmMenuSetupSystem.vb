''' <summary>
''' Setup > System: date and time (frmMenuSetupSystemTime), remote commands over the network (the
''' TCP server on port 23, started or stopped at once) and ActiveSync.
''' </summary>
Public Class frmMenuSetupSystem
    Inherits frm_UIMenuTemplate

    ''' <summary>
    ''' No state is kept; every redraw reads the two switches from config.service.
    ''' </summary>
    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.names(18)
        menus.item(0).setup(lang.names(734), 0, "", 0)
        ' networkcomms and activesyncenabled read as on for any nonzero value.
        menus.item(1).setup(lang.names(735), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If(config.service.networkcomms <> 0, 3, 2)), 0)
        menus.item(2).setup(lang.names(736), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If(config.service.activesyncenabled <> 0, 3, 2)), 0)
        menus.count = 3
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If name = lang.names(734) Then
            ' The date/time form is shown modally; the action is then reset so this page stays
            ' open.
            frmMenuSetupSystemTime.ShowDialog()
            menus.action = classmenu.menuaction.none
        Else
            MenuLeftRight(name)
        End If
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        If name = lang.names(735) Then
            ' The flag is flipped first, so the test below acts on the new state.
            config.service.networkcomms = If(config.service.networkcomms <> 0, 0, 1)
            If config.service.networkcomms <> 0 Then
                ' As at power-up, the server only starts with the network connected.
                If Not (EthernetConnected() AndAlso TCPServerStart()) Then msgpopup.showdialog(lang.dialogs(9), lang.dialogs(724), lang.keyrefs(1), globalicons.warning)
            Else
                ' Turning remote commands off stops the server at once.
                TCPServerStop()
            End If
            ' The setting is saved even when the server failed to start, so it remains on.
            config.service.save()
            syslog.add(classsyslog.types.settings, "Network remote commands " & If(config.service.networkcomms <> 0, "ENABLED", "DISABLED") & ".")
        ElseIf name = lang.names(736) Then
            config.service.activesyncenabled = If(config.service.activesyncenabled <> 0, 0, 1)
            ' This branch applies the ActiveSync choice through activesyncenableupdateregistry and
            ' does not call config.service.save.
            config.service.activesyncenableupdateregistry()
            syslog.add(classsyslog.types.settings, "ActiveSync " & If(config.service.activesyncenabled <> 0, "ENABLED", "DISABLED") & ".")
        End If
    End Sub
End Class
