''' <summary>
''' Setup > Recording (also held Record on the display). Page 0 holds config.record: mode, printer
''' (with its IP address), CSV output and record after read. Page 1, Traceability, holds config.glp:
''' the operator and batch prompts, auto-increment and what is remembered. Each page saves and logs
''' its group when it closes.
''' </summary>
Public Class frmMenuSetupRecording
    Inherits frm_UIMenuTemplate

    ''' <summary>
    ''' 0 for the recording page, 1 for Traceability; the lang.names(730) row opens a second
    ''' instance with page 1.
    ''' </summary>
    Public page As Integer
    ''' <summary>
    ''' Cleared when the page opens and set by a confirmed list choice, the printer row or any arrow
    ''' press; MenuClosing saves only when it is set.
    ''' </summary>
    Dim changed As Boolean

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then changed = False
        If page = 0 Then
            menus.title = lang.names(301)
            ' Mode 0 to 5 shows values(198) to values(203), the same list autolist offers with
            ' base 198 and six entries.
            menus.item(0).setup(lang.names(722), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(198 + config.record.mode), 0)
            Dim p As String = lang.values(115 + config.record.printer)
            ' A network printer shows its IP address in place of the type name.
            If config.record.printer = classrecord.printertype.network Then p = config.record.printeripaddress.ToString
            menus.item(1).setup(lang.names(723), classmenu.menuflags.value, p, 0)
            menus.item(2).setup(lang.names(724), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(204 + config.record.csv), 0)
            menus.item(3).setup(lang.names(725), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If(config.record.recordafterread <> 0, 3, 2)), 0)
            menus.item(4).setup(lang.names(730), 0, "", 0)
            menus.count = 5
        Else
            menus.title = lang.names(730)
            menus.item(0).setup(lang.names(726), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(208 + config.glp.loguser), 0)
            menus.item(1).setup(lang.names(727), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(212 + config.glp.batch), 0)
            ' Auto-increment only acts on numbered batches.
            menus.item(2).setup(lang.names(728), If(config.glp.batch = 1, classmenu.menuflags.value Or classmenu.menuflags.showoptions, classmenu.menuflags.value Or classmenu.menuflags.showoptions Or classmenu.menuflags.disabled), lang.values(If(config.glp.autoincr <> 0, 3, 2)), 0)
            menus.item(3).setup(lang.names(729), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(216 + config.glp.rememberlast), 0)
            menus.count = 4
        End If
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If name = lang.names(722) Then
            ' Each list call passes the base index and entry count used for the row's label, so
            ' the list and the row show the same text.
            alist.autolist(config.record.mode, name, 198, 6)
        ElseIf name = lang.names(723) Then
            ' The printer row counts as a change whatever selectprinter returns, as the test below
            ' shows.
            selectprinter(config.record.printer, config.record.printeripaddress, name)
        ElseIf name = lang.names(724) Then
            alist.autolist(config.record.csv, name, 204, 4)
        ElseIf name = lang.names(726) Then
            alist.autolist(config.glp.loguser, name, 208, 4)
        ElseIf name = lang.names(727) Then
            alist.autolist(config.glp.batch, name, 212, 4)
        ElseIf name = lang.names(729) Then
            alist.autolist(config.glp.rememberlast, name, 216, 4)
        ElseIf name = lang.names(730) Then
            Using f As New frmMenuSetupRecording
                f.page = 1
                f.ShowDialog()
            End Using
            ' The subpage has saved its own group on closing, so the action is reset and Exit Sub
            ' leaves changed alone.
            menus.action = classmenu.menuaction.none
            Exit Sub
        Else
            ' Rows without a list act as an arrow press; MenuLeftRight sets changed itself.
            MenuLeftRight(name)
            Exit Sub
        End If
        ' A list left without a choice marks nothing, so opening the mode list and backing out
        ' saves nothing.
        changed = changed Or alist.action = classalist.actionresult.selected Or name = lang.names(723)
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        ' The action, left or right, gives incrementsetting its direction.
        Dim a As classmenu.menuaction = menus.action
        If name = lang.names(722) Then
            menus.incrementsetting(config.record.mode, 0, 5, 1, a)
        ElseIf name = lang.names(724) Then
            menus.incrementsetting(config.record.csv, 0, 3, 1, a)
        ElseIf name = lang.names(725) Then
            config.record.recordafterread = If(config.record.recordafterread <> 0, 0, 1)
        ElseIf name = lang.names(726) Then
            menus.incrementsetting(config.glp.loguser, 0, 3, 1, a)
        ElseIf name = lang.names(727) Then
            menus.incrementsetting(config.glp.batch, 0, 3, 1, a)
        ElseIf name = lang.names(728) Then
            config.glp.autoincr = If(config.glp.autoincr <> 0, 0, 1)
        ElseIf name = lang.names(729) Then
            menus.incrementsetting(config.glp.rememberlast, 0, 3, 1, a)
        End If
        ' Set for any row that reaches here, even one that changed nothing, so a save and log
        ' entry follow on close.
        changed = True
    End Sub

    Protected Overrides Sub MenuClosing()
        If Not changed Then Exit Sub
        ' The page decides the group: page 0 saves config.record, page 1 config.glp.
        If page = 0 Then
            config.record.save()
            syslog.add(classsyslog.types.settings, "Recording settings changed. (mode " & config.record.mode.ToString & ", printer " & config.record.printer.ToString & ", csv " & config.record.csv.ToString & ")")
        Else
            config.glp.save()
            syslog.add(classsyslog.types.settings, "Traceability settings changed. (user " & config.glp.loguser.ToString & ", batch " & config.glp.batch.ToString & ")")
        End If
    End Sub
End Class
