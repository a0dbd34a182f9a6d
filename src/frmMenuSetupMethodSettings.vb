''' <summary>
''' Methods > Settings (or Setup > Methods while methods are off): methods on or off, hiding the
''' "normal" and "span" methods, choosing a method from the list or by its number
''' (frm_UIMethodNumEntry on the display), and the method list as a PDF. The caller saves.
''' </summary>
Public Class frmMenuSetupMethodSettings
    Inherits frm_UIMenuTemplate

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        ' The other rows only matter while methods are in use.
        Dim f As Integer = If(methods.usemethods <> 0, classmenu.menuflags.value Or classmenu.menuflags.showoptions, classmenu.menuflags.value Or classmenu.menuflags.showoptions Or classmenu.menuflags.disabled)
        menus.title = lang.titles(75)
        menus.item(0).setup(lang.names(737), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If(methods.usemethods <> 0, 3, 2)), 0)
        menus.item(1).setup(lang.names(738), f, lang.values(If(methods.hidenom <> 0, 3, 2)), 0)
        menus.item(2).setup(lang.names(739), f, lang.values(220 + Math.Min(CInt(methods.selectmeth), 1)), 0)
        menus.item(3).setup(lang.names(740), f And classmenu.menuflags.disabled, "", 0)
        menus.count = 4
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If name = lang.names(740) Then
            Dim ok As Boolean = pdfoutput.outputmethodlist("", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_MethodList.pdf")
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(If(ok, 721, 722)), lang.keyrefs(1), If(ok, globalicons.info, globalicons.warning))
        Else
            MenuLeftRight(name)
        End If
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        If name = lang.names(737) Then
            methods.usemethods = If(methods.usemethods <> 0, 0, 1)
        ElseIf name = lang.names(738) Then
            methods.hidenom = If(methods.hidenom <> 0, 0, 1)
        ElseIf name = lang.names(739) Then
            methods.selectmeth = If(methods.selectmeth <> 0, 0, 1)
        End If
        ' The selected method must stay one that the display can show.
        If Not methods.validateselectedmethod() Then methods.initselectedmethod()
    End Sub
End Class
