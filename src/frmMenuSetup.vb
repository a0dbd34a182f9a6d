''' <summary>
''' Presents the settings menu as a form driven by touch and keyboard. Load picks a preset,
''' SetupMenuItems labels six entries on the shared menus object, and SetupForm lays out the
''' picture-box buttons and starts a one-second header refresh. Mouse, click and key handlers turn
''' input into menus.curpos and menus.action. MenuActions then dispatches on the selected item's
''' label to open sub-dialogs or the method and user list loops. Because those dialogs share the
''' global menus object, MenuActions backs it up first and restores it afterwards, unless the user
''' chose to quit, in which case it sets DialogResult and leaves.
''' </summary>
Public Class frmMenuSetup
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The starting value is always replaced in Load before SetupMenuItems uses it: 30 when
    ''' instrument.cfrenabled is set and 3 otherwise.
    ''' </summary>
    Dim presetmenuindex As Integer = 74 'menus.presetmenuread
    ''' <summary>
    ''' Holds the sender of the last KeyDown until KeyUp clears it, so auto-repeated KeyDown events
    ''' for a held key are ignored. MenuActions also clears it so a key pressed before a dialog does
    ''' not block the next one.
    ''' </summary>
    Dim lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by MouseDown when menus.valuetouched handled the press itself, so the Click that follows
    ''' the same press does not run MenuActions a second time.
    ''' </summary>
    Dim noclickevent As Boolean
    ''' <summary>
    ''' Redraws the header once a second. MenuActions turns it off while sub-dialogs are open, and
    ''' Closing turns it off so it cannot tick on a closed form.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Reused by every MenuActions call to hold a copy of the menus state, which is written back
    ''' after a sub-dialog returns unless the user is quitting.
    ''' </summary>
    Private backupmenus As New classmenu
    ''' <summary>
    ''' Same size as picHeader; the tick handler draws into this one bitmap each time rather than
    ''' creating a new one.
    ''' </summary>
    Dim headerbitmap As Bitmap = New Bitmap(480, 78)
#Region "Start Up"
    Private Sub frmMenuSetup_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub
    Private Sub frmMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The preset index must be chosen before SetupMenuItems passes it to menus.presetmenu; the
        ' 74 from the field declaration never reaches that call.
        If instrument.cfrenabled Then
            presetmenuindex = 30
        Else
            presetmenuindex = 3
        End If

        lastkeydownobject = Nothing
        ' Items are built before the layout because SetupForm reads menus.count to decide which
        ' picture boxes are visible.
        SetupMenuItems(True)
        SetupForm()
    End Sub
#End Region
#Region "Init Controls"
    Public Sub SetupForm()
        picSeparator.Location = New Point(0, 696)
        picSeparator.Size = New Size(480, 4)
        picQuit.Location = New Point(16, 708)
        picQuit.Size = New Size(216, 76)
        ' Menu rows carry their index 0 to 6 as Tag, while quit and home carry the MENU_BUTTONID
        ' constants instead.
        picQuit.Tag = MENU_BUTTONID_QUIT
        picHome.Location = New Point(248, 708)
        picHome.Size = New Size(216, 76)
        picHome.Tag = MENU_BUTTONID_HOME
        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Size(480, 78)


        ' Rows are placed every 84 pixels from y=94 (94, 178, ... 598), each 76 high, leaving
        ' 8-pixel gaps. The last row ends at 674, above the separator at 696 and the quit and home
        ' buttons at 708.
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
        Me.picSeparator.BackColor = separatorcolor


        ' Cleared first so a repeated SetupForm call does not append the seven boxes again; the
        ' list keeps the rows in top-to-bottom order.
        picMenuItems.Clear()
        picMenuItems.Add(Me.picMenu0)
        picMenuItems.Add(Me.picMenu1)
        picMenuItems.Add(Me.picMenu2)
        picMenuItems.Add(Me.picMenu3)
        picMenuItems.Add(Me.picMenu4)
        picMenuItems.Add(Me.picMenu5)
        picMenuItems.Add(Me.picMenu6)

        Dim i As Integer
        ' With menus.count at 6, as SetupMenuItems sets it, rows 0 to 5 are shown and picMenu6 (i
        ' = 6) is hidden.
        For i = 0 To picMenuItems.Count - 1
            picMenuItems(i).Visible = i < menus.count
        Next

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        ' Called directly so the header is drawn at once instead of after the first one-second
        ' interval.
        timerUpdateHeader_Tick(New Object, New System.EventArgs)
        Me.timerUpdateHeader.Interval = 1000
        Me.timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>
    ''' Renders the quit button in the given pressed or released state by drawing into a new bitmap
    ''' of the box's size and handing it to replaceimage; the home variant differs only in label and
    ''' icon.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim buttonbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim gr As Graphics = Graphics.FromImage(buttonbitmap)
        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        gr.Dispose()
        replaceimage(picQuit, buttonbitmap)
    End Sub
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim buttonbitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim gr As Graphics = Graphics.FromImage(buttonbitmap)
        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        gr.Dispose()
        replaceimage(picHome, buttonbitmap)
    End Sub
#End Region
#Region "Mouse Input"
    ''' <summary>
    ''' For a row whose id is non-negative and not disabled, a press that menus.valuetouched accepts
    ''' at the pointer position runs the action at once and suppresses the later Click; the row is
    ''' drawn pressed either way. The quit and home branches are reached only when that first test
    ''' fails.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picQuit.MouseDown, picHome.MouseDown
        Dim buttonid As Integer = menus.buttonid(sender)
        ' Cleared on every press so a suppression from an earlier press cannot carry over.
        noclickevent = False
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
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
    ''' <summary>
    ''' Mirrors MouseDown to redraw the button released; no action runs here, since Click supplies
    ''' it.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picQuit.MouseUp, picHome.MouseUp
        Dim buttonid As Integer = menus.buttonid(sender)
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
            menus.picMenuUpDown(sender, BUTTON_UP)
        ElseIf buttonid = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_UP, picQuit)
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_UP, picHome)
        End If
    End Sub
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picQuit.Click, picHome.Click
        ' Home is treated as quit plus quittomeasurementdisplay, which MenuActions also handles as
        ' a quit. A disabled row resets curpos to 0 and action to none and skips MenuActions.
        If noclickevent Then
            Exit Sub
        End If
        Dim buttonid As Integer
        buttonid = menus.buttonid(sender)
        If buttonid = MENU_BUTTONID_QUIT Then
            menus.action = classmenu.menuaction.quit
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = True
        ElseIf buttonid <> MENU_BUTTONID_DISABLED Then
            ' The id of a row is stored directly as the cursor position, matching the 0 to 6 tags
            ' set in SetupForm.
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
#End Region
    ''---------------------------------------------------------------------------------
    'Updates the header display
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws menus.title into the shared bitmap on each tick, so a changed title shows within
        ' a second.
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

#Region "keyboard"
    ''---------------------------------------------------------------------------------
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' The form is the sender for every key, so after the first KeyDown this exits until KeyUp
        ' clears lastkeydownobject, ignoring auto-repeat.
        If lastkeydownobject Is sender Then
            Exit Sub
        End If
        lastkeydownobject = sender
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                ' Escape only draws quit (or home with Shift) as pressed here; the action itself
                ' runs in KeyUp through the Click handler.
                If e.Shift = True Then
                    Me.picMenuItems_MouseDown(picHome, New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                Else
                    Me.picMenuItems_MouseDown(picQuit, New System.Windows.Forms.MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
                End If
            Case Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' Digits choose a row directly, with D1 mapping to row 0. With six items, D6 gives
                ' 6 - 1 + 1 = 6, which passes and sets curpos 5; D7 gives 7 and is ignored. The
                ' choice is only drawn here and acted on in KeyUp.
                If e.KeyCode - Keys.D1 + 1 <= menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
        End Select
    End Sub
    ''---------------------------------------------------------------------------------
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim clickeventargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        ' Clearing the guard here re-enables KeyDown for the next key press.
        lastkeydownobject = Nothing
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift = True Then
                    ' Passing Nothing as the event args works because picMenuItems_Click never
                    ' reads e.
                    Me.picMenuItems_Click(picHome, Nothing)
                Else
                    Me.picMenuItems_Click(picQuit, Nothing)
                End If
            Case Keys.Enter
                ' The empty Then branch makes Enter do nothing on a disabled item; otherwise the
                ' current row is selected and acted on.
                If menus.item(menus.curpos).flags And classmenu.menuflags.disabled Then
                Else
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Keys.Left
                ' Left and Right act only on items flagged showoptions that are not disabled, and
                ' the buttons are redrawn after MenuActions returns.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
            Case Keys.Right
                If (menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
            Case Keys.Down
                ' Menu_Down and Menu_Up move the cursor inside menus; drawbuttons repaints to show
                ' the new position.
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' Runs the selection that KeyDown made for D1 to D9. KeyDown sets no position for
                ' D0, so for that key MenuActions sees whatever curpos and action are current.
                If e.KeyCode - Keys.D0 <= menus.count And Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    MenuActions()
                End If
        End Select
    End Sub
#End Region
    ''' <summary>
    ''' Dispatches on the label text of the current item compared with lang.names entries, so it
    ''' relies on SetupMenuItems having assigned those same entries. When CFR is off, item 2 carries
    ''' lang.names(15), which no branch matches, so selecting it only resets the action.
    ''' </summary>
    Private Sub MenuActions()
        Dim tstr As String
        'This timer is re-enabled after the backup->restore as the display should have been updated if the menu items have changed
        timerUpdateHeader.Enabled = False
        ' Cleared so the key that opened a sub-dialog cannot leave the KeyDown guard set, since
        ' its KeyUp may reach the dialog instead of this form.
        lastkeydownobject = Nothing

        'record the pointers, item positions and current language setting and mode
        menus.backupto(backupmenus)
        With menus
            If menus.action = classmenu.menuaction.selected Then
                tstr = .item(.curpos).name
                If tstr = lang.names(12) Then    'General
                    frmMenuSetupWizard.ShowDialog()
                ElseIf tstr = lang.names(301) Then
                    frmMenuSetupRecording.ShowDialog()
                ElseIf tstr = lang.names(14) Then
                    listMethods()   'Methods
                ElseIf tstr = lang.names(167) Then
                    listUsers()
                ElseIf tstr = lang.names(17) Then
                    frmMenuSetupReading.ShowDialog()
                ElseIf tstr = lang.names(18) Then
                    frmMenuSetupSystem.ShowDialog()
                End If
                ' Reset after the sub-dialog returns; a quittomeasurementdisplay set inside the
                ' dialog is still seen by the check below.
                menus.action = classmenu.menuaction.none
            ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
                tstr = .item(.curpos).name
                If tstr = lang.names(50) Then
                End If
                menus.action = classmenu.menuaction.none
            End If

            'if user wants to quit the menu use this
            If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
                ' A quit from Click, or quittomeasurementdisplay set by any sub-dialog, ends the
                ' form. Setting DialogResult closes the modal form, and the early exit skips the
                ' restore and leaves the header timer off.
                menus.action = classmenu.menuaction.quit
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Exit Sub
            End If
        End With

        If menus.action <> classmenu.menuaction.quit Then
            menus.action = classmenu.menuaction.none

            'put the pointers, item positions and current language setting and mode back, in case we
            '   want to carry on with this set as is.
            menus.restorefrom(backupmenus)
            SetupMenuItems(False)
            menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        End If
    End Sub

#Region "procedures I want to make use of"
    ''---------------------------------------------------------------------------------
    ''---------------------------------------------------------------------------------
    Function listMethods() As Boolean
        ' Each pass rebuilds the method list and shows it, keeping the cursor and top row in tlist
        ' and tlisttopitem between passes. Option A makes a new method, option B opens method
        ' settings, and a selection edits that method; the loop runs until alist.action is quit.
        Dim tlist As Integer, tlisttopitem As Integer, tmethods As Byte, tmethod As New classmethods.classmethod
        Dim func As Boolean
        Dim tadded As Boolean
        tlist = 0
        tlisttopitem = 0
        ' Tracks the last usemethods value so that a change made in the settings dialog is logged
        ' once as enabled or disabled.
        tmethods = methods.usemethods
        Dim tstr As String = ""
        tadded = False
        Do
            alist.curpos = tlist
            alist.topitem = tlisttopitem
            alist.title = lang.names(140)
            alist.showprevcurpos = False

            alist.items.Clear()
            alist.optAtext = lang.values(35) '"New"
            alist.optAicon = globalicons.tick
            ' "New" is offered only while the method count is below classmethods.MAXMETHODS.
            alist.optAenabled = (methods.items.Count < classmethods.MAXMETHODS)
            alist.optAkey = "N"
            alist.optBtext = lang.names(135) '"Settings"
            alist.optBicon = globalicons.settings
            alist.optBenabled = True
            alist.optBkey = "S"
            tadded = False

            Dim tlistmethod As classmethods.classmethod, tclistitem As classalist.classitem
            For Each tlistmethod In methods.items
                alist.items.Add(New classalist.classitem(tlistmethod.name, buttoncolouropt, 0))
                tclistitem = alist.items(alist.items.Count - 1)
                tclistitem.idbitmap = tlistmethod.idbitmap
            Next
            ' When methods are switched off the list is skipped and the settings dialog opens
            ' directly, as if option B had been chosen.
            If methods.usemethods Then
                frm_UIListOptDialog.ShowDialog()
                tlist = alist.curpos
            Else
                alist.action = classalist.actionresult.optB
            End If
            tlisttopitem = alist.topitem
            If alist.action = classalist.actionresult.optB Then
                frmMenuSetupMethodSettings.ShowDialog()
                methods.savesettingstodatabase()
                ' Leaving the settings with methods off ends the loop, since on the next pass the
                ' list would be skipped and settings reopened.
                If methods.usemethods = 0 Or menus.quittomeasurementdisplay Then
                    alist.action = classalist.actionresult.quit
                End If
                If methods.usemethods <> tmethods Then
                    If methods.usemethods Then
                        tstr = "Methods enabled."
                    Else
                        tstr = "Methods disabled."
                    End If
                    syslog.add(classsyslog.types.useractivity, tstr)
                End If
                tmethods = methods.usemethods
            ElseIf alist.action = classalist.actionresult.selected Or alist.action = classalist.actionresult.optA Then
                Dim nameaccepted As Boolean = True
                If alist.action = classalist.actionresult.optA Then
                    Dim tempitem As New classmethods.classmethod()
                    ' A new method starts as a copy of the first entry and is added only after
                    ' requestProfileName accepts a unique name; declining leaves the list
                    ' unchanged.
                    methods.copycontents(methods.items(0), tempitem)
                    nameaccepted = requestProfileName(tempitem, 0, 0)
                    If nameaccepted Then
                        ' tlist takes the count before the add, so with three methods it becomes
                        ' 3, the position past the existing ones. That index is later passed to
                        ' methods.edit.
                        tlist = methods.items.Count
                        tadded = True
                        methods.add(tempitem)
                        methods.copycontents(tempitem, methodtoedit)
                        frmMenuSetupMethodItem.allowdelete = False
                    ElseIf menus.quittomeasurementdisplay Then
                        alist.action = classalist.actionresult.quit
                    End If
                Else
                    methods.copycontents(methods.items(tlist), methodtoedit)
                    ' Only rows above 1 may be deleted, so the first two methods can never be
                    ' removed from here.
                    frmMenuSetupMethodItem.allowdelete = tlist > 1
                End If

                If nameaccepted Then
                    ' Snapshot of the method before editing, compared afterwards with different()
                    ' so that only a real change is logged as altered.
                    methodtoedit.copycontents(tmethod)
                    frmMenuSetupMethodItem.deletemethod = False
                    frmMenuSetupMethodItem.titletype = 1 'edit the title on exit   
                    frmMenuSetupMethodItem.deletemethod = False
                    frmMenuSetupMethodItem.ShowDialog()
                    ' A plain quit from the editor returns to the list, while quitheld or a
                    ' pending quit to the measurement display also closes the list.
                    If alist.action = classalist.actionresult.quit Then
                        alist.action = classalist.actionresult.none
                    End If
                    If alist.action = classalist.actionresult.quitheld Or menus.quittomeasurementdisplay Then
                        alist.action = classalist.actionresult.quit
                    End If
                    If frmMenuSetupMethodItem.deletemethod Then
                        syslog.add(classsyslog.types.useractivity, "Method " & methodtoedit.name & " deleted. (" & methodtoedit.summary & ")")
                        methods.remove(methodtoedit.name)
                        ' After a delete the positions go back to the top, since the old index may
                        ' no longer exist.
                        tlist = 0
                        tlisttopitem = 0
                    Else
                        methods.edit(methodtoedit, tlist)
                        If tadded Then
                            syslog.add(classsyslog.types.useractivity, "Method " & methodtoedit.name & " added. (" & methodtoedit.summary & ")")
                        ElseIf methodtoedit.different(tmethod, False) Then
                            syslog.add(classsyslog.types.useractivity, "Method " & methodtoedit.name & " altered. (" & methodtoedit.summary & ")")
                        End If
                    End If
                End If
                ' If methods are off after this pass, the loop ends.
                If methods.usemethods = 0 Then
                    alist.action = classalist.actionresult.quit
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit
        Return func
    End Function
    ''' <summary>
    ''' Asks for a profile name of up to 15 lower-case characters. A non-zero mode means rename,
    ''' pre-filling the current name under the title lang.names(85); mode 0 starts blank under
    ''' lang.names(86). The result is CByte of a Boolean, 255 when accepted and 0 otherwise, which
    ''' the caller reads back as True or False.
    ''' </summary>
    Function requestProfileName(ByRef tempitem As classmethods.classmethod, ByVal mode As Byte, ByVal ignoreitem As Byte) As Byte
        Dim ti As Byte, func As Boolean = True
        If mode Then
            alphain.title = lang.names(85)
        Else
            alphain.title = lang.names(86)
        End If
        numin.title = alphain.title
        ' Pressing Enter with an empty name shows the dialog again; any other action, or a
        ' non-empty name, ends the loop.
        Do
            alphain.caption = lang.names(76) '"Profile Name"
            alphain.maxtextlen = 15
            alphain.allowcase = False
            alphain.lcase = True
            If mode Then
                alphain.text = tempitem.name
            Else
                alphain.text = ""
            End If
            alphain.showdialog()
        Loop Until alphain.action <> classalphain.alphainaction.enter Or alphain.text <> ""
        If alphain.action = classalphain.alphainaction.quit Then
            func = False
        End If

        If func Then
            ' Names are checked against every method. The second test rejects any match except at
            ' ignoreitem; the first also rejects a match at ignoreitem when mode is 0. So creating
            ' a name equal to items(0).name with ignoreitem 0 fails, while renaming item 2 to its
            ' own name with ignoreitem 2 passes.
            For ti = 0 To methods.items.Count - 1
                If alphain.text = methods.items(ti).name Then
                    If mode = 0 Then
                        func = False
                    ElseIf ti <> ignoreitem And mode <> 0 Then 'mode = 1 meaning it's a rename operation
                        func = False
                    End If
                End If
                If alphain.text = methods.items(ti).name And ti <> ignoreitem Then
                    func = False
                End If
            Next
            If func Then
                tempitem.name = alphain.text
            Else
                ' Only a rejected duplicate shows this message; a quit from the name dialog skips
                ' the whole block and returns 0 silently.
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", globalicons.info, False, False, False)
            End If
        End If
        requestProfileName = CByte(func)
    End Function

#End Region

#Region "device"
    ''' <summary>
    ''' Lists users from member index 2 upward, so the first two entries are never shown, counted or
    ''' selectable here, and row n maps back to member n + 2. Option A creates a user, option B
    ''' opens security preferences, and a selection opens that user. The loop ends on quit, on
    ''' quittomeasurementdisplay, or when no user is logged in.
    ''' </summary>
    Sub listUsers()
        Dim tuser As Integer
        Dim proceed As Boolean = True
        Dim tval As String
        Dim namewidth As Integer
        Dim tlist As Integer
        Dim tlisttopitem As Integer
        tlist = 0
        tlisttopitem = 0
        Dim tgraph As Graphics = Me.CreateGraphics
        Do
            ' Reserves text width for the suffix. Outside high_cfr each row shows " - " and the
            ' pin, so the name width is 400 minus the width of that prefix with a pin-length run
            ' of zeros, for example " - 0000" for four digits. In high_cfr no pin is shown and
            ' only a "." is allowed for.
            tval = New String("0"c, users.pinlength)
            namewidth = 400
            If users.protectionlevel <> classusers.protectionlevels.high_cfr Then
                tval = " - " + tval
                namewidth = namewidth - stringwidth(tval, ftmenuvalue, tgraph)
            Else
                namewidth = namewidth - stringwidth(".", ftmenuvalue, tgraph)
            End If
            alist.clear(lang.names(167), True) ' "Users"
            For ti As Integer = 2 To users.member.Count - 1
                tval = users.member(ti).name
                If users.protectionlevel = classusers.protectionlevels.high_cfr Then
                    ' trimstring returns True when it had to shorten the name, and a "." is then
                    ' appended to mark the cut.
                    If trimstring(tval, users.member(ti).name, namewidth, enumtrimside.left, ftmenuvalue, tgraph) Then
                        tval = tval + "."
                    End If
                Else
                    If trimstring(tval, users.member(ti).name, namewidth, enumtrimside.left, ftmenuvalue, tgraph) Then
                        tval = tval + ". - " + users.member(ti).pin
                    Else
                        tval = tval + " - " + users.member(ti).pin
                    End If
                End If
                alist.items.Add(New classalist.classitem(tval, buttoncolouropt, 0))
            Next
            alist.optAtext = lang.values(35) ' "New"
            alist.optAkey = "N"
            alist.optAicon = globalicons.tick
            ' The two hidden entries are left out of the count compared with MAXUSERS.
            alist.optAenabled = (users.member.Count - 2) < MAXUSERS
            alist.optBenabled = True
            alist.optBtext = lang.names(150) ' "Preferences"
            alist.optBicon = globalicons.settings
            alist.optBkey = "P"
            alist.curpos = tlist
            alist.topitem = tlisttopitem
            alist.showoptdialog("", "", False, False)

            If alist.action = classalist.actionresult.selected Or alist.action = classalist.actionresult.optA Then
                tlist = alist.curpos
                tlisttopitem = alist.topitem
                proceed = True
                If alist.action = classalist.actionresult.optA Then
                    Dim tempuser As New classusers.classmember()
                    ' The login name is limited to 14 characters, forced to lower case, and
                    ' checked below against existing names.
                    alphain.title = lang.names(165) ' "Create User"
                    alphain.caption = lang.names(160) + ":" '"Name" + ":"
                    alphain.lcase = True
                    alphain.allowcase = False
                    alphain.maxtextlen = 14
                    alphain.text = ""
                    alphain.showdialog()
                    If alphain.action = classalphain.alphainaction.quit Then
                        proceed = False
                    End If
                    If proceed Then
                        ' Zero from duplicatename means the name is free; any other result shows
                        ' the message and cancels creation.
                        If users.duplicatename(alphain.text, users.member.Count) = 0 Then
                            tempuser.name = alphain.text
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(1) + ",,,", globalicons.stop, False, False, False)
                            proceed = False
                        End If
                    End If
                    If proceed Then
                        alphain.title = lang.names(165)
                        alphain.caption = lang.names(161) + ":" '"Actual Name" + ":"       'use this as actual user name
                        alphain.maxtextlen = 24
                        alphain.allowcase = True
                        alphain.text = ""
                        alphain.showdialog()
                        ' Case is allowed only for the actual name and switched off again straight
                        ' after, so later alphain prompts start with it off.
                        alphain.allowcase = False
                        If alphain.action = classalphain.alphainaction.quit Then
                            proceed = False
                        End If
                    End If
                    If proceed Then
                        If users.duplicateactualname(alphain.text, users.member.Count) = 0 Then
                            tempuser.actualname = alphain.text
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(4), lang.keyrefs(16), globalicons.stop, False, False, False)
                            proceed = False
                        End If
                    End If

                    If proceed Then
                        proceed = users.enterpin(tempuser.pin, users.member.Count, lang.names(165), False)
                    End If
                    If proceed And users.protectionlevel = classusers.protectionlevels.high_cfr Then
                        frmMenuSetupUsersCFRReview.username = tempuser.name
                        frmMenuSetupUsersCFRReview.actname = tempuser.actualname

                        If frmMenuSetupUsersCFRReview.ShowDialog() <> DialogResult.Yes Then
                            proceed = False
                        End If

                    End If
                    ' Every earlier step can cancel by clearing proceed. Nothing is added, and
                    ' nothing is logged, unless all of them succeed.
                    If proceed Then
                        users.add(tempuser)
                        ' The new user is taken to be the last member, and both the rights and
                        ' user dialogs are pointed at that index before being shown.
                        tuser = users.member.Count - 1
                        syslog.add(classsyslog.types.UserManagement, "User " & tempuser.name & " created.")
                        frmMenuSetupUsersRights.userindex = tuser
                        frmMenuSetupUsersRights.ShowDialog()
                        ' The user dialog is skipped if a quit to the measurement display is
                        ' already pending, but the new member is still saved.
                        If Not menus.quittomeasurementdisplay Then
                            frmMenuSetupUsersUser.userindex = tuser
                            frmMenuSetupUsersUser.ShowDialog()
                        End If
                        users.member(tuser).save(False)
                    End If
                Else
                    ' List rows start at member 2, so row 0 opens member 2.
                    tuser = alist.curpos + 2
                    'user request
                    frmMenuSetupUsersUser.userindex = tuser

                    frmMenuSetupUsersUser.ShowDialog()
                End If
                If proceed Then
                    If frmMenuSetupUsersUser.deleteuser Then
                        ' Deleting the logged-in user logs everyone out and forces a quit to the
                        ' measurement display; users.loggedin = 0 also ends this loop.
                        If tuser = users.loggedin Then
                            users.loggedin = 0
                            menus.quittomeasurementdisplay = True
                        End If
                        users.remove(users.member(tuser).name)
                    End If
                End If
                alist.action = classalist.actionresult.none
            ElseIf alist.action = classalist.actionresult.optB Then
                userSettings()
                alist.action = classalist.actionresult.none
            End If
            If menus.quittomeasurementdisplay Then
                alist.action = classalist.actionresult.quit
            End If
            ' On every pass, if member 2's pin equals users.disablingpin, keeploggedin is switched
            ' off and saved.
            If users.member(2).pin = users.disablingpin Then
                If users.keeploggedin Then
                    users.keeploggedin = 0
                    users.savesettingtodatabase()
                End If
            End If
        Loop Until alist.action = classalist.actionresult.quit Or users.loggedin = 0
        tgraph.Dispose()
    End Sub
    ''' <summary>
    ''' Lets the user choose a protection level through alist.autolist, working on a local copy of
    ''' the level. A level whose pin length differs from the current one needs confirmation. A
    ''' confirmed change resets the pins of members 2 to 4 and deletes every member from index 5 on,
    ''' and a snapshot taken first decides what is logged.
    ''' </summary>
    Private Sub userSettings()
        Dim tpin As String
        Dim pinnumlen As Byte
        Dim warningstr As String
        Dim allowed As Boolean = False
        Dim settingsbefore As New classusers

        'check for detectable changes in the user settings
        users.settingscopycontents(settingsbefore)
        Dim protectionlevel As classusers.protectionlevels = users.protectionlevel

        With users
            With alist
                .autolist(protectionlevel, lang.names(150), 73, 4)

                If .action = classalist.actionresult.selected Then
                    ' A custom level is applied before its dialog opens. If the dialog changed the
                    ' pin length and the warning gets any answer but 1, only the pin length is put
                    ' back.
                    If protectionlevel = classusers.protectionlevels.custom Then
                        pinnumlen = users.pinlength
                        users.protectionlevel = protectionlevel
                        frmMenuSetupUsersCustom.ShowDialog()
                        If users.pinlength <> pinnumlen Then
                            warningstr = lang.dialogsmulti(New Integer() {140, 141, 142, 143, 139})
                            If msgpopup.showdialog(lang.dialogs(9), warningstr, lang.keyrefsmuli(New Integer() {18, 19}), globalicons.warning, False, False, False) = 1 Then
                                allowed = True
                            Else
                                users.pinlength = pinnumlen
                            End If
                        End If
                    Else
                        ' Preset levels fix the pin length at 4 for med and high_cfr and 3 for the
                        ' others; when that matches the current length, the level is applied
                        ' without asking.
                        If protectionlevel = classusers.protectionlevels.med Or protectionlevel = classusers.protectionlevels.high_cfr Then
                            pinnumlen = 4
                        Else
                            pinnumlen = 3
                        End If
                        If pinnumlen <> users.pinlength Then
                            warningstr = lang.dialogsmulti(New Integer() {135, 136, 137, 138, 139})
                            If msgpopup.showdialog(lang.dialogs(9), warningstr, lang.keyrefsmuli(New Integer() {18, 19}), globalicons.warning, False, False, False) = 1 Then
                                allowed = True
                                users.protectionlevel = protectionlevel
                                users.setpresetprotectionlevel()
                            End If
                        Else
                            users.protectionlevel = protectionlevel
                            users.setpresetprotectionlevel()
                        End If
                    End If
                    '-----save new users version
                    If allowed Then
                        ' Pins are padded to the new length with leading zeros. For length 4, tpin
                        ' is "0", giving "0000", "0355" and "0123"; for length 3, tpin is empty.
                        tpin = New String("0"c, users.pinlength - 3)

                        users.member(2).pin = tpin & "000"
                        users.member(2).save(False)
                        users.member(3).pin = tpin & "355"
                        users.member(3).save(False)
                        users.member(4).pin = tpin & "123"
                        users.member(4).save(False)
                        ' Removing member 5 repeatedly shifts the rest down, so this deletes every
                        ' user past index 4.
                        Do Until users.member.Count <= 5
                            users.remove(users.member(5).name)
                        Loop

                    End If
                    ' Settings are saved whenever a level was selected, whether or not a
                    ' pin-length change was confirmed.
                    users.savesettingtodatabase()

                End If
            End With
        End With

        If settingsbefore.settingsdifferent(users) Then
            If settingsbefore.pinlength <> users.pinlength Then
                syslog.add(classsyslog.types.UserManagement, "Security settings changed, any custom users have been deleted.")
            Else
                syslog.add(classsyslog.types.UserManagement, "Security settings changed.")
            End If
        End If

    End Sub
#End Region
    Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        ' Loads the preset chosen in Load, passing init through: True from Load, False when
        ' rebuilding after a sub-dialog. The six labels set below are the same lang.names entries
        ' MenuActions compares against, with item 2 becoming the users entry only when CFR is
        ' enabled.
        menus.presetmenu(presetmenuindex, init)
        With menus.item(0)
            .setup(lang.names(12), 0, "", 0) 'General
        End With
        With menus.item(1)
            .setup(lang.names(14), 0, "", 0) 'Methods
        End With
        If instrument.cfrenabled Then
            With menus.item(2)
                .setup(lang.names(167), 0, "", 0)
            End With
        Else
            With menus.item(2)
                .setup(lang.names(15), 0, "", 0)
            End With
        End If
        With menus.item(3)
            .setup(lang.names(17), 0, "", 0)
        End With
        With menus.item(4)
            .setup(lang.names(301), 0, "", 0)
        End With

        With menus.item(5)
            .setup(lang.names(18), 0, "", 0)
        End With

        ' Limits the visible rows to six of the seven picture boxes and caps digit selection at
        ' D6.
        menus.count = 6
        globalheadericon = globalicons.settings

        UpdateMenuValues()
    End Sub

#Region "Updates"

    ''---------------------------------------------------------------------------------
    Sub UpdateMenuValues()

    End Sub
#End Region

End Class
