''' <summary>
''' The classmenu-driven menu screen that the setup, data and service menus share: header, seven
''' rows, Quit and Home, mouse and key handling and the one-second header refresh, as in
''' frmMenuSetup. A screen inherits it and overrides SetupMenuItems, MenuSelected and MenuLeftRight.
''' </summary>
Public Class frm_UIMenuTemplate
    Inherits System.Windows.Forms.Form

    Protected WithEvents picHeader As New PictureBox
    Protected WithEvents picQuit As New PictureBox
    Protected WithEvents picHome As New PictureBox
    Protected WithEvents picSeparator As New PictureBox
    Protected WithEvents picMenu0 As New PictureBox
    Protected WithEvents picMenu1 As New PictureBox
    Protected WithEvents picMenu2 As New PictureBox
    Protected WithEvents picMenu3 As New PictureBox
    Protected WithEvents picMenu4 As New PictureBox
    Protected WithEvents picMenu5 As New PictureBox
    Protected WithEvents picMenu6 As New PictureBox
    Protected WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Protected picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' menus is saved here before each handler and restored after it, because a handler may open
    ''' child menus that overwrite the shared menus.
    ''' </summary>
    Protected backupmenus As New classmenu
    ''' <summary>
    ''' This holds the sender of the last KeyDown until KeyUp, so auto-repeated key downs are
    ''' ignored.
    ''' </summary>
    Dim lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' This is set when a MouseDown already acted on a row's value area, so that the Click which
    ''' follows does not act again.
    ''' </summary>
    Dim noclickevent As Boolean
    Dim headerbitmap As Bitmap = New Bitmap(480, 78)

    Public Sub New()
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.ControlDark
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.KeyPreview = True
        picSeparator.SetBounds(0, 696, 480, 4)
        picQuit.SetBounds(16, 708, 216, 76)
        picQuit.Tag = MENU_BUTTONID_QUIT
        picHome.SetBounds(248, 708, 216, 76)
        picHome.Tag = MENU_BUTTONID_HOME
        picHeader.SetBounds(0, 0, 480, 78)
        picMenuItems.AddRange(New PictureBox() {picMenu0, picMenu1, picMenu2, picMenu3, picMenu4, picMenu5, picMenu6})
        ' Rows are 76 pixels high with an 8 pixel gap, as in frmMenuSetup.
        For i As Integer = 0 To picMenuItems.Count - 1
            picMenuItems(i).SetBounds(16, 94 + 84 * i, 448, 76)
            ' The Tag holds the row's slot. Quit and Home carry MENU_BUTTONID tags instead, and
            ' menus.buttonid reads the id back from the sender.
            picMenuItems(i).Tag = i
            AddHandler picMenuItems(i).MouseDown, AddressOf picMenuItems_MouseDown
            AddHandler picMenuItems(i).MouseUp, AddressOf picMenuItems_MouseUp
            AddHandler picMenuItems(i).Click, AddressOf picMenuItems_Click
        Next
        ' Quit and Home share the row handlers, and the id returned by menus.buttonid sends them
        ' down their own branches.
        For Each p As PictureBox In New PictureBox() {picQuit, picHome}
            AddHandler p.MouseDown, AddressOf picMenuItems_MouseDown
            AddHandler p.MouseUp, AddressOf picMenuItems_MouseUp
            AddHandler p.Click, AddressOf picMenuItems_Click
        Next
        Me.Controls.Add(picHeader)
        Me.Controls.AddRange(picMenuItems.ToArray())
        Me.Controls.Add(picSeparator)
        Me.Controls.Add(picQuit)
        Me.Controls.Add(picHome)
    End Sub

#Region "Overridables"
    ''' <summary>Fills menus: title, rows, count and globalheadericon. init is True only on Load.</summary>
    Protected Overridable Sub SetupMenuItems(ByVal init As Boolean)
    End Sub
    ''' <summary>A row was chosen by a click, Enter or a digit key.</summary>
    Protected Overridable Sub MenuSelected(ByVal name As String)
    End Sub
    ''' <summary>Left or Right (menus.action tells which) on a row with the showoptions flag.</summary>
    Protected Overridable Sub MenuLeftRight(ByVal name As String)
    End Sub
    ''' <summary>Runs once when the screen closes through Quit or Home.</summary>
    Protected Overridable Sub MenuClosing()
    End Sub
#End Region

#Region "Start Up"
    Private Sub frm_UIMenuTemplate_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub
    Private Sub frm_UIMenuTemplate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lastkeydownobject = Nothing
        noclickevent = False
        ' Load resets the cursor, scroll position and action before SetupMenuItems(True), so a
        ' reopened screen starts at the top.
        menus.curpos = 0
        menus.toppos = 0
        menus.action = classmenu.menuaction.none
        SetupMenuItems(True)
        SetupForm()
    End Sub
    Public Sub SetupForm()
        Me.BackColor = mainbackcolour
        Me.picSeparator.BackColor = separatorcolor
        For i As Integer = 0 To picMenuItems.Count - 1
            ' Rows beyond menus.count are hidden. Seven rows is the most that can be shown.
            picMenuItems(i).Visible = i < menus.count
        Next
        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
        ' The header is drawn at once rather than after the first one-second tick.
        timerUpdateHeader_Tick(Nothing, Nothing)
        Me.timerUpdateHeader.Interval = 1000
        Me.timerUpdateHeader.Enabled = True
    End Sub
    ''' <summary>Redraws the rows after a value changed.</summary>
    Protected Sub RedrawMenu()
        For i As Integer = 0 To picMenuItems.Count - 1
            picMenuItems(i).Visible = i < menus.count
        Next
        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
    End Sub
    Private Sub updateQuitButton(ByVal buttonstate As Integer)
        Dim buttonbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        picQuit.Image = buttonbitmap
    End Sub
    Private Sub updateHomeButton(ByVal buttonstate As Integer)
        Dim buttonbitmap As New Bitmap(picHome.Width, picHome.Height)
        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        picHome.Image = buttonbitmap
    End Sub
#End Region

#Region "Mouse Input"
    Protected Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim buttonid As Integer = menus.buttonid(sender)
        noclickevent = False
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
            ' A touch on the value area acts immediately on MouseDown, through MenuActions.
            ' noclickevent then stops the Click from also running.
            If menus.valuetouched(e.X, e.Y, sender, buttonid) Then
                MenuActions()
                noclickevent = True
            End If
            menus.picMenuUpDown(sender, BUTTON_DOWN)
        ElseIf buttonid = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_DOWN)
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_DOWN)
        End If
    End Sub
    Protected Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim buttonid As Integer = menus.buttonid(sender)
        If buttonid >= 0 And buttonid <> MENU_BUTTONID_DISABLED Then
            menus.picMenuUpDown(sender, BUTTON_UP)
        ElseIf buttonid = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_UP)
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_UP)
        End If
    End Sub
    Protected Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A Click after a value touch is ignored. The flag is cleared again by the next MouseDown.
        If noclickevent Then
            Exit Sub
        End If
        Dim buttonid As Integer = menus.buttonid(sender)
        If buttonid = MENU_BUTTONID_QUIT Then
            menus.action = classmenu.menuaction.quit
        ElseIf buttonid = MENU_BUTTONID_HOME Then
            ' Home is a quit that also sets quittomeasurementdisplay, which MenuActions checks to
            ' close every level.
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = True
        ElseIf buttonid <> MENU_BUTTONID_DISABLED Then
            menus.curpos = buttonid
            menus.action = classmenu.menuaction.selected
        Else
            ' A disabled row resets the cursor to 0 and runs no action.
            menus.curpos = 0
            menus.action = classmenu.menuaction.none
        End If
        If buttonid <> MENU_BUTTONID_DISABLED Then
            MenuActions()
        End If
    End Sub
#End Region

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

#Region "keyboard"
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Repeats of a held key are ignored until its KeyUp clears lastkeydownobject.
        If lastkeydownobject Is sender Then
            Exit Sub
        End If
        lastkeydownobject = sender
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                ' Escape only draws Quit (or Home with Shift) pressed here. The quit itself
                ' happens on release, through the Click path.
                picMenuItems_MouseDown(If(e.Shift, picHome, picQuit), New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0))
            Case Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' A digit key on its way down only moves and shows the cursor. For example, D3
                ' with menus.count of 3 or more sets curpos to 2 and action to selected.
                If e.KeyCode - Keys.D1 + 1 <= menus.count Then
                    menus.curpos = e.KeyCode - Keys.D1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
        End Select
    End Sub
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        lastkeydownobject = Nothing
        Select Case e.KeyCode
            Case Keys.Escape
                picMenuItems_Click(If(e.Shift, picHome, picQuit), Nothing)
            Case Keys.Enter
                ' Enter on a disabled row is ignored.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If
            Case Keys.Left, Keys.Right
                ' Left and Right act only on a row that has showoptions and is not disabled.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    menus.action = If(e.KeyCode = Keys.Left, classmenu.menuaction.left, classmenu.menuaction.right)
                    MenuActions()
                End If
            Case Keys.Down
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            Case Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' The digit chosen on KeyDown is run on release. The check is the same count test
                ' as on KeyDown, and it also skips a disabled row.
                If e.KeyCode - Keys.D0 <= menus.count And (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    MenuActions()
                End If
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' The cycle of frmMenuSetup.MenuActions: back up the shared menus, run the derived screen's
    ''' handler (which may open child dialogs), close on quit or Home, else restore and redraw.
    ''' </summary>
    Protected Sub MenuActions()
        ' The header timer is paused while the handler and any child dialogs it opens run, and it
        ' restarts only when this screen stays open.
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing
        menus.backupto(backupmenus)
        If menus.action = classmenu.menuaction.selected Then
            MenuSelected(menus.item(menus.curpos).name)
            ' A handler that leaves the action as selected is reset to none. A handler that set
            ' quit keeps it for the check below.
            If menus.action = classmenu.menuaction.selected Then menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            MenuLeftRight(menus.item(menus.curpos).name)
            ' After Left or Right, only quit survives. Any other action becomes none.
            If menus.action <> classmenu.menuaction.quit Then menus.action = classmenu.menuaction.none
        End If
        ' quittomeasurementdisplay may also have been set by a child dialog's Home, so this screen
        ' closes too and the Home passes up level by level.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Then
            menus.action = classmenu.menuaction.quit
            MenuClosing()
            Me.DialogResult = Windows.Forms.DialogResult.OK
            ' Quit closes this screen only; Home (quittomeasurementdisplay) closes every level.
            If Not menus.quittomeasurementdisplay Then menus.action = classmenu.menuaction.none
            Exit Sub
        End If
        menus.action = classmenu.menuaction.none
        ' The saved menus is restored first. SetupMenuItems(False) then rebuilds the rows and
        ' title with current values, without resetting curpos.
        menus.restorefrom(backupmenus)
        SetupMenuItems(False)
        RedrawMenu()
        ' The header is redrawn at once, because the handler may have changed the title.
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Enabled = True
    End Sub
End Class
