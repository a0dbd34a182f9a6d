' Shows and edits a single user account picked by userindex, as a touch-and-keyboard menu built on
' the shared menus object. Load snapshots the user into backupuser and builds the items. Each tap,
' click or key sets menus.curpos and menus.action, then calls MenuActions. MenuActions opens input
' dialogs or child forms, writes changes to users.member(userindex) and logs them to syslog, then
' rebuilds and redraws the menu. Quitting saves the user only if it differs from the load-time
' snapshot, and closes the form with DialogResult.OK.
Imports ADP600.colourandconnect

Public Class frmMenuSetupUsersUser

    ''' <summary>
    ''' Index passed to menus.presetmenu. It is fixed at 28 in SetupMenuItems.
    ''' </summary>
    Dim presetmenuindex As Integer
    ''' <summary>
    ''' Public flag set only after a confirmed delete. It is reset to False on every load.
    ''' </summary>
    Public deleteuser As Boolean
    ''' <summary>
    ''' Copy of the user taken in frmMenu_Load. At quit it is compared with the live member so that
    ''' save runs only when something changed.
    ''' </summary>
    Dim backupuser As New classusers.classmember
    ''' <summary>
    ''' Index into users.member. It must be set before the form is shown, because Load reads it at
    ''' once.
    ''' </summary>
    Public userindex As Integer
    ''' <summary>
    ''' Sender of the last handled KeyDown. It blocks auto-repeat KeyDowns until KeyUp clears it.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set when a MouseDown has already run the action, so the Click that follows is ignored.
    ''' </summary>
    Private noclickevent As Boolean

#Region "Variables"
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' Menu picture boxes in item order, so list position n matches menu item n and the Tag set in
    ''' SetupForm.
    ''' </summary>
    Dim picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Snapshot of menus taken on entry to MenuActions and restored near its end.
    ''' </summary>
    Dim backupmenus As New classmenu
    ''' <summary>
    ''' Reused on every header redraw instead of being reallocated.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, 78)
#End Region

#Region "Form Events"

#Region "Load"

    ''' <summary>
    ''' Runs whatever menus.action holds for the item at menus.curpos. It then either closes the
    ''' form (quit/home or delete) or restores the menu snapshot, rebuilds the items and values, and
    ''' redraws. The header timer is stopped on entry, so it does not fire while a modal dialog is
    ''' open, and restarted only when not quitting.
    ''' </summary>
    Private Sub MenuActions()
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing

        Dim i As Integer

        menus.backupto(backupmenus)

        If menus.action = classmenu.menuaction.selected Then
            ' Items are matched by their language-table name, not by position. Renaming an item in
            ' SetupMenuItems therefore changes which branch runs.
            Select Case menus.item(menus.curpos).name
                Case lang.names(160)
                    alphain.title = menus.title
                    alphain.caption = lang.names(160) & ":"
                    alphain.allowcase = False
                    alphain.lcase = True
                    alphain.maxtextlen = 14
                    alphain.text = users.member(userindex).name
                    alphain.showdialog()
                    If alphain.action = classalphain.alphainaction.enter Then
                        ' A nonzero result from duplicatename keeps the old name and shows a
                        ' popup. The text is length-limited to 14 and forced to lowercase by the
                        ' settings above.
                        If users.duplicatename(alphain.text, userindex) = 0 Then
                            ' Logged before the assignment, so the message can still include the
                            ' old name.
                            syslog.add(classsyslog.types.security_changes, "User " & users.member(userindex).name & " renamed to " & alphain.text & ".")
                            users.member(userindex).name = alphain.text
                        Else
                            msgpopup.showdialog(lang.names(160), lang.dialogs(4), lang.keyrefs(16), 2, False, False, False)
                        End If
                    End If
                Case lang.names(161)
                    alphain.title = menus.title
                    alphain.caption = lang.names(161) & ":"
                    alphain.maxtextlen = 24
                    alphain.allowcase = True
                    alphain.lcase = True
                    alphain.text = users.member(userindex).actualname
                    alphain.showdialog()
                    ' Restores the shared alphain case settings after the dialog returns, so this
                    ' item's mixed-case setting does not carry over to the next use.
                    alphain.allowcase = False
                    alphain.lcase = True
                    If alphain.action = classalphain.alphainaction.enter Then
                        If users.duplicateactualname(alphain.text, userindex) = 0 Then
                            ' The log line names the user by login name and the new actual name.
                            ' The previous actual name is not recorded.
                            syslog.add(classsyslog.types.security_changes, "User " & users.member(userindex).name & " actual name changed to " & alphain.text & ".")
                            users.member(userindex).actualname = alphain.text
                        Else
                            msgpopup.showdialog(lang.names(161), lang.dialogs(4), lang.keyrefs(16), 2, False, False, False)
                        End If
                    End If
                Case lang.names(168)
                    ' Hands the same user index to the pairing form before showing it modally.
                    frmMenuSetupUsersUserPairRFID.userindex = userindex
                    frmMenuSetupUsersUserPairRFID.ShowDialog()
                    If frmMenuSetupUsersUserPairRFID.result = frmMenuSetupUsersUserPairRFID.results.pairsuccessful Then
                        msgpopup.showdialog(lang.names(168), lang.dialogs(164), "", 2, False, False, False)

                    ElseIf frmMenuSetupUsersUserPairRFID.result = frmMenuSetupUsersUserPairRFID.results.notunique Then
                        msgpopup.showdialog(lang.names(168), lang.dialogs(165), "", globalicons.info, False, False, False)
                    End If
                Case lang.names(59)
                    users.changepin(userindex)
                    ' The PIN change is saved at once rather than waiting for the quit-time
                    ' comparison.
                    users.member(userindex).save(False)
                Case lang.names(159)
                    Dim sb As New System.Text.StringBuilder
                    sb.AppendFormat(lang.dialogs(154), users.member(userindex).name)
                    ' The reset runs only when the popup returns 1.
                    If msgpopup.showdialog(lang.names(159), sb.ToString, lang.keyrefsmuli(18, 19), 6, False, False, False) = 1 Then
                        ' Shifts the PIN history up by one, working from the top down so that each
                        ' slot is read before it is overwritten. For i = 1 this copies 8 to 9; for
                        ' i = 9 it copies 0 to 1. The old slot 9 is dropped, and slot 0 then takes
                        ' the current PIN.
                        For i = 1 To 9
                            users.member(userindex).prevpins(10 - i) = users.member(userindex).prevpins(9 - i)
                        Next
                        users.member(userindex).prevpins(0) = users.member(userindex).pin
                        users.member(userindex).pin = ""
                        ' Clears the builder so it can be reused for the log text.
                        sb.Length = 0
                        sb.AppendFormat("User {0} pin reset.", users.member(userindex).name)
                        syslog.add(classsyslog.types.security_changes, sb.ToString)
                    End If
                Case lang.names(162)
                    frmMenuSetupUsersRights.userindex = userindex
                    frmMenuSetupUsersRights.ShowDialog()
                    ' Logged whenever the rights form closes, whatever it returned.
                    syslog.add(classsyslog.types.security_changes, "User " & users.member(userindex).name & " rights changed.")
                Case lang.names(61)
                    ' At high_cfr protection, deletion is refused with an info popup.
                    If users.protectionlevel = classusers.protectionlevels.high_cfr Then
                        msgpopup.showdialog(lang.names(61), lang.dialogs(194), lang.keyrefs(16), globalicons.info, False, False, False)
                    Else
                        If msgpopup.showdialog(lang.names(61), lang.dialogs(2) & lang.dialogs(3), lang.keyrefs(18) & "," & lang.keyrefs(19), 6, False, False, False) = 1 Then
                            deleteuser = True
                            syslog.add(classsyslog.types.security_changes, "User " & users.member(userindex).name & " deleted.")
                            ' Closes the modal form. Removing the user is not done here; only
                            ' deleteuser is set.
                            Me.DialogResult = Windows.Forms.DialogResult.OK
                        End If
                    End If

            End Select
            menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            Select Case menus.item(menus.curpos).name

            End Select
            menus.action = classmenu.menuaction.none
        End If

        ' Home also sets quittomeasurementdisplay, so either path reaches the save check.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            If users.member(userindex).different(backupuser) Then
                users.member(userindex).save(False)
            End If
            ' Forces quit so the rebuild block below is skipped.
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

        If menus.action <> classmenu.menuaction.quit Then
            menus.action = classmenu.menuaction.none
            ' Restores the entry snapshot and rebuilds, so the redrawn values reflect edits made
            ' by the action.
            menus.restorefrom(backupmenus)
            SetupMenuItems()
            menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            ' Called directly so the header is painted at once instead of on the next tick.
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        presetmenuindex = 28
        menus.presetmenu(presetmenuindex, init)

        ' In pin-reset-only mode, item 3 takes the name that MenuActions routes to the PIN reset
        ' branch.
        If users.pinresetonly Then
            menus.item(3).name = lang.names(159)
        End If

        ' Appends the user's login name to the preset title.
        menus.title &= users.member(userindex).name
        UpdateMenuValues()
    End Sub

    Sub UpdateMenuValues()
        Dim valueoffset As Integer = 0

        menus.item(0).value = users.member(userindex).name
        menus.item(1).value = users.member(userindex).actualname
        ' CInt(True) is -1 in VB, so Abs maps an empty tagid to index 79 and any other tagid to
        ' 80.
        menus.item(2).value = lang.values(79 + Math.Abs(CInt(users.member(userindex).tagid <> "")))

        valueoffset = 1

        ' For the first five users (indexes 0–4), the name and actual-name items and items 4 and 5
        ' are disabled. Item 4 is 3 + valueoffset and item 5 is 4 + valueoffset.
        If userindex <= 4 Then
            menus.item(0).flags = menus.item(0).flags Or classmenu.menuflags.disabled
            menus.item(1).flags = menus.item(1).flags Or classmenu.menuflags.disabled
            menus.item(3 + valueoffset).flags = menus.item(3 + valueoffset).flags Or classmenu.menuflags.disabled
            menus.item(4 + valueoffset).flags = menus.item(4 + valueoffset).flags Or classmenu.menuflags.disabled
        End If

        ' The PIN is shown as the value of item 3 only below high_cfr protection.
        If users.protectionlevel <> classusers.protectionlevels.high_cfr Then
            menus.item(3).flags = menus.item(3).flags Or classmenu.menuflags.value
            menus.item(3).value = users.member(userindex).pin
        End If

    End Sub

#End Region

#End Region

#Region "Main Menu"

#Region "Form Events"

    ''' <summary>
    ''' Stops the header timer so it cannot draw after the form closes.
    ''' </summary>
    Private Sub frmMenuSetupUsersUser_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub
    Private Sub frmMenu_Load(sender As Object, e As System.EventArgs) Handles Me.Load

        deleteuser = False
        lastkeydownobject = Nothing
        ' The snapshot must be taken before any edit, because MenuActions compares against it on
        ' quit.
        users.member(userindex).copycontents(backupuser)
        SetupMenuItems(init:=True)
        SetupForm()
    End Sub

#End Region

#Region "Setup Form Items"

    ''' <summary>
    ''' Lays out a 480-wide screen with fixed pixel positions. Menu rows sit 84 px apart with 76 px
    ''' height, leaving an 8 px gap, from y = 94 down to 598. Quit and Home sit below the separator
    ''' at y = 696.
    ''' </summary>
    Sub SetupForm()

        Dim temp As Integer

        picSeparator.Location = New Point(0, 696)
        picSeparator.Size = New Drawing.Size(480, 4)
        picQuit.Location = New Point(16, 708)
        picQuit.Size = New Drawing.Size(216, 76)
        picQuit.Tag = MENU_BUTTONID_QUIT
        picHome.Location = New Point(248, 708)
        picHome.Size = New Drawing.Size(216, 76)
        picHome.Tag = MENU_BUTTONID_HOME

        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Drawing.Size(480, 78)


        picMenu0.Location = New Point(16, 94)
        picMenu0.Size = New Drawing.Size(448, 76)
        ' Tags hold the item index that identifies the button; Quit and Home get the button-id
        ' constants.
        picMenu0.Tag = 0

        picMenu1.Location = New Point(16, 178)
        picMenu1.Size = New Drawing.Size(448, 76)
        picMenu1.Tag = 1

        picMenu2.Location = New Point(16, 262)
        picMenu2.Size = New Drawing.Size(448, 76)
        picMenu2.Tag = 2

        picMenu3.Location = New Point(16, 346)
        picMenu3.Size = New Drawing.Size(448, 76)
        picMenu3.Tag = 3

        picMenu4.Location = New Point(16, 430)
        picMenu4.Size = New Drawing.Size(448, 76)
        picMenu4.Tag = 4

        picMenu5.Location = New Point(16, 514)
        picMenu5.Size = New Drawing.Size(448, 76)
        picMenu5.Tag = 5

        picMenu6.Location = New Point(16, 598)
        picMenu6.Size = New Drawing.Size(448, 76)
        picMenu6.Tag = 6

        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picMenu0)
        Me.Controls.Add(Me.picMenu1)
        Me.Controls.Add(Me.picMenu2)
        Me.Controls.Add(Me.picMenu3)
        Me.Controls.Add(Me.picMenu4)
        Me.Controls.Add(Me.picMenu5)
        Me.Controls.Add(Me.picMenu6)

        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHome)

        Me.BackColor = mainbackcolour

        picSeparator.BackColor = separatorcolor

        picMenuItems.Clear()
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)
        picMenuItems.Add(picMenu4)
        picMenuItems.Add(picMenu5)
        picMenuItems.Add(picMenu6)

        For temp = 0 To picMenuItems.Count - 1
            ' Hides rows beyond the menu's item count. For example, with 6 items, picMenu6 is
            ' hidden.
            picMenuItems.Item(temp).Visible = (temp < menus.count)
        Next

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        ' Paints the header once before the 1 s timer starts.
        timerUpdateHeader_Tick(New Object, New System.EventArgs)

        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

    End Sub

#End Region

#Region "Menu Button Drawing"

    ''' <summary>
    ''' Draws the back-icon button into a new bitmap for the given pressed or released state, and
    ''' hands it to replaceimage.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim bitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim graphic As Graphics = Graphics.FromImage(bitmap)

        drawiconbutton(bitmap, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)

        graphic.Dispose()
        replaceimage(picQuit, bitmap)
    End Sub

    ''' <summary>
    ''' Same as updateQuitButton, but with the home icon and label.
    ''' </summary>
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim graphic As Graphics = Graphics.FromImage(bitmap)

        drawiconbutton(bitmap, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)

        graphic.Dispose()
        replaceimage(picHome, bitmap)
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picQuit.MouseDown
        ' Menu rows give their index (0 or more). Quit, Home and disabled rows give the named
        ' constants, handled below.
        Dim buttonid As Integer = menus.buttonid(sender)
        noclickevent = False
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
            ' A touch on the item's value area runs the action immediately. Flagging it makes the
            ' Click that follows do nothing.
            If menus.valuetouched(e.X, e.Y, sender, buttonid) Then
                MenuActions()
                noclickevent = True
            End If
            menus.picMenuUpDown(sender, BUTTON_DOWN)
        ElseIf buttonid = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_DOWN, picQuit)
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_DOWN, picHome)
        End If
    End Sub

    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picHome.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picQuit.MouseUp
        Dim buttonid As Integer = menus.buttonid(sender)
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
            menus.picMenuUpDown(sender, BUTTON_UP)
        ElseIf buttonid = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_UP, picQuit)
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_UP, picHome)
        End If
    End Sub

    ''' <summary>
    ''' Turns a click into a menus action. Quit and Home both mean quit, and Home also asks for a
    ''' return to the measurement display. A disabled button resets curpos to 0 and runs nothing.
    ''' </summary>
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picHome.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picQuit.Click
        Dim buttonid As Integer
        If noclickevent Then Exit Sub

        buttonid = menus.buttonid(sender)
        If buttonid = MENU_BUTTONID_QUIT Then
            menus.action = classmenu.menuaction.quit
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = True
        ElseIf buttonid <> MENU_BUTTONID_DISABLED Then
            menus.curpos = buttonid
            menus.action = classmenu.menuaction.selected
        Else
            menus.curpos = 0
            menus.action = classmenu.menuaction.none
        End If
        If buttonid <> MENU_BUTTONID_DISABLED Then
            MenuActions()
        End If
    End Sub

    ''' <summary>
    ''' Redraws the title into the reused header bitmap every second.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

#End Region

#End Region

#Region "Keypress"

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' Ignores auto-repeat from the same sender until KeyUp clears lastkeydownobject.
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender
        showcursor = True

        Select Case e.KeyCode
            Case Windows.Forms.Keys.Escape
                ' KeyDown only shows the pressed state of Home (Shift+Escape) or Quit. KeyUp
                ' performs the click.
                If e.Shift Then
                    picMenuItems_MouseDown(picHome, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If
            ' KeyCode - Keys.D0 gives the digit. For example, D3 (51) gives 3, which selects
            ' curpos 2 if at least 3 items exist. Only the selection and highlight happen here; the
            ' action runs on KeyUp.
            Case Windows.Forms.Keys.D1 To Windows.Forms.Keys.D9
                If (e.KeyCode - Keys.D0) <= menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

        End Select
    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim tempmouseevent As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)

        lastkeydownobject = Nothing
        Select Case e.KeyCode
            Case Windows.Forms.Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If
            Case Windows.Forms.Keys.Enter
                ' Enter runs the current item only when it is not disabled.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Windows.Forms.Keys.Left
                ' Left/right apply only to items flagged showoptions and not disabled.
                If ((menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0) And ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0) Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
            Case Windows.Forms.Keys.Right
                If ((menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0) And ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0) Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
            Case Windows.Forms.Keys.Down
                ' Moves the selection and redraws. No action runs.
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Windows.Forms.Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Windows.Forms.Keys.D0 To Windows.Forms.Keys.D9
                ' Runs the action chosen at KeyDown if the current item is not disabled.
                If (e.KeyCode - Keys.D0) <= menus.count And Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    MenuActions()
                End If
        End Select
    End Sub

#End Region

End Class
