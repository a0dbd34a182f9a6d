''' <summary>
''' What every entry dialog of the UI shares: the 480x800 borderless screen, the header with its
''' one-second refresh, the separator, Quit and Home. A held Quit (1 s) acts as Home. Each time
''' the dialog is shown startdialog runs; Quit and Home call quit, then the dialog closes.
''' </summary>
Public Class frm_UIDialogBase
    Inherits System.Windows.Forms.Form

    Protected WithEvents picHeader As New PictureBox
    Protected WithEvents picSeparator As New PictureBox
    Protected WithEvents picQuit As New PictureBox
    Protected WithEvents picHome As New PictureBox
    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerQuitHeld As New Timer
    ''' <summary>
    ''' One bitmap is redrawn on every header tick and assigned again to picHeader.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, 78)
    ' The Quit or Home press in progress (a release elsewhere does nothing).
    Private pressed As Object
    ''' <summary>False where a held Quit is only Quit, taken at its release.</summary>
    Protected quitheldhome As Boolean = True

    Public Sub New()
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        ControlBox = False
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        ClientSize = New Size(480, 800)
        ' With KeyPreview on, the form's OnKeyDown and OnKeyUp see Escape whichever control has
        ' focus.
        KeyPreview = True
        picHeader.SetBounds(0, 0, 480, 78)
        picSeparator.SetBounds(0, 696, 480, 4)
        picQuit.SetBounds(16, 708, 216, 76)
        picQuit.Tag = MENU_BUTTONID_QUIT
        picHome.SetBounds(248, 708, 216, 76)
        picHome.Tag = MENU_BUTTONID_HOME
        Controls.AddRange(New Control() {picHeader, picSeparator, picQuit, picHome})
        timerUpdateHeader.Interval = 1000
        ' A Quit held for 1000 ms acts as Home. This timer is started only by a Quit press.
        timerQuitHeld.Interval = 1000
    End Sub

    ''' <summary>The header title.</summary>
    Protected Overridable Function headertitle() As String
        Return ""
    End Function

    ''' <summary>Runs each time the dialog is shown: read the shared class and draw.</summary>
    Protected Overridable Sub startdialog()
    End Sub

    ''' <summary>Quit (home False) or Home / held Quit (home True): set the shared class's action.</summary>
    Protected Overridable Sub quit(ByVal home As Boolean)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            BackColor = mainbackcolour
            picSeparator.BackColor = separatorcolor
            ' pressed is cleared on every showing, so a press left over from the previous showing
            ' cannot quit this one.
            pressed = Nothing
            drawquithome(picQuit, BUTTON_UP)
            drawquithome(picHome, BUTTON_UP)
            ' startdialog runs before the first header draw, so headertitle can read state that
            ' startdialog sets up.
            startdialog()
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        Else
            timerUpdateHeader.Enabled = False
            ' Hiding the dialog stops both timers, so a hold that is still running cannot call
            ' quit after the dialog has closed.
            timerQuitHeld.Enabled = False
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, headertitle(), False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub drawquithome(ByVal pic As PictureBox, ByVal buttonstate As Integer)
        If pic Is picQuit Then
            drawiconbutton(pic, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        Else
            drawiconbutton(pic, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        End If
    End Sub

    Private Sub quithome_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picQuit.MouseDown, picHome.MouseDown
        pressed = sender
        drawquithome(sender, BUTTON_DOWN)
        ' Home never starts the hold timer. Quit starts it only when quitheldhome is True.
        timerQuitHeld.Enabled = sender Is picQuit And quitheldhome
    End Sub

    Private Sub quithome_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picQuit.MouseUp, picHome.MouseUp
        timerQuitHeld.Enabled = False
        ' A release on the other button does nothing. So does a release after the hold tick,
        ' because the tick already cleared pressed. For example, Quit held for 1.2 s quits as Home
        ' at 1 s, and its later MouseUp exits here.
        If Not pressed Is sender Then Exit Sub
        pressed = Nothing
        quit(sender Is picHome)
        ' Quit and Home both close with Cancel. Only the argument passed to quit tells them apart.
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub timerQuitHeld_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerQuitHeld.Tick
        timerQuitHeld.Enabled = False
        pressed = Nothing
        quit(True)
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    ''' <summary>Escape draws Quit pressed (Shift: Home); its release quits.</summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        showcursor = True
        ' The check on pressed ignores the auto-repeated key downs of a held Escape.
        If e.KeyCode = Keys.Escape And pressed Is Nothing Then
            pressed = If(e.Shift, picHome, picQuit)
            drawquithome(pressed, BUTTON_DOWN)
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape And Not pressed Is Nothing Then
            ' The release acts on the button chosen at key down. So Escape pressed with Shift
            ' still gives Home even if Shift is let go first.
            quithome_MouseUp(pressed, Nothing)
        End If
        MyBase.OnKeyUp(e)
    End Sub
End Class

''' <summary>
''' The pick list of alist: a row per item (index, icon, text, id picture), Up/Down and a
''' scrollbar when the items do not fit. A touch or Enter selects, a long press returns held
''' (allowhold), digits pick the row with that number.
''' </summary>
Public Class frm_UIListDialog
    Inherits frm_UIDialogBase

    ''' <summary>
    ''' Each row's Tag holds its slot number, 0 to visiblerows - 1, and alist.itemat maps a slot to
    ''' an item index.
    ''' </summary>
    Protected rows As New List(Of PictureBox)
    Protected WithEvents picUp As New PictureBox
    Protected WithEvents picDown As New PictureBox
    Protected WithEvents picScrollbar As New PictureBox
    Private WithEvents timerHeld As New Timer
    ''' <summary>
    ''' -1 means that no row is pressed.
    ''' </summary>
    Private pressedrow As Integer = -1
    ''' <summary>
    ''' This is set when the hold fired, so that the following release does not also choose the row.
    ''' </summary>
    Private heldfired As Boolean

    Public Sub New()
        ' The plain list shows seven rows.
        Me.New(7)
    End Sub

    Protected Sub New(ByVal visiblerows As Integer)
        For i As Integer = 0 To visiblerows - 1
            Dim p As New PictureBox
            ' Rows are 76 pixels high at a pitch of 84. With 7 rows the last one starts at y = 598
            ' and ends at 674, above the separator at 696.
            p.SetBounds(16, 94 + 84 * i, 448, 76)
            p.Tag = i
            AddHandler p.MouseDown, AddressOf row_MouseDown
            AddHandler p.MouseUp, AddressOf row_MouseUp
            rows.Add(p)
        Next
        picUp.SetBounds(389, 94, 76, 76)
        ' Down sits in the last row's slot at the right. With 7 rows that is y = 598.
        picDown.SetBounds(389, 94 + 84 * (visiblerows - 1), 76, 76)
        ' The scrollbar fills the gap between Up and Down. With 7 rows it starts at y = 176 and is
        ' 414 high, ending at 590, just above Down at 598.
        picScrollbar.SetBounds(388, 176, 76, 84 * visiblerows - 174)
        Controls.AddRange(rows.ToArray)
        Controls.AddRange(New Control() {picUp, picDown, picScrollbar})
        timerHeld.Interval = 1000
    End Sub

    Protected Overrides Function headertitle() As String
        Return alist.title
    End Function

    Protected Overrides Sub startdialog()
        alist.start(rows.Count)
        pressedrow = -1
        drawlist()
    End Sub

    Protected Overrides Sub quit(ByVal home As Boolean)
        alist.quit(home)
    End Sub

    ''' <summary>Draws the rows from alist.topitem, and Up/Down and the scrollbar when needed.</summary>
    Protected Sub drawlist()
        ' The scroll controls appear only when there are more items than rows.
        Dim scrolling As Boolean = alist.items.Count > rows.Count
        picUp.Visible = scrolling
        picDown.Visible = scrolling
        picScrollbar.Visible = scrolling
        For i As Integer = 0 To rows.Count - 1
            ' While scrolling, the rows narrow from 448 to 366 so that they clear the Up/Down
            ' column at x = 389.
            rows(i).Width = If(scrolling, 366, 448)
            ' itemat gives a negative index for a slot past the end of the list. Such rows are
            ' hidden, and drawrow leaves them undrawn.
            rows(i).Visible = alist.itemat(i) >= 0
            drawrow(i, If(i = pressedrow, BUTTON_DOWN, BUTTON_UP))
        Next
        If scrolling Then
            drawiconbutton(picUp, If(alist.topitem > 0, BUTTON_UP, BUTTON_DISABLED), "", MENUICONS_UP, True, buttoncolouropt)
            drawiconbutton(picDown, If(alist.topitem + rows.Count < alist.items.Count, BUTTON_UP, BUTTON_DISABLED), "", MENUICONS_DOWN, True, buttoncolouropt)
            Dim bm As New Bitmap(picScrollbar.Width, picScrollbar.Height)
            Dim g As Graphics = Graphics.FromImage(bm)
            g.Clear(mainbackcolour)
            g.DrawRectangle(New Pen(sbtextonform.Color), 0, 0, bm.Width - 1, bm.Height - 1)
            ' The handle's height is the visible share of the 4-pixel-inset track, and it is never
            ' less than 26. For example, 7 rows of 28 items on a 414-pixel bar give 7/28 × 410 =
            ' 102.5, which CInt rounds to 102.
            Dim handle As New Bitmap(bm.Width - 4, Math.Max(26, CInt(rows.Count / alist.items.Count * (bm.Height - 4))))
            drawblankbutton(handle, bmbuttonsblank(buttoncolouropt, BUTTON_UP))
            ' The handle's top is placed by the same share: topitem 7 of 28 gives y = 102 + 2.
            g.DrawImage(handle, 2, CInt(alist.topitem / alist.items.Count * (bm.Height - 4)) + 2)
            g.Dispose()
            picScrollbar.Image = bm
        End If
    End Sub

    Private Sub drawrow(ByVal slot As Integer, ByVal buttonstate As Integer)
        Dim index As Integer = alist.itemat(slot)
        If index < 0 Then Exit Sub
        Dim it As classalist.classitem = alist.items(index)
        Dim icon As Integer = it.icon
        ' The entry current when the list opened has its radio icon on.
        If alist.showprevcurpos And index = alist.prevcurpos And icon = MENUICONS_OPTOFF Then icon = MENUICONS_OPTON
        Dim bm As New Bitmap(rows(slot).Width, rows(slot).Height)
        Dim text As String = it.value
        ' The text stops short of the id picture at the right.
        If Not it.idbitmap Is Nothing Then text = fittext(Graphics.FromImage(bm), ftmenuvalue, text, bm.Width - 90 - If(icon > 0, 58, 0) - it.idbitmap.Width)
        drawmenuiconbutton(bm, icon, it.colour, buttonstate, text, slot + 1, ftmenuvalue, 20, it.idbitmap)
        ' The cursor frame is drawn only once showcursor is set, which happens on a key press, and
        ' only around alist.curpos.
        If showcursor And index = alist.curpos Then
            Dim g As Graphics = Graphics.FromImage(bm)
            g.DrawRectangle(New Pen(COLOUR_HEADER_WARNING, 4), 2, 2, bm.Width - 5, bm.Height - 5)
            g.Dispose()
        End If
        rows(slot).Image = bm
        ' Refresh repaints the row at once, so the pressed state shows even if a long handler
        ' follows.
        rows(slot).Refresh()
    End Sub

    Private Sub row_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        pressedrow = CInt(CType(sender, PictureBox).Tag)
        heldfired = False
        drawrow(pressedrow, BUTTON_DOWN)
        ' The hold timer runs only when alist.allowhold is True, and it fires after 1000 ms.
        timerHeld.Enabled = alist.allowhold
    End Sub

    Private Sub row_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        timerHeld.Enabled = False
        Dim slot As Integer = CInt(CType(sender, PictureBox).Tag)
        ' A release on another row than the one pressed, or after the hold has fired, neither
        ' redraws nor chooses.
        If slot <> pressedrow Or heldfired Then Exit Sub
        pressedrow = -1
        drawrow(slot, BUTTON_UP)
        ' When choose returns False, the dialog stays open on the same list.
        If alist.choose(alist.itemat(slot)) Then DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub timerHeld_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerHeld.Tick
        timerHeld.Enabled = False
        heldfired = True
        ' pressedrow still names the held slot here, because only a release clears it.
        If alist.hold(alist.itemat(pressedrow)) Then DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picUp_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picUp.MouseDown
        ' Up and Down scroll by one item on press, not on release.
        alist.scroll(-1)
        drawlist()
    End Sub

    Private Sub picDown_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picDown.MouseDown
        alist.scroll(1)
        drawlist()
    End Sub

    ''' <summary>A touch above or below the handle pages up or down.</summary>
    Private Sub picScrollbar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picScrollbar.MouseDown
        ' tpos is the handle's top in track coordinates, computed as in drawlist without the
        ' 2-pixel offset. A touch on the handle itself only redraws.
        Dim tpos As Integer = CInt(alist.topitem / alist.items.Count * (picScrollbar.Height - 4))
        If e.Y < tpos Then
            alist.scroll(-rows.Count)
        ElseIf e.Y > tpos + rows.Count / alist.items.Count * (picScrollbar.Height - 4) Then
            alist.scroll(rows.Count)
        End If
        drawlist()
    End Sub

    Protected Overridable ReadOnly Property withoptions() As Boolean
        Get
            ' This flag is passed to alist.key. The option dialog overrides it to True.
            Return False
        End Get
    End Property

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        ' Escape is left to the base OnKeyUp, which quits. Every other key goes to alist.key,
        ' which closes the dialog with OK when it returns True and otherwise redraws the list.
        If e.KeyCode <> Keys.Escape Then
            If alist.key(e.KeyCode, e.Shift, withoptions) Then
                DialogResult = Windows.Forms.DialogResult.OK
            Else
                drawlist()
            End If
        End If
        MyBase.OnKeyUp(e)
    End Sub
End Class
