''' <summary>
''' Setup > Reading (also held Read on the display): repeat reading, the refractometer link and
''' temperature control. The groups changed are saved and logged when the screen closes.
''' </summary>
Public Class frmMenuSetupReading
    Inherits frm_UIMenuTemplate

    ''' <summary>
    ''' Set when the recurrence is stepped or a port number is entered; MenuClosing then saves
    ''' config.read and logs it.
    ''' </summary>
    Dim readchanged As Boolean
    ''' <summary>
    ''' Kept apart from readchanged so that only the group that was touched is saved and logged.
    ''' </summary>
    Dim tempchanged As Boolean

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        ' Both flags are cleared only when the screen opens; redraws after each change keep them.
        If init Then readchanged = False : tempchanged = False
        menus.title = lang.names(17)
        ' Recurrence 0 or 1 picks values(2) or values(3), the Off and On labels.
        menus.item(0).setup(lang.names(731), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(2 + config.read.recurrence), 0)
        ' Port 0 means no refractometer is linked, and purity constants are typed in.
        menus.item(1).setup(lang.names(732), classmenu.menuflags.value, If(config.read.rfmport > 0, config.read.rfmport.ToString, lang.values(2)), 0)
        menus.item(2).setup(lang.names(733), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If(config.temp.mode <> 0, 3, 2)), 0)
        menus.count = 3
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If name = lang.names(732) Then
            ' The entry is written straight into config.read.rfmport, bounded 0 to 255.
            numin.showdialoglimitedrange(name, name, config.read.rfmport, 128, lang.dialogs(723), False, False, False, 0, 255)
            ' The Or keeps an earlier change marked when a later entry is cancelled.
            readchanged = readchanged Or numin.action = classnumin.actionresults.entered
        Else
            MenuLeftRight(name)
        End If
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        If name = lang.names(731) Then
            menus.togglesetting(config.read.recurrence, 0, 1, menus.action)
            readchanged = True
        ElseIf name = lang.names(733) Then
            ' Any nonzero mode reads as on; a press always leaves 0 or 1.
            config.temp.mode = If(config.temp.mode <> 0, 0, 1)
            tempchanged = True
        End If
    End Sub

    Protected Overrides Sub MenuClosing()
        If readchanged Then
            config.read.save()
            syslog.add(classsyslog.types.settings, "Reading settings changed. (recurrence " & config.read.recurrence.ToString & ", refractometer port " & config.read.rfmport.ToString & ")")
        End If
        If tempchanged Then
            config.temp.save()
            syslog.add(classsyslog.types.settings, "Temperature control " & If(config.temp.mode <> 0, "ON", "OFF") & ".")
        End If
    End Sub
End Class
