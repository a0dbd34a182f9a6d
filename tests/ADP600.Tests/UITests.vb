''' <summary>
''' The shared menu, list and number entry driven through the actions their screens feed in:
''' select, scrolling, Left/Right on a row with arrows, a number outside its range, quit and home.
''' </summary>
Public Class UITests
    <Fact>
    Public Sub MenuScrollsStepsArrowRowsAndRefusesDisabledRows()
        StartProgram()
        Dim m As New classmenu
        m.presetmenu(29, True)                       ' Login settings: 9 rows
        Assert.Equal(9, m.count)
        ' Eight steps down from row 0 reach the last of nine rows; with seven visible, the top
        ' moves to 8 - 6 = 2.
        For i As Integer = 1 To 8 : m.Menu_Down() : Next
        Assert.Equal(8, m.curpos)
        Assert.Equal(2, m.toppos)                    ' seven rows on the screen
        For i As Integer = 1 To 8 : m.Menu_Up() : Next
        Assert.Equal(0, m.toppos)
        ' The row's Tag holds its row index, which buttonid returns for an enabled row.
        Dim row As New PictureBox With {.Width = 448, .Height = 76, .Tag = 1}
        Assert.Equal(1, m.buttonid(row))
        ' A touch 10 pixels inside the value area's left edge counts as Left, one at 440 of 448
        ' pixels counts as Right.
        Assert.True(m.valuetouched(448 - classmenu.VALUEAREAWIDTH + 10, 30, row, 1))
        Assert.Equal(classmenu.menuaction.left, m.action)
        Assert.True(m.valuetouched(440, 30, row, 1))
        Assert.Equal(classmenu.menuaction.right, m.action)
        Assert.False(m.valuetouched(50, 30, row, 1)) ' the name selects instead
        Dim pinlength As Byte = 8
        ' At the maximum 8 a right step leaves the value at 8; a left step then brings it to 7.
        m.incrementsetting(pinlength, 3, 8, 1, classmenu.menuaction.right)
        Assert.Equal(8, CInt(pinlength))
        m.incrementsetting(pinlength, 3, 8, 1, classmenu.menuaction.left)
        Assert.Equal(7, CInt(pinlength))
        ' With the disabled flag set, buttonid returns the disabled id instead of the row index,
        ' so a touch on that row is refused.
        m.item(4).flags = m.item(4).flags Or classmenu.menuflags.disabled
        row.Tag = 4
        Assert.Equal(MENU_BUTTONID_DISABLED, m.buttonid(row))
        ' A tag of -2 maps to the home id rather than a row.
        row.Tag = -2
        Assert.Equal(MENU_BUTTONID_HOME, m.buttonid(row))
    End Sub

    <Fact>
    Public Sub ListSelectsScrollsTakesOptionsAndQuitsHome()
        StartProgram()
        Dim a As New classalist
        For i As Integer = 0 To 11 : a.items.Add(New classalist.classitem("item" & i, 0, 0)) : Next
        a.curpos = 10
        ' Seven visible rows with the cursor on 10 put the top at 4, so item 10 is the last
        ' visible row (4 to 10).
        a.start(7)
        Assert.Equal(4, a.topitem)
        ' The first Down reaches 11, the second leaves it there at the end of 12 items, and the
        ' window shows 5 to 11.
        a.key(Keys.Down, False, False) : a.key(Keys.Down, False, False)
        Assert.Equal(11, a.curpos)
        Assert.Equal(5, a.topitem)
        ' Scrolling by -7 from top 5 stops at 0.
        a.scroll(-7)
        Assert.Equal(0, a.topitem)
        ' With the top at 0, the digit 3 picks the third visible row, item2, and reports selected.
        Assert.True(a.key(Keys.D3, False, False))
        Assert.Equal(classalist.actionresult.selected, a.action)
        Assert.Equal("item2", a.items(a.curpos).ToString)
        a.optAkey = "N" : a.optAenabled = True : a.optBenabled = False
        ' The option key counts only with the third argument True; opt(1) reports False here.
        Assert.True(a.key(Keys.N, False, True))
        Assert.Equal(classalist.actionresult.optA, a.action)
        Assert.False(a.opt(1))
        menus.quittomeasurementdisplay = False
        ' Escape with the second argument True quits and also sets the shared
        ' quittomeasurementdisplay flag, which is cleared afterwards so later tests start without
        ' it.
        Assert.True(a.key(Keys.Escape, True, False))
        Assert.Equal(classalist.actionresult.quit, a.action)
        Assert.True(menus.quittomeasurementdisplay)
        menus.quittomeasurementdisplay = False
    End Sub

    <Fact>
    Public Sub InformationScreenLoadsWithoutADhcpValue()
        StartProgram()
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\Tcpip", True)
        Dim dhcp As Object = key.GetValue("EnableDHCP")
        ' The value is removed to show the screen loads without it; the old value is kept and put
        ' back in Finally.
        key.DeleteValue("EnableDHCP", False)
        Try
            Using f As New frmMenuHelpData
                f.Show()
                Assert.Equal(mainbackcolour, f.BackColor)
            End Using
        Finally
            If dhcp IsNot Nothing Then key.SetValue("EnableDHCP", dhcp)
        End Try
    End Sub

    <Fact>
    Public Sub NumberOutsideItsRangeIsRefused()
        StartProgram()
        Dim n As New classnumin
        n.value = 4 : n.dform = 12 : n.limited = True : n.min = 3 : n.max = 8
        n.start()
        n.keyin("9")
        ' 9 is above the maximum 8, so enter refuses it and the action becomes quit.
        Assert.False(n.enter())
        Assert.True(n.refused)
        Assert.Equal(classnumin.actionresults.quit, n.action)
        ' 6 lies inside 3 to 8 and becomes the new value.
        n.keyin("6")
        Assert.True(n.enter())
        Assert.Equal(6.0, n.value)
        Assert.Equal(classnumin.actionresults.entered, n.action)
        Assert.False(n.keyin("."))                  ' no decimals allowed
    End Sub
End Class
