''' <summary>
''' The rights of member userindex, one row each, On or Off. Selecting a row flips
''' that right's bit in users.member(userindex).rights; the caller saves the member.
''' </summary>
Public Class frmMenuSetupUsersRights
    Inherits frm_UIMenuTemplate

    Public userindex As Integer
    ''' <summary>The rights in row order; row i is captioned lang.names(640 + i).</summary>
    Private Shared ReadOnly rowrights() As classusers.enumrights = {classusers.enumrights.changeprod, classusers.enumrights.zero, classusers.enumrights.cal, classusers.enumrights.method, classusers.enumrights.data, classusers.enumrights.power, classusers.enumrights.setup, classusers.enumrights.users}

    Private picMenu7 As New PictureBox

    ''' <summary>Eight rights need eight rows: here they are 68 pixels high and 74 apart, so all fit above Quit.</summary>
    Public Sub New()
        picMenu7.Tag = 7
        AddHandler picMenu7.MouseDown, AddressOf picMenuItems_MouseDown
        AddHandler picMenu7.MouseUp, AddressOf picMenuItems_MouseUp
        AddHandler picMenu7.Click, AddressOf picMenuItems_Click
        picMenuItems.Add(picMenu7)
        Controls.Add(picMenu7)
        For i As Integer = 0 To picMenuItems.Count - 1
            picMenuItems(i).SetBounds(16, 94 + 74 * i, 448, 68)
        Next
    End Sub

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.titles(62) & " " & users.member(userindex).name
        For i As Integer = 0 To rowrights.Length - 1
            ' values(2) and values(3) are the Off and On labels.
            menus.item(i).setup(lang.names(640 + i), classmenu.menuflags.value, lang.values(If((users.member(userindex).rights And rowrights(i)) <> 0, 3, 2)), 0)
        Next
        menus.count = rowrights.Length
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        users.member(userindex).rights = users.member(userindex).rights Xor rowrights(menus.curpos)
    End Sub
End Class
