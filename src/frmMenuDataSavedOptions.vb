' Runs a touch-and-keyboard menu screen with three entries: a date filter for saved results,
' export to USB and clear results. The mouse, click and key handlers turn input into a cursor
' position and an action on the shared menus object. MenuActions carries out that action, then
' either redraws the screen or closes it with DialogResult OK. Choosing export or clear only
' raises the matching public flag and closes the form, so the outcome is left in exporttousb,
' clearresults and filterdate. SetupMenuItems must run before SetupForm, because row visibility
' comes from menus.count.
Imports System.Windows

Public Class frmMenuDataSavedOptions

    ''' <summary>
    ''' Set by MenuActions when its entry is chosen; either one being True makes MenuActions close
    ''' the form, and frmMenu_Load clears both.
    ''' </summary>
    Public exporttousb As Boolean
    Public clearresults As Boolean
    ''' <summary>
    ''' Selected date, or empty for no filter; it is not reset on load, so a value assigned before
    ''' the form opens is shown and offered as the current choice in the date popup.
    ''' </summary>
    Public filterdate As String

    ''' <summary>
    ''' Sender of the last KeyDown that has not yet been matched by a KeyUp; used to ignore
    ''' auto-repeated KeyDown events while a key is held.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' True when MouseDown has already run MenuActions on a value touch, so the Click that follows
    ''' must not run it a second time.
    ''' </summary>
    Private noclickevent As Boolean

    Private WithEvents timerUpdateHeader As New Timer
    Private picMenuItems As New List(Of PictureBox)

    ''' <summary>
    ''' Snapshot of the shared menus state, taken at the start of MenuActions and restored when the
    ''' screen stays open.
    ''' </summary>
    Private backupmenus As New classmenu
    Private headerbitmap As New Bitmap(480, 78)

    ''' <summary>
    ''' Performs the pending menus.action for the item at menus.curpos, then decides whether the
    ''' screen closes. The header timer is paused for the whole call and is restarted only on the
    ''' path that keeps the form open.
    ''' </summary>
    Private Sub MenuActions()
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing
        menus.backupto(backupmenus)
        If menus.action = classmenu.menuaction.selected Then
            Select Case menus.item(menus.curpos).name
                Case lang.names(256)    'date popup
                    Dim arr() As String = modpolarimeter.result.recorddates(True)
                    Dim recordpos As Integer = 0
                    ' dates has arr.Length + 1 slots because VB array bounds are upper indexes;
                    ' slot 0 is the no-filter entry, so list index i maps to arr(i - 1). With
                    ' three recorded dates, dates has four entries, and recordpos stays 0 unless
                    ' one of them matches the current filter.
                    Dim dates(arr.Length) As String
                    dates(0) = lang.values(130)
                    For i As Integer = 1 To arr.Length
                        dates(i) = arr(i - 1)
                        If dates(i) = config.datetime.datestrformat(filterdate) Then
                            recordpos = i
                        End If
                        ' Today's date gets a label suffix for display; the stored filter is
                        ' trimmed back to the bare date when the form closes.
                        If dates(i) = Now.ToString(config.datetime.currentdateformat) Then
                            dates(i) = dates(i) & " (" & lang.names(257) & ")"
                        End If
                    Next
                    ' recordpos goes in as the highlighted entry and is read back afterwards as
                    ' the chosen one; a result of 0 clears the filter.
                    alist.autolistfromarray(recordpos, lang.names(258), dates, False, True)
                    If recordpos = 0 Then
                        filterdate = ""
                    Else
                        filterdate = config.datetime.datestrformat(dates(recordpos))
                    End If

                Case lang.names(39) 'Log files (Printers) OEM
                    selectprinter(config.record.logprinter, config.record.logprinteripaddress, menus.item(menus.curpos).name)
                Case lang.names(232)   'Export to USB
                    exporttousb = True
                Case lang.names(233)   'Clear Results
                    clearresults = True
            End Select
            menus.action = classmenu.menuaction.none
        ElseIf menus.action = classmenu.menuaction.left Or menus.action = classmenu.menuaction.right Then
            Select Case menus.item(menus.curpos).name
            End Select
            menus.action = classmenu.menuaction.none
        End If
        ' Quit, Home, or either flag set in the selected branch closes the screen; anything else
        ' redraws it.
        If menus.action = classmenu.menuaction.quit Or menus.quittomeasurementdisplay Or exporttousb Or clearresults Then
            ' Drops the today suffix carried over from the popup entry by keeping the first eight
            ' characters, which relies on the formatted date being eight characters long.
            If filterdate.Contains(lang.names(257)) Then
                filterdate = filterdate.Substring(0, 8)
            End If
            ' Record settings are saved on every close path, including Export and Clear.
            config.record.save()
            menus.action = classmenu.menuaction.quit
            Me.DialogResult = Windows.Forms.DialogResult.OK
            ' Quit closes this screen only; Home (quittomeasurementdisplay) closes every level.
            If Not menus.quittomeasurementdisplay Then menus.action = classmenu.menuaction.none
        Else
            menus.action = classmenu.menuaction.none
            ' Returns the shared menus object to the state captured at the start, then rebuilds
            ' the three items so that item 0 shows the updated filterdate.
            menus.restorefrom(backupmenus)
            Call SetupMenuItems()
            menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
            ' Redraws the header at once instead of waiting up to a second for the next tick.
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Defines the three entries. Only item 0 carries the value flag, so it is the only row that
    ''' shows a value.
    ''' </summary>
    Public Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        'setup menu items

        menus.item(0).setup(lang.names(256), classmenu.menuflags.value, "", 0)
        menus.item(1).setup(lang.names(232), 0, "", 0)
        menus.item(2).setup(lang.names(233), 0, "", 0)
        ' With a count of 3, SetupForm hides picture rows 3 to 6, and the digit keys above 3 are
        ' ignored.
        menus.count = 3

        UpdateMenuValues()

    End Sub

    Public Sub UpdateMenuValues()
        ' An empty filter shows the same text that is used for entry 0 of the date popup.
        If filterdate = "" Then
            menus.item(0).value = lang.values(130)
        Else
            menus.item(0).value = config.datetime.datestrformat(filterdate)
            If menus.item(0).value = Now.ToString(config.datetime.currentdateformat) Then
                menus.item(0).value = menus.item(0).value & " (" & lang.names(257) & ")"
            End If
        End If
    End Sub

    Private Sub frmMenuToolsSavedOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Stops the one-second header redraw so the timer no longer draws into a form that is
        ' closing.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenu_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The flags are cleared on every load so an earlier export or clear choice does not carry
        ' over; filterdate is left as it was.
        exporttousb = False
        clearresults = False
        lastkeydownobject = Nothing
        ' Must come before SetupForm, which uses menus.count to decide which rows are visible.
        SetupMenuItems(True)
        SetupForm()
    End Sub

    Public Sub SetupForm()
        Dim i As Integer

        'positions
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

        ' Rows are 76 pixels tall on an 84-pixel pitch starting at y = 94, so row 6 ends at 674,
        ' above the separator at 696; each Tag holds the row index.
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
        ' Only the first menus.count rows are shown; with three items, picMenu3 to picMenu6 are
        ' hidden.
        For i = 0 To picMenuItems.Count - 1
            picMenuItems.Item(i).Visible = (i < menus.count)
        Next

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
        timerUpdateHeader_Tick(New Object, New System.EventArgs)
        ' After the first draw, the header is redrawn once per second.
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Draws the Quit button in the given state into a new bitmap sized to the picture box and
    ''' hands it to replaceimage.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim bmpBuffer As New Bitmap(picQuit.Width, picQuit.Height)
        Dim g As Graphics = Graphics.FromImage(bmpBuffer)
        Call drawiconbutton(bmpBuffer, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        g.Dispose()
        replaceimage(picQuit, bmpBuffer)
    End Sub

    ''' <summary>
    ''' Same as updateQuitButton, but for the Home button with its own icon and label.
    ''' </summary>
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bmpBuffer As New Bitmap(picHome.Width, picHome.Height)
        Dim g As Graphics = Graphics.FromImage(bmpBuffer)
        Call drawiconbutton(bmpBuffer, buttonstate, lang.keyrefs(&H23), globalicons.home, True, buttoncolouropt)
        g.Dispose()
        replaceimage(picHome, bmpBuffer)
    End Sub

    ''' <summary>
    ''' Handles a press on the rows and on the Quit and Home buttons. A row press that lands on its
    ''' value area acts at once and suppresses the following Click; otherwise only the pressed look
    ''' is drawn, and the Click does the work.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picQuit.MouseDown, picHome.MouseDown
        Dim itemnumber As Integer = menus.buttonid(sender)

        ' Reset on every press so that one value touch does not block later clicks.
        noclickevent = False

        If itemnumber >= 0 And itemnumber <> MENU_BUTTONID_DISABLED Then
            'pressed an item in the menu
            If menus.valuetouched(e.X, e.Y, sender, itemnumber) Then
                MenuActions()
                noclickevent = True
            End If
            menus.picMenuUpDown(sender, BUTTON_DOWN)
        ElseIf itemnumber = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_DOWN, picQuit)
        ElseIf itemnumber = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_DOWN, picHome)
        End If
    End Sub

    ''' <summary>
    ''' Restores the released look of whichever control was pressed.
    ''' </summary>
    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picQuit.MouseUp, picHome.MouseUp
        Dim itemnumber As Integer = menus.buttonid(sender)

        If itemnumber >= 0 And itemnumber <> MENU_BUTTONID_DISABLED Then
            'pressed an item in the menu
            menus.picMenuUpDown(sender, BUTTON_UP)
        ElseIf itemnumber = MENU_BUTTONID_QUIT Then
            updateQuitButton(BUTTON_UP, picQuit)
        ElseIf itemnumber = MENU_BUTTONID_HOME Then
            updateHomeButton(BUTTON_UP, picHome)
        End If
    End Sub

    ''' <summary>
    ''' Turns a click into menus.action and runs MenuActions. Home also sets
    ''' quittomeasurementdisplay, which makes MenuActions leave the quit action in place. A disabled
    ''' control only moves the cursor back to row 0 and runs nothing.
    ''' </summary>
    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picQuit.Click, picHome.Click
        If noclickevent Then Exit Sub
        Dim itemnumber As Integer = menus.buttonid(sender)
        If itemnumber = MENU_BUTTONID_QUIT Then
            'quit button
            menus.action = classmenu.menuaction.quit
        ElseIf itemnumber = MENU_BUTTONID_HOME Then
            'home button
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = True
        ElseIf itemnumber = MENU_BUTTONID_DISABLED Then
            menus.curpos = 0
            menus.action = classmenu.menuaction.none
        Else
            menus.curpos = itemnumber
            menus.action = classmenu.menuaction.selected
        End If
        If itemnumber <> MENU_BUTTONID_DISABLED Then MenuActions()
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the header bitmap with this screen's title and shows it.
        Call drawHeader(headerbitmap, lang.names(249), False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' A key press only draws the pressed state or moves the cursor; the action itself runs on
    ''' KeyUp. Shift+Escape stands for Home, and Escape alone stands for Quit.
    ''' </summary>
    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Auto-repeat sends repeated KeyDown events from the same sender; ignoring them until
        ' KeyUp clears lastkeydownobject makes a held key act only once.
        If lastkeydownobject Is sender Then Exit Sub
        lastkeydownobject = sender
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_MouseDown(picHome, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    picMenuItems_MouseDown(picQuit, New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If
            Case Keys.D1 To Keys.D9
                ' Digit n selects row n - 1 only when n is within menus.count. Pressing 2 sets
                ' curpos to 1, the Export entry, while 4 to 9 are ignored with three items.
                If (e.KeyCode - Keys.D0) <= menus.count Then
                    menus.curpos = (e.KeyCode - Keys.D0) - 1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Carries out the released key. Escape goes through the Click handler like a tap on Quit or
    ''' Home, and the arrows move or change the current row. Enter or a digit runs the current row
    ''' unless it is an edit-value item.
    ''' </summary>
    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim dummymouse As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        lastkeydownobject = Nothing
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(picHome, Nothing)
                Else
                    picMenuItems_Click(picQuit, Nothing)
                End If

            Case Keys.Enter
                If (menus.item(menus.curpos).flags And classmenu.itemflags.editvalue) = 0 Then
                    menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If

            Case Keys.Left
                ' Left and right apply only to rows flagged change-value-only that are not
                ' edit-value rows. Not applies to the comparison result here, because comparison
                ' binds tighter than Not.
                If (menus.item(menus.curpos).flags And classmenu.itemflags.changevalueonly) <> 0 And Not (menus.item(menus.curpos).flags And classmenu.itemflags.editvalue) <> 0 Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

            Case Keys.Right
                If (menus.item(menus.curpos).flags And classmenu.itemflags.changevalueonly) <> 0 And Not (menus.item(menus.curpos).flags And classmenu.itemflags.editvalue) <> 0 Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

            Case Keys.Down
                menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.Up
                menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' For digits 1 to 9 within the count, KeyDown has already set the action to
                ' selected, so this runs the row chosen there.
                If (e.KeyCode - Keys.D0) <= menus.count And Not (menus.item(menus.curpos).flags And classmenu.itemflags.editvalue) <> 0 Then
                    MenuActions()
                End If
        End Select

    End Sub
End Class
