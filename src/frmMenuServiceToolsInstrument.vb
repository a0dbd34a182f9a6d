''' <summary>
''' Service tools › Instrument: serial number, model, chassis and the notes list (instrument.modlist,
''' tab-separated or "none"), saved with instrument.save() when the screen closes after a change.
''' </summary>
Public Class frmMenuServiceToolsInstrument
    Inherits frm_UIMenuTemplate

    ''' <summary>
    ''' Reset when the screen opens and set by any edit that alters a field; MenuClosing saves and
    ''' logs only when it is set.
    ''' </summary>
    Private changed As Boolean

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then changed = False
        menus.title = lang.titles(86)
        menus.item(0).setup(lang.names(820), classmenu.menuflags.value, instrument.serialno, 0)
        menus.item(1).setup(lang.names(821), classmenu.menuflags.value, instrument.model, 0)
        menus.item(2).setup(lang.names(822), classmenu.menuflags.value, instrument.chassis, 0)
        menus.item(3).setup(lang.names(823), classmenu.menuflags.value, If(instrument.modlist = "none", "", instrument.modlist.Split(vbTab)(0)), 0)
        menus.count = 4
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case menus.curpos
            Case 0
                ' entertext is placed first so it always runs; Or keeps an earlier change when
                ' this entry alters nothing.
                changed = frmMenuServiceToolsDefault.entertext(name, instrument.serialno, 16) Or changed
            Case 1
                ' The model needs at least three characters (the code takes Substring(3) of it).
                Dim model As String = instrument.model
                ' And evaluates both sides in order, so the length check sees the newly entered
                ' text; an entry such as "AB" is dropped and the model is left as it was.
                If frmMenuServiceToolsDefault.entertext(name, model, 16) And model.Length >= 3 Then
                    instrument.model = model
                    changed = True
                End If
            Case 2
                changed = frmMenuServiceToolsDefault.entertext(name, instrument.chassis, 16) Or changed
            Case 3
                Dim notes As String = instrument.modlist
                editStringList(name, notes, 10, "", True, False, 24)
                ' An emptied list is stored as "none", matching how row 3 shows it as blank.
                If notes = "" Then notes = "none"
                ' The comparison is made before the assignment so it sees the old list.
                changed = changed Or notes <> instrument.modlist
                instrument.modlist = notes
        End Select
    End Sub

    Protected Overrides Sub MenuClosing()
        If changed Then
            instrument.save()
            syslog.add(classsyslog.types.LOGENTRY_CONFIG, "Instrument identity changed: " & instrument.model & " " & instrument.serialno & ".")
        End If
    End Sub

End Class
