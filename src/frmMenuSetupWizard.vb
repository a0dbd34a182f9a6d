''' <summary>
''' Setup > General: the language, chosen from the languages found by lang.loadavailable and loaded
''' at once, and the colour of the buttons (buttoncolouropt); both are kept in config.general.
''' </summary>
Public Class frmMenuSetupWizard
    Inherits frm_UIMenuTemplate

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.names(12)
        menus.item(0).setup(lang.names(720), classmenu.menuflags.value, lang.loaded.ToUpper, 0)
        menus.item(1).setup(lang.names(721), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(190 + buttoncolouropt), 0)
        menus.count = 2
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If name = lang.names(720) Then
            lang.loadavailable(True)
            ' IndexOf gives -1 when the loaded language is not in the list, and Max turns that
            ' into 0, so the list opens on its first entry.
            Dim sel As Integer = Math.Max(0, Array.IndexOf(lang.available, lang.loaded.ToUpper))
            alist.autolistfromarray(sel, name, lang.available, False, True)
            ' sel is read back as the entry picked in the list. A language is loaded only when the
            ' list was closed by a selection and the selection differs from the loaded language.
            If alist.action = classalist.actionresult.selected AndAlso lang.available(sel).ToLower <> lang.loaded Then
                If lang.loadlanguage(lang.available(sel)) Then syslog.add(classsyslog.types.settings, "Language changed to " & lang.loaded.ToUpper & ".")
            End If
        ElseIf name = lang.names(721) Then
            ' The eight colour names start at lang.values(190), the same base that row 1 uses to
            ' show buttoncolouropt.
            alist.autolist(buttoncolouropt, name, 190, 8)
        End If
    End Sub

    Protected Overrides Sub MenuClosing()
        ' The language was already loaded when it was selected. Here both settings are written to
        ' config.general once, as the screen closes through Quit or Home.
        config.general.language = lang.loaded.ToUpper
        config.general.buttoncolour = buttoncolouropt
        config.general.save()
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        ' Left and Right step buttoncolouropt by 1 within BUTTONCOLOUR_GREY to BUTTONCOLOUR_BROWN.
        If name = lang.names(721) Then menus.incrementsetting(buttoncolouropt, BUTTONCOLOUR_GREY, BUTTONCOLOUR_BROWN, 1, menus.action)
    End Sub
End Class
