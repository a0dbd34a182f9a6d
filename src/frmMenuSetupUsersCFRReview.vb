''' <summary>
''' Review of a new user before it is created under high_cfr protection: the login name and the
''' real name, then Accept (DialogResult.Yes) or Decline (No). Quit and Home decline as well.
''' </summary>
Public Class frmMenuSetupUsersCFRReview
    Inherits frm_UIMenuTemplate

    Public username As String = ""
    Public actname As String = ""

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.titles(63)
        menus.item(0).setup(lang.names(160), classmenu.menuflags.value Or classmenu.menuflags.disabled, username, 0)
        menus.item(1).setup(lang.names(161), classmenu.menuflags.value Or classmenu.menuflags.disabled, actname, 0)
        menus.item(2).setup(lang.dialogs(650), classmenu.menuflags.disabled, "", 0)
        menus.item(3).setup(lang.names(648), 0, "", globalicons.tick)
        menus.item(4).setup(lang.names(649), 0, "", globalicons.stop)
        menus.count = 5
        globalheadericon = globalicons.info
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If menus.curpos = 3 Then
            syslog.add(classsyslog.types.security_changes, "User " & username & " (" & actname & ") reviewed and accepted.")
            DialogResult = Windows.Forms.DialogResult.Yes
        ElseIf menus.curpos = 4 Then
            DialogResult = Windows.Forms.DialogResult.No
        End If
    End Sub
End Class
