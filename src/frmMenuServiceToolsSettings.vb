Imports System.Reflection

''' <summary>
''' Service tools › Engineer settings: the config.service flags (On/Off), the purity formula, the
''' lamp idle time and the set-temperature limits. Saved with config.service.save() on closing
''' when something changed.
''' </summary>
Public Class frmMenuServiceToolsSettings
    Inherits frm_UIMenuTemplate

    ''' <summary>The On/Off fields of config.service in row order (rows 0-7, names 830-837).</summary>
    Private Shared ReadOnly flagfields() As String = {"networkcomms", "alwaysprintheader", "usezebraprinter", "autocalib", "homeonwavelenchange", "recordrawdata", "recordtempdata", "tempminitrace"}
    ''' <summary>
    ''' A copy of config.service taken when the screen opens; MenuClosing compares against it to
    ''' decide whether to save.
    ''' </summary>
    Private before As New classconfig.classservice

    Private Function flag(ByVal row As Integer) As FieldInfo
        ' The field is found by name, so each entry in flagfields must match a public field of
        ' classservice exactly, or GetField returns Nothing and the following GetValue or SetValue
        ' fails.
        Return GetType(classconfig.classservice).GetField(flagfields(row))
    End Function

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        ' Taken only at init, so each redraw does not overwrite the snapshot with edits already
        ' made.
        If init Then config.service.copycontents(before)
        menus.title = lang.titles(87)
        Dim onoff As Integer = classmenu.menuflags.value Or classmenu.menuflags.showoptions
        For i As Integer = 0 To flagfields.Length - 1
            ' Any non-zero field value shows as values(3) (On), zero as values(2) (Off).
            menus.item(i).setup(lang.names(830 + i), onoff, lang.values(If(CInt(flag(i).GetValue(config.service)) <> 0, 3, 2)), 0)
        Next
        ' purityequ 0, 1 or 2 selects labels 255, 256 or 257.
        menus.item(8).setup(lang.names(838), onoff, lang.values(255 + config.service.purityequ), 0)
        menus.item(9).setup(lang.names(839), classmenu.menuflags.value, config.service.lampidleoffsecs.ToString, 0)
        menus.item(10).setup(lang.names(840), classmenu.menuflags.value, config.service.mincontroltemp.ToString("0.0"), 0)
        menus.item(11).setup(lang.names(841), classmenu.menuflags.value, config.service.maxcontroltemp.ToString("0.0"), 0)
        menus.count = 12
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Dim value As Double
        Select Case menus.curpos
            Case 0 To 8
                ' Rows 0 to 7 toggle a flag and row 8 steps the purity formula, the same as Left
                ' or Right.
                MenuLeftRight(name)
            Case 9
                value = config.service.lampidleoffsecs
                ' The idle time may be entered from 0 to 36000 seconds and is stored rounded to a
                ' whole number.
                numin.showdialoglimitedrange(name, name, value, 128, "", False, False, False, 0, 36000)
                If numin.action = classnumin.actionresults.entered Then config.service.lampidleoffsecs = CInt(value)
            Case 10
                value = config.service.mincontroltemp
                ' Each limit bounds the other, so min never passes max: with min 15.0 and max
                ' 40.0, min may be entered from 0 to 40 and max from 15 to 99.
                numin.showdialoglimitedrange(name, name, value, 128, "", True, False, False, 0, config.service.maxcontroltemp)
                If numin.action = classnumin.actionresults.entered Then config.service.mincontroltemp = CSng(value)
            Case 11
                value = config.service.maxcontroltemp
                numin.showdialoglimitedrange(name, name, value, 128, "", True, False, False, config.service.mincontroltemp, 99)
                If numin.action = classnumin.actionresults.entered Then config.service.maxcontroltemp = CSng(value)
        End Select
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        If menus.curpos < flagfields.Length Then
            ' The flag is read as a number and written back as a Byte 0 or 1, so any non-zero
            ' value turns Off.
            flag(menus.curpos).SetValue(config.service, CByte(If(CInt(flag(menus.curpos).GetValue(config.service)) <> 0, 0, 1)))
        ElseIf menus.curpos = 8 Then
            ' Left steps back, Right and a selection step on, through the formulas 0-2.
            config.service.purityequ = (config.service.purityequ + If(menus.action = classmenu.menuaction.left, 2, 1)) Mod 3
        End If
    End Sub

    Protected Overrides Sub MenuClosing()
        ' A flag toggled and toggled back leaves no difference, so nothing is saved or logged.
        If config.service.different(before) Then
            config.service.save()
            syslog.add(classsyslog.types.LOGENTRY_CONFIG, "Engineer settings changed.")
        End If
    End Sub

End Class
