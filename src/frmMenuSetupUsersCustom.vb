' Drives a touch-screen settings page for the login and PIN rules held in the shared users object,
' using the shared menus object for the row list, cursor, scroll position and drawing. Mouse,
' click and key events all funnel into MenuActions, which applies the pending menus.action to a
' user setting through a value list, a numeric entry dialog or a step change, then rebuilds and
' redraws the rows. Row display strings come from UpdateMenuValues, which SetupMenuItems calls
' after loading the preset rows. Leaving the page is also routed through MenuActions, so pin-only
' mode is checked for duplicate or empty PINs before the form closes. A once-a-second timer
' repaints the header, and a custom scrollbar with up and down buttons moves menus.toppos when
' there are more rows than fit.
Imports System.ComponentModel

Public Class frmMenuSetupUsersCustom
    ''' <summary>
    ''' Preset number handed to menus.presetmenu to load this page's rows.
    ''' </summary>
    Dim presetmenuindex As Integer = 29
    ''' <summary>
    ''' Set on the first KeyDown and cleared on KeyUp or in MenuActions; a further KeyDown from the
    ''' same sender before that is ignored, so holding a key does not repeat its action.
    ''' </summary>
    Dim lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by MouseDown when a tap on a row's value already ran MenuActions, so the Click that
    ''' follows the same tap does not run it a second time.
    ''' </summary>
    Dim noclickevent As Boolean

    ''' <summary>
    ''' Repaints the header once a second while the page is open; stopped during MenuActions and on
    ''' closing.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer()
    Dim picMenuItems As New List(Of PictureBox)

    ''' <summary>
    ''' Snapshot of the menu object taken at the start of each MenuActions call and put back when
    ''' the page stays open.
    ''' </summary>
    Dim backupmenus As New classmenu()

    ''' <summary>
    ''' Sized to match picHeader and reused by every header repaint.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, 78)

    Friend WithEvents picHeader As New PictureBox
    Friend WithEvents picQuit As New PictureBox
    Friend WithEvents picHome As New PictureBox
    Friend WithEvents picSeparator As New PictureBox
    Friend WithEvents picMenu0 As New PictureBox
    Friend WithEvents picMenu1 As New PictureBox
    Friend WithEvents picMenu2 As New PictureBox
    Friend WithEvents picMenu3 As New PictureBox
    Friend WithEvents picMenu4 As New PictureBox
    Friend WithEvents picMenu5 As New PictureBox
    Friend WithEvents picMenu6 As New PictureBox

    Friend WithEvents picButUp As New PictureBox
    Friend WithEvents picButDown As New PictureBox
    Friend WithEvents picScrollbar As New PictureBox
    ''' <summary>
    ''' Off-screen image of the scrollbar, created in SetupForm at the scrollbar's size. scrolldrag
    ''' is true between a press on the handle and the mouse release, and scrolldragholdpos keeps how
    ''' far below the handle top the press landed.
    ''' </summary>
    Dim bmscrollbar As Bitmap
    Dim scrolldrag As Boolean = False
    Dim scrolldragholdpos As Integer

    ''' <summary>
    ''' Applies the pending menus.action to the row at menus.curpos, enforces the pin-only rules,
    ''' validates on quit, and then either leaves menus.action as quit or restores and redraws the
    ''' page. Rows are matched by caption text from lang.names, so a row whose caption matches none
    ''' of the tests is left unchanged.
    ''' </summary>
    Private Sub MenuActions()
        Dim u, v As Integer
        Dim errstate As Byte
        Dim rowcaption As String


        ' The timer is held off while a dialog may be open; it is switched back on only in the
        ' cleanup branch, so after a successful quit it stays off.
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing

        'BACKUP MENU JIC
        menus.backupto(backupmenus)

        ' Selected opens an editor for the row: a value list through alist.autolist, or a bounded
        ' integer entry through numin that writes back only when the result is entered, so
        ' cancelling keeps the old value.
        If menus.action = classmenu.menuaction.selected Then
            'SELECTED SETTING FOR EDIT
            rowcaption = menus.item(menus.curpos).name

            If rowcaption = lang.names(151) Then
                alist.autolist(users.selectiontype, menus.item(menus.curpos).name, 77, 2)
            ElseIf rowcaption = lang.names(152) Then
                With numin
                    .title = menus.item(menus.curpos).name
                    .caption = lang.names(101)
                    .dform = 12
                    .allowdecimal = False
                    .allowexponent = False
                    .allowpolarity = False
                    .value = users.pinlength
                    ' PIN length is accepted only from 3 to 8, the same bounds the arrow keys use.
                    .showdialoglimitedrange(3, 8, False)
                    If .action = classnumin.actionresults.entered Then
                        users.pinlength = .value
                    End If
                End With
            ElseIf rowcaption = lang.names(166) Then
                With numin
                    .title = menus.item(menus.curpos).name
                    .caption = lang.names(101)
                    .dform = 12
                    .allowdecimal = False
                    .allowexponent = False
                    .allowpolarity = False
                    .value = users.keeploggedin
                    ' Range 0 to 300; UpdateMenuValues shows 0 as the lang.values(0) text unless
                    ' the third member's PIN equals users.disablingpin.
                    .showdialoglimitedrange(0, 300, False)
                    If .action = classnumin.actionresults.entered Then
                        users.keeploggedin = .value
                    End If
                End With
            ElseIf rowcaption = lang.names(153) Then
                With numin
                    .title = menus.item(menus.curpos).name
                    .caption = lang.names(101)
                    .dform = 12
                    .allowdecimal = False
                    .allowexponent = False
                    .allowpolarity = False
                    .value = users.maxage
                    .showdialoglimitedrange(0, 366, False)
                    If .action = classnumin.actionresults.entered Then
                        users.maxage = .value
                    End If
                End With
            ElseIf rowcaption = lang.names(154) Then
                With numin
                    .title = menus.item(menus.curpos).name
                    .caption = lang.names(101)
                    .dform = 12
                    .allowdecimal = False
                    .allowexponent = False
                    .allowpolarity = False
                    .value = users.rememberlastuser
                    ' Range 0 to 720; 0 is displayed with the same lang.values(0) text as the
                    ' other unlimited settings.
                    .showdialoglimitedrange(0, 720, False)
                    If .action = classnumin.actionresults.entered Then
                        users.rememberlastuser = .value
                    End If
                End With
            ElseIf rowcaption = lang.names(155) Then
                ' The on/off settings use a two-entry list; their stored value 0 or 1 picks
                ' lang.values(2) or lang.values(3) in UpdateMenuValues.
                alist.autolist(users.pinresetonly, menus.item(menus.curpos).name, 2, 2)
            ElseIf rowcaption = lang.names(156) Then
                alist.autolist(users.prohibitrecycling, menus.item(menus.curpos).name, 2, 2)
            ElseIf rowcaption = lang.names(157) Then
                alist.autolist(users.userlockout, menus.item(menus.curpos).name, 2, 2)
            ElseIf rowcaption = lang.names(158) Then
                alist.autolist(users.fastchange, menus.item(menus.curpos).name, 2, 2)
            End If

            menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then  'INCREMENT ACTIVE PRESET SETTING
            rowcaption = menus.item(menus.curpos).name

            If rowcaption = lang.names(151) Then
                menus.togglesetting(users.selectiontype, 0, 1, menus.action)
            ElseIf rowcaption = lang.names(152) Then
                menus.incrementsetting(users.pinlength, 3, 8, 1, menus.action)
            ElseIf rowcaption = lang.names(166) Then
                ' Same 0 to 300 range as the dialog but in steps of 10, whereas PIN length steps
                ' by 1 within 3 to 8.
                menus.incrementsetting(users.keeploggedin, 0, 300, 10, menus.action)
            ElseIf rowcaption = lang.names(155) Then
                menus.togglesetting(users.pinresetonly, 0, 1, menus.action)
            ElseIf rowcaption = lang.names(156) Then
                menus.togglesetting(users.prohibitrecycling, 0, 1, menus.action)
            ElseIf rowcaption = lang.names(157) Then
                menus.togglesetting(users.userlockout, 0, 1, menus.action)
            ElseIf rowcaption = lang.names(158) Then
                menus.togglesetting(users.fastchange, 0, 1, menus.action)
            End If

            menus.action = classmenu.menuaction.none
        End If


        'CAP allowedresttype IF THEN IS SELECTED
        If users.selectiontype = classusers.selectiontypes.pinonly Then
            ' Pin-only mode forces remember-last-user, PIN-reset-only and user lockout to 0 on
            ' every pass, matching the rows UpdateMenuValues disables in that mode.
            users.rememberlastuser = 0
            users.pinresetonly = 0
            users.userlockout = 0
        End If


        'RUN CONTINUITY CHECKS AND SAVE SETTINGS (QUIT OR QUIT TO DISPLAY)
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay = True Then
            ' Both the quit and the home button end up here. errstate collects bit 1 for a
            ' duplicate non-empty PIN and bit 2 for an empty PIN; both can be set together, giving
            ' two messages in turn.
            errstate = 0

            If users.selectiontype = classusers.selectiontypes.pinonly Then
                ' Every ordered pair of members is compared, so a duplicate is found twice and
                ' ORing the bit makes repeats harmless. Example: PINs 1234, 1234 and 5678 set bit
                ' 1 from pair (0,1) and again from (1,0).
                For u = 0 To users.member.Count - 1
                    For v = 0 To users.member.Count - 1
                        If u <> v Then
                            If users.member(u).pin = users.member(v).pin Then
                                If users.member(u).pin <> "" Then 'duplicate as long as pin is not empty
                                    errstate = errstate Or 1
                                End If
                            End If
                        End If
                        'IF PIN EMPTY (TOP FOR CONVENIENCE)
                        If u <> 0 And users.member(u).pin = "" Then
                            ' Member 0 is exempt from the empty-PIN rule; the test repeats for
                            ' every v, which the OR makes harmless.
                            errstate = errstate Or 2
                        End If
                    Next
                Next
                ' On either fault the mode falls back to userpin and the quit is cancelled, so the
                ' page stays open and the rebuilt rows show the changed mode.
                If (errstate And &H1) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(187, 3), "", globalicons.stop, False, False, False)
                    users.selectiontype = classusers.selectiontypes.userpin
                    menus.action = classmenu.menuaction.none
                End If
                If (errstate And &H2) Then
                    msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(191, 2), "", globalicons.stop, False, False, False)
                    users.selectiontype = classusers.selectiontypes.userpin
                    menus.action = classmenu.menuaction.none
                End If
            End If

            'validated or there are no action setting problems to clear up then
            If errstate = 0 Then
                ' Also reached when the mode is not pin-only, since errstate then stays 0. Setting
                ' DialogResult closes a modally shown form; after a home quit
                ' quittomeasurementdisplay stays True because the cleanup branch is skipped.
                menus.action = classmenu.menuaction.quit
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        End If

        'CLEANUP
        If menus.action <> classmenu.menuaction.quit Then
            ' Any outcome other than a confirmed quit clears the pending action and the home flag,
            ' restores the snapshot taken at entry, rebuilds the row texts from the changed users
            ' values and redraws from the current top row.
            menus.action = classmenu.menuaction.none
            menus.quittomeasurementdisplay = False

            menus.restorefrom(backupmenus)
            SetupMenuItems()
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)

            ' Calling the tick handler directly repaints the header at once instead of waiting up
            ' to a second.
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        End If
    End Sub


    ''' <summary>
    ''' Loads the preset rows and fills their value texts; init is passed through to presetmenu and
    ''' is True only from Load.
    ''' </summary>
    Public Sub SetupMenuItems(Optional init As Boolean = False)
        menus.presetmenu(presetmenuindex, init)
        UpdateMenuValues()
    End Sub

    ''' <summary>
    ''' Turns the users settings into display strings by fixed row index: 0 mode, 1 PIN length, 2
    ''' keep logged in, 3 maximum age, 4 remember last user, 5 to 8 the on/off settings. This order
    ''' has to match the preset rows, while MenuActions finds rows by caption instead.
    ''' </summary>
    Public Sub UpdateMenuValues()

        ' The selection type's numeric value offsets into lang.values from 77, the same base
        ' passed to alist.autolist for this row.
        menus.item(0).value = lang.values(77 + users.selectiontype)

        menus.item(1).value = users.pinlength.ToString

        ' Row 2's flags are set to plain value on every pass, which clears any disabled bit left
        ' from an earlier pass.
        menus.item(2).flags = classmenu.menuflags.value
        If users.keeploggedin <> 0 Then
            menus.item(2).value = users.keeploggedin.ToString & lang.names(205)
        Else
            ' With keep-logged-in at 0, a third member whose PIN equals users.disablingpin makes
            ' the row show 30 with the lang.names(205) suffix and disables it. This indexes
            ' member(2), so it needs at least three members.
            If users.member(2).pin = users.disablingpin Then
                menus.item(2).value = "30" & lang.names(205)
                menus.item(2).flags = menus.item(2).flags Or classmenu.menuflags.disabled
            Else
                'Indefinitely
                menus.item(2).value = lang.values(0)

            End If

        End If

        ' Example: maxage 0 shows lang.values(0), 1 shows "1" plus lang.names(197), and 30 shows
        ' "30" plus lang.names(198).
        If users.maxage = 0 Then
            menus.item(3).value = lang.values(0)
        ElseIf users.maxage = 1 Then
            menus.item(3).value = "1" & lang.names(197)
        Else
            menus.item(3).value = users.maxage.ToString & lang.names(198)
        End If

        If users.rememberlastuser <> 0 Then
            menus.item(4).value = users.rememberlastuser.ToString & lang.names(206)
        Else
            'Indefinitely
            menus.item(4).value = lang.values(0)

        End If

        ' Each on/off setting holds 0 or 1, choosing lang.values(2) or lang.values(3); any other
        ' value would index further into the table.
        menus.item(5).value = lang.values(2 + users.pinresetonly)
        menus.item(6).value = lang.values(2 + users.prohibitrecycling)
        menus.item(7).value = lang.values(2 + users.userlockout)
        menus.item(8).value = lang.values(2 + users.fastchange)

        ' Only ORs the disabled bit in for rows 4, 5 and 7; nothing here clears it for those rows,
        ' unlike row 2.
        If users.selectiontype = classusers.selectiontypes.pinonly Then
            menus.item(4).flags = menus.item(4).flags Or classmenu.menuflags.disabled
            menus.item(5).flags = menus.item(5).flags Or classmenu.menuflags.disabled
            menus.item(7).flags = menus.item(7).flags Or classmenu.menuflags.disabled
        End If


    End Sub


#Region "FORM SETUP"

    ''' <summary>
    ''' Stops the header timer so no tick draws after the form starts closing.
    ''' </summary>
    Private Sub frmMenuSetupUsersCustom_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing
        'SHUT DOWN TIMERS
        timerUpdateHeader.Enabled = False
    End Sub

    ''' <summary>
    ''' Rows are loaded before SetupForm because arrangeMenuObjects and drawbuttons in it read
    ''' menus.count and the items.
    ''' </summary>
    Private Sub frmMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lastkeydownobject = Nothing

        'PRESET MENU OBJECT
        SetupMenuItems(True)

        'PERFORM FORM CUSTOMISATION
        SetupForm()
    End Sub

    ''' <summary>
    ''' Lays out a 480-pixel-wide page in code: header at the top, seven 76-pixel rows 84 pixels
    ''' apart from y 94 to y 598, and quit and home buttons below a separator at y 696. Each row's
    ''' Tag holds its slot number 0 to 6; the other controls carry MENU_BUTTONID constants.
    ''' </summary>
    Public Sub SetupForm()
        picSeparator.Location = New Point(0, 696)
        picSeparator.Size = New Size(480, 4)

        picQuit.Location = New Point(16, 708)
        picQuit.Size = New Size(216, 76)
        picQuit.Tag = MENU_BUTTONID_QUIT

        picHome.Location = New Point(248, 708)
        picHome.Size = New Size(216, 76)
        picHome.Tag = MENU_BUTTONID_HOME

        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Size(480, 78)

        picMenu0.Location = New Point(16, 94)
        picMenu0.Size = New Size(448, 76)
        picMenu0.Tag = 0

        picMenu1.Location = New Point(16, 178)
        picMenu1.Size = New Size(448, 76)
        picMenu1.Tag = 1

        picMenu2.Location = New Point(16, 262)
        picMenu2.Size = New Size(448, 76)
        picMenu2.Tag = 2

        picMenu3.Location = New Point(16, 346)
        picMenu3.Size = New Size(448, 76)
        picMenu3.Tag = 3

        picMenu4.Location = New Point(16, 430)
        picMenu4.Size = New Size(448, 76)
        picMenu4.Tag = 4

        picMenu5.Location = New Point(16, 514)
        picMenu5.Size = New Size(448, 76)
        picMenu5.Tag = 5

        picMenu6.Location = New Point(16, 598)
        picMenu6.Size = New Size(448, 76)
        picMenu6.Tag = 6

        ' Up and down buttons line up with the first and last row slots, with the scrollbar track
        ' between them; they sit over the right part of the rows, which arrangeMenuObjects narrows
        ' to 366 pixels when scrolling is needed (16 + 366 = 382, left of x 388).
        picButUp.Location = New Point(389, 94)
        picButUp.Size = New Size(76, 76)
        picButUp.Tag = MENU_BUTTONID_UP

        picScrollbar.Location = New Point(388, 176)
        picScrollbar.Size = New Size(75, 414)
        picScrollbar.Tag = MENU_BUTTONID_SCROLL

        ' Created after the scrollbar is sized, so the image is 75 by 414 and the usable track is
        ' 414 - 4 = 410 pixels.
        bmscrollbar = New Bitmap(picScrollbar.Width, picScrollbar.Height)

        picButDown.Location = New Point(389, 598)
        picButDown.Size = New Size(76, 76)
        picButDown.Tag = MENU_BUTTONID_DOWN


        Me.Controls.Add(picHeader)
        Me.Controls.Add(picMenu0)
        Me.Controls.Add(picMenu1)
        Me.Controls.Add(picMenu2)
        Me.Controls.Add(picMenu3)
        Me.Controls.Add(picMenu4)
        Me.Controls.Add(picMenu5)
        Me.Controls.Add(picMenu6)
        Me.Controls.Add(picSeparator)
        Me.Controls.Add(picQuit)
        Me.Controls.Add(picHome)

        Me.Controls.Add(picButUp)
        Me.Controls.Add(picButDown)
        Me.Controls.Add(picScrollbar)

        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        ' The list order is the on-screen slot order that drawbuttons fills from the given top
        ' row.
        picMenuItems.Clear()
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)
        picMenuItems.Add(picMenu4)
        picMenuItems.Add(picMenu5)
        picMenuItems.Add(picMenu6)

        arrangeMenuObjects()

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        updateUp(BUTTON_UP)
        updateDown(BUTTON_UP)
        updateScrollbar(BUTTON_UP)

        ' Paints the header immediately, then the timer repeats it every 1000 ms.
        timerUpdateHeader_Tick(New System.Object, New System.EventArgs)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

#End Region

#Region "MENU CONTROL"

    ''' <summary>
    ''' Maps a slot index to its row control; any index other than 0 to 5 gives picMenu6.
    ''' </summary>
    Private Function returnpicMenu(index As Integer) As PictureBox
        Select Case index
            Case 0
                Return picMenu0
            Case 1
                Return picMenu1
            Case 2
                Return picMenu2
            Case 3
                Return picMenu3
            Case 4
                Return picMenu4
            Case 5
                Return picMenu5
            Case Else
                Return picMenu6
        End Select
    End Function

    ''' <summary>
    ''' Shows one control per row up to seven and hides the rest, narrowing rows when the scroll
    ''' controls are shown. Example: 4 rows show slots 0 to 3 and hide 4 to 6; 12 rows show all
    ''' seven slots, and with more rows than VISIBLEROWS the scroll controls appear.
    ''' </summary>
    Public Sub arrangeMenuObjects()

        Dim scrollbarnecessary As Boolean = False
        Dim activemenuitems As Integer

        'CONTROL VISIBILITY
        If (menus.count > classmenu.VISIBLEROWS) Then
            scrollbarnecessary = True
        End If

        ' Clamped to the last slot index 6. With no rows it is -1, so the first loop does nothing
        ' and the second hides all seven slots.
        activemenuitems = menus.count - 1
        If activemenuitems > 6 Then
            activemenuitems = 6
        End If

        picButUp.Visible = scrollbarnecessary
        picButDown.Visible = scrollbarnecessary
        picScrollbar.Visible = scrollbarnecessary
        For u = 0 To activemenuitems
            returnpicMenu(u).Visible = True

            If scrollbarnecessary Then
                returnpicMenu(u).Width = 366
            Else
                returnpicMenu(u).Width = 448
            End If
        Next
        ' Runs only when there are fewer than seven rows.
        For u = menus.count To 6
            returnpicMenu(u).Visible = False
        Next
    End Sub


    ''' <summary>
    ''' Draws the quit button in the given state into a new bitmap the size of the control and swaps
    ''' it in with replaceimage.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim bmquit As New Bitmap(picQuit.Width, picQuit.Height)
        Dim gquit As Graphics = Graphics.FromImage(bmquit)

        Call drawiconbutton(bmquit, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        gquit.Dispose()
        replaceimage(picQuit, bmquit)
    End Sub

    ''' <summary>
    ''' Same as the quit button, with the home icon and caption.
    ''' </summary>
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bmHome As New Bitmap(picHome.Width, picHome.Height)
        Dim gHome As Graphics = Graphics.FromImage(bmHome)

        drawiconbutton(bmHome, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        gHome.Dispose()
        replaceimage(picHome, bmHome)
    End Sub

    ''' <summary>
    ''' Handles presses on rows and on quit and home. For a usable row, a tap on the value part, as
    ''' judged by menus.valuetouched from the press coordinates, runs MenuActions right away and
    ''' suppresses the following Click; the row is drawn pressed either way.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, e As MouseEventArgs) Handles picQuit.MouseDown, picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picHome.MouseDown
        Dim intButID As Integer

        intButID = menus.buttonid(sender)
        noclickevent = False

        If (intButID >= 0) And (intButID <> MENU_BUTTONID_DISABLED) Then
            If menus.valuetouched(e.X, e.Y, sender, intButID) = True Then
                MenuActions()
                noclickevent = True
            End If

            menus.picMenuUpDown(sender, BUTTON_DOWN)

        ElseIf intButID = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_DOWN, picQuit)
        ElseIf intButID = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_DOWN, picHome)
        End If
    End Sub

    ''' <summary>
    ''' Redraws the released state only; the action itself happens in the Click handler.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.MouseUp, picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picHome.MouseUp
        Dim intButID As Integer

        intButID = menus.buttonid(sender)


        If (intButID >= 0) And (intButID <> MENU_BUTTONID_DISABLED) Then

            menus.picMenuUpDown(sender, BUTTON_UP)

        ElseIf intButID = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_UP, picQuit)
        ElseIf intButID = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_UP, picHome)
        End If

    End Sub


    ''' <summary>
    ''' Turns a tap into a menus.action: quit, quit with quittomeasurementdisplay for home, or
    ''' selected on the tapped row, whose button id is used as menus.curpos directly. Nothing runs
    ''' if MouseDown already handled the tap through the value area, and a disabled row only resets
    ''' the cursor to 0.
    ''' </summary>
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click, picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picHome.Click
        Dim intButID As Integer
        If Not noclickevent Then

            intButID = menus.buttonid(sender)

            If intButID = MENU_BUTTONID_QUIT Then
                'QUIT (ESCAPE)
                menus.action = classmenu.menuaction.quit
            ElseIf intButID = MENU_BUTTONID_HOME Then
                'QUIT TO DISPLAY
                menus.action = classmenu.menuaction.quit
                menus.quittomeasurementdisplay = True

            ElseIf intButID <> MENU_BUTTONID_DISABLED Then
                'SELECT SETTING FOR EDIT
                menus.curpos = intButID
                menus.action = classmenu.menuaction.selected
            Else 'LABEL SILENCE BUTTON
                menus.curpos = 0
                menus.action = classmenu.menuaction.none
            End If

            ' Disabled rows skip MenuActions, so no redraw or validation happens for them.
            If intButID <> MENU_BUTTONID_DISABLED Then
                MenuActions()
            End If
        End If
    End Sub

#End Region

#Region "KEY HANDLING"

    'UPDATE HEADER TO DEFINE MENU VERSION
    Private Sub timerUpdateHeader_Tick(sender As Object, e As EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws into the same headerbitmap each tick and reassigns it to picHeader.
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub


    ''' <summary>
    ''' KeyDown only prepares: Escape gives quit, or home with Shift, its pressed look by simulating
    ''' MouseDown at 0,0, and a digit key moves the cursor; the action runs on KeyUp.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        'shortcut Keys
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender
        showcursor = True

        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_MouseDown(picHome, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                End If

            Case Keys.D1 To Keys.D9
                ' Digit n selects row n - 1 when at least n rows exist. Example: key 3 passes when
                ' count is 3 or more, sets curpos 2 and redraws from top row 0.
                If e.KeyCode - Keys.D0 <= menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

        End Select


    End Sub


    ''' <summary>
    ''' Performs what KeyDown prepared: Escape clicks quit or home, Enter edits the current row,
    ''' left and right step it, up and down move the cursor, and a digit opens the row chosen on
    ''' KeyDown.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim dummyargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        'always allow escape
        'allow and process value increment, decrement etc after active editing has been terminated 

        lastkeydownobject = Nothing


        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    ' Nothing is passed as the event args because picMenuItems_Click does not read
                    ' them; the noclickevent check still applies.
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If
            Case Keys.Enter
                If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Keys.Left
                ' Stepping needs a row that shows options and is not disabled; MenuActions
                ' redraws, then the rows are drawn once more.
                If ((menus.item(menus.curpos).flags And classmenu.menuflags.showoptions)) <> 0 And (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    'decrement setting
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                End If

            Case Keys.Right
                If ((menus.item(menus.curpos).flags And classmenu.menuflags.showoptions)) <> 0 And (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    'increment setting
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                End If

            Case Keys.Down
                ' The rows and the scrollbar are both redrawn from menus.toppos after the cursor
                ' moves.
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(BUTTON_UP)

            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
                updateScrollbar(BUTTON_UP)

            Case Keys.D0 To Keys.D9
                ' Relies on KeyDown having set curpos and menus.action to selected for D1 to D9.
                ' D0 always passes the count test, so it runs MenuActions with whatever action is
                ' pending.
                If e.KeyCode - Keys.D0 <= menus.count And (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    MenuActions()
                End If
        End Select


    End Sub
#End Region

#Region "SCROLLBAR CONTROLS"
    ''' <summary>
    ''' Hit test for the handle over the 410-pixel track: its top is toppos / count of the track and
    ''' its height VISIBLEROWS / count of it, rounded to Integer. Example: 10 rows and toppos 3 give
    ''' a top of 3/10 × 410 = 123, and each row spans 41 pixels.
    ''' </summary>
    Private Function touchedScrollHandle(e As MouseEventArgs) As Boolean
        Dim tpos, theight As Integer
        Dim handleratio As Single
        handleratio = classmenu.VISIBLEROWS / (menus.count)
        tpos = (menus.toppos / menus.count) * (bmscrollbar.Height - 4)
        Dim height As Integer = tpos + 2
        theight = (handleratio * (bmscrollbar.Height - 4))

        'SELECT SCROLLTO UP POSITION
        If e.Y >= tpos And e.Y <= tpos + theight Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns how far below the handle top the press landed, so a drag keeps the grab point under
    ''' the pointer; off the handle Nothing converts to 0.
    ''' </summary>
    Private Function touchedScrollHoldPos(e As MouseEventArgs) As Integer
        Dim tpos, theight As Integer
        Dim handleratio As Single
        handleratio = classmenu.VISIBLEROWS / (menus.count)
        tpos = (menus.toppos / menus.count) * (bmscrollbar.Height - 4)
        Dim height As Integer = tpos + 2
        theight = (handleratio * (bmscrollbar.Height - 4))

        'SELECT SCROLLTO UP POSITION
        If e.Y >= tpos And e.Y <= tpos + theight Then
            Return e.Y - tpos
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns -1, which reads as True in the ElseIf test, when the press is above the handle top,
    ''' else 0.
    ''' </summary>
    Private Function touchedScrollHanderAbove(e As MouseEventArgs) As Integer
        Dim tpos, theight As Integer
        Dim handleratio As Single
        handleratio = classmenu.VISIBLEROWS / (menus.count)
        tpos = (menus.toppos / menus.count) * (bmscrollbar.Height - 4)
        Dim height As Integer = tpos + 2
        theight = (handleratio * (bmscrollbar.Height - 4))

        'SELECT SCROLLTO UP POSITION
        If e.Y < tpos Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns -1 when the press is below the handle bottom, else 0.
    ''' </summary>
    Private Function touchedScrollHanderBelow(e As MouseEventArgs) As Integer
        Dim tpos, theight As Integer
        Dim handleratio As Single
        handleratio = classmenu.VISIBLEROWS / (menus.count)
        tpos = (menus.toppos / menus.count) * (bmscrollbar.Height - 4)
        Dim height As Integer = tpos + 2
        theight = (handleratio * (bmscrollbar.Height - 4))

        'SELECT SCROLLTO UP POSITION
        If e.Y > tpos + theight Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' A press on the handle starts a drag; a press above or below pages by VISIBLEROWS rows,
    ''' clamped at 0 or so the last page ends at the final row.
    ''' </summary>
    Private Sub picScrollbar_MouseDown(sender As Object, e As MouseEventArgs) Handles picScrollbar.MouseDown

        If touchedScrollHandle(e) = True Then
            updateScrollbar(BUTTON_DOWN)
            scrolldrag = True
            scrolldragholdpos = touchedScrollHoldPos(e)
        ElseIf touchedScrollHanderAbove(e) Then
            menus.toppos -= classmenu.VISIBLEROWS
            If menus.toppos < 0 Then menus.toppos = 0
            updateScrollbar(BUTTON_UP)
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        ElseIf touchedScrollHanderBelow(e) Then
            menus.toppos += classmenu.VISIBLEROWS
            If menus.toppos + classmenu.VISIBLEROWS > menus.count Then menus.toppos = menus.count - classmenu.VISIBLEROWS
            updateScrollbar(BUTTON_UP)
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
        End If
    End Sub

    ''' <summary>
    ''' A drag maps the handle top back to a row: handletop is clamped to at least 2 and to at most
    ''' Height - theight - 2, then toppos = round(handletop / 410 × count). Example: 10 rows and
    ''' handletop 123 give 3. Rows are redrawn only when toppos changes.
    ''' </summary>
    Private Sub picScrollbar_MouseMove(sender As Object, e As MouseEventArgs) Handles picScrollbar.MouseMove
        Dim theight As Integer
        Dim handleratio As Single
        Dim previoustoppos As Integer
        Dim handletop As Integer
        If scrolldrag Then

            handletop = e.Y - scrolldragholdpos
            If handletop < 2 Then handletop = 2

            handleratio = classmenu.VISIBLEROWS / (menus.count)

            theight = (handleratio * (bmscrollbar.Height - 4))
            If handletop + theight > picScrollbar.Height - 4 Then handletop = picScrollbar.Height - theight - 2

            previoustoppos = menus.toppos
            menus.toppos = Math.Round((handletop / (picScrollbar.Height - 4)) * menus.count)
            If previoustoppos <> menus.toppos Then
                If scrolldrag Then
                    updateScrollbar(BUTTON_DOWN)
                Else
                    updateScrollbar(BUTTON_UP)
                End If
                menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Ends any drag and draws the handle released, even if no drag was in progress.
    ''' </summary>
    Private Sub picScrollbar_MouseUp(sender As Object, e As MouseEventArgs) Handles picScrollbar.MouseUp
        updateScrollbar(BUTTON_UP)
        scrolldrag = False
    End Sub

    ''' <summary>
    ''' Draws pressed first, then scrolls one row only while rows remain below the visible window.
    ''' </summary>
    Private Sub picButDown_MouseDown(sender As Object, e As MouseEventArgs) Handles picButDown.MouseDown
        updateDown(BUTTON_DOWN)
        If menus.count <= classmenu.VISIBLEROWS Then Exit Sub

        If menus.toppos < menus.count - classmenu.VISIBLEROWS Then
            menus.toppos += 1
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            updateScrollbar(BUTTON_UP)
        End If
    End Sub

    Private Sub picButDown_MouseUp(sender As Object, e As MouseEventArgs) Handles picButDown.MouseUp
        updateDown(BUTTON_UP)
    End Sub

    ''' <summary>
    ''' Draws pressed first, then scrolls one row up only while toppos is above 0.
    ''' </summary>
    Private Sub picButUp_MouseDown(sender As Object, e As MouseEventArgs) Handles picButUp.MouseDown
        updateUp(BUTTON_DOWN)
        If menus.count <= classmenu.VISIBLEROWS Then Exit Sub

        If menus.toppos > 0 Then
            menus.toppos -= 1
            menus.drawbuttons(picQuit, picHome, picMenuItems, menus.toppos)
            updateScrollbar(BUTTON_UP)
        End If
    End Sub

    Private Sub picButUp_MouseUp(sender As Object, e As MouseEventArgs) Handles picButUp.MouseUp
        updateUp(BUTTON_UP)
    End Sub



#End Region


    ''' <summary>
    ''' Draws straight into the picture box, unlike quit and home, which go through a new bitmap.
    ''' </summary>
    Private Sub updateUp(ByVal buttonstate As Integer)
        drawiconbutton(picButUp, buttonstate, "", MENUICONS_UP, True, buttoncolouropt)
    End Sub

    Private Sub updateDown(ByVal buttonstate As Integer)
        drawiconbutton(picButDown, buttonstate, "", MENUICONS_DOWN, True, buttoncolouropt)
    End Sub

    ''' <summary>
    ''' The scrollbar with its handle where touchedScrollHandle finds it; state 2 while dragged.
    ''' </summary>
    Private Sub updateScrollbar(ByVal buttonstate As Integer)
        ' Returns on an empty menu, which also avoids dividing by zero in the ratios below.
        If menus.count < 1 Then Exit Sub
        Dim g As Graphics = Graphics.FromImage(bmscrollbar)
        ' Position and size use the same fractions as the hit tests; the handle is drawn 2 pixels
        ' in from the border and at least 26 pixels tall.
        Dim tpos As Integer = (menus.toppos / menus.count) * (bmscrollbar.Height - 4)
        Dim theight As Integer = (classmenu.VISIBLEROWS / menus.count) * (bmscrollbar.Height - 4)
        g.Clear(mainbackcolour)
        g.DrawRectangle(New Pen(sbtextonform.Color), 0, 0, bmscrollbar.Width - 1, bmscrollbar.Height - 1)
        Dim handle As New Bitmap(bmscrollbar.Width - 4, Math.Max(26, theight))
        drawblankbutton(handle, bmbuttonsblank(buttoncolouropt, buttonstate))
        g.DrawImage(handle, 2, tpos + 2)
        g.Dispose()
        ' The same bitmap instance is reassigned each time, so Refresh forces the repaint.
        picScrollbar.Image = bmscrollbar
        picScrollbar.Refresh()
    End Sub

End Class
