''' <summary>
''' Shows a menu of options for a list displayed elsewhere: a sort order that can be picked or
''' stepped, a filter edited in a separate dialog, and an export action. The three rows live in the
''' shared globals.menus object, which SetupMenuItems fills and UpdateMenuValues labels. Mouse,
''' click and key handlers set globals.menus.curpos and action and then call MenuActions, which does
''' the work. After each action the form either closes with DialogResult OK, leaving order, filter,
''' exporttousb and repopulatelist for the caller to read, or restores its saved menu state and
''' redraws. A one-second timer keeps the header redrawn while the form is open.
''' </summary>
Public Class frmMenuDataSyslogOptions
    Private presetmenuindex As Integer = 0
    ''' <summary>
    ''' Handed to frmMenuDataSyslogOptionsFilter and read back from it; only the exact value 63 gets
    ''' the All label.
    ''' </summary>
    Public filter As Long
    ''' <summary>
    ''' Index into ordertext, so it must stay 0 or 1; the left/right path passes those two bounds to
    ''' togglesetting.
    ''' </summary>
    Public order As Integer
    Private Const ORDEROLDFIRST As Boolean = False
    Private Const ORDERNEWFIRST As Boolean = True
    ''' <summary>
    ''' The two labels for order, refilled from language values on every SetupMenuItems call.
    ''' </summary>
    Private ordertext(1) As String
    ''' <summary>
    ''' Set when the export row is chosen, which makes MenuActions close the form; SetupMenuItems
    ''' clears it each time the rows are rebuilt.
    ''' </summary>
    Public exporttousb As Boolean

    Public eventdate As String
    Public eventtime As String
    Public eventtype As String
    Public eventuser As String
    Public eventtext As String
    ''' <summary>
    ''' Set whenever order or filter changes; the caller reads it after the form closes, and while
    ''' it is set UpdateMenuValues greys out the later rows.
    ''' </summary>
    Public repopulatelist As Boolean = False
    ''' <summary>
    ''' Sender of the last handled KeyDown, kept so auto-repeated KeyDown events are ignored until
    ''' KeyUp clears it.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by MouseDown when a touch on a value area has already run MenuActions, so the Click that
    ''' follows does not act a second time.
    ''' </summary>
    Private noclickevent As Boolean
    Private WithEvents timerUpdateHeader As New Timer
    Private picMenuItems As New List(Of PictureBox)
    ''' <summary>
    ''' Snapshot of globals.menus taken at the start of MenuActions and put back when the form stays
    ''' open.
    ''' </summary>
    Dim backupmenus As New classmenu
    ''' <summary>
    ''' Header canvas reused on every timer tick; its size matches picHeader.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, 78)

    Friend WithEvents picHeader As New System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As New System.Windows.Forms.PictureBox
    Friend WithEvents picHome As New System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As New System.Windows.Forms.PictureBox

    Friend WithEvents picMenu0 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu1 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu2 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu3 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu4 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu5 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu6 As New System.Windows.Forms.PictureBox


    Private Sub MenuActions()
        ' The timer is stopped while an action runs so the header is not redrawn behind a modal
        ' dialog; the stay-open path restarts it.
        timerUpdateHeader.Enabled = False
        lastkeydownobject = Nothing
        ' The shared menu object is saved first because the list helper and the filter dialog are
        ' handed globals.menus work while this form waits; restoring it later brings back these
        ' rows and the cursor.
        globals.menus.backupto(backupmenus)
        If globals.menus.action = classmenu.menuaction.selected Then
            ' Rows are matched by their display text, so these cases rely on SetupMenuItems using
            ' the same language entries.
            Select Case globals.menus.item(globals.menus.curpos).name
                Case globals.lang.names(203)
                    Dim prevorder As Integer = Me.order
                    ' Choosing the order row opens a pick list over ordertext that writes the
                    ' chosen index into order; the list is only marked for repopulating when the
                    ' index actually changed.
                    globals.alist.autolistfromarray(Me.order, globals.menus.item(globals.menus.curpos).name, Me.ordertext, False, True)
                    If prevorder <> Me.order Then
                        Me.repopulatelist = True
                    End If
                Case globals.lang.names(204)
                    Dim prevfilter As Long = Me.filter
                    ' The dialog gets its own copy of the filter, and the result is taken back
                    ' only when the user did not leave with Home, so leaving with Home discards an
                    ' edited filter.
                    frmMenuDataSyslogOptionsFilter.filter = filter
                    frmMenuDataSyslogOptionsFilter.ShowDialog()
                    If Not globals.menus.quittomeasurementdisplay Then
                        filter = frmMenuDataSyslogOptionsFilter.filter
                        If prevfilter <> filter Then
                            repopulatelist = True
                        End If
                    End If
                Case globals.lang.names(232)
                    exporttousb = True
            End Select
            globals.menus.action = classmenu.menuaction.none
        ElseIf globals.menus.action = classmenu.menuaction.left Or globals.menus.action = classmenu.menuaction.right Then

            Select Case globals.menus.item(globals.menus.curpos).name
                Case globals.lang.names(203)
                    ' Left and right step order between 0 and 1 and mark the list for repopulating
                    ' without comparing old and new values.
                    globals.menus.togglesetting(Me.order, 0, 1, globals.menus.action)
                    Me.repopulatelist = True
            End Select
            globals.menus.action = classmenu.menuaction.none
        End If


        ' Quit, Home and the export row all close the form; export closes with OK so the caller
        ' can act on exporttousb.
        If globals.menus.action = classmenu.menuaction.quit Or globals.menus.quittomeasurementdisplay Or exporttousb Then
            globals.menus.action = classmenu.menuaction.quit
            DialogResult = Windows.Forms.DialogResult.OK
            ' Quit closes this screen only; Home (quittomeasurementdisplay) closes every level.
            If Not globals.menus.quittomeasurementdisplay Then globals.menus.action = classmenu.menuaction.none
        Else
            globals.menus.action = classmenu.menuaction.none
            ' Otherwise the saved menu state is restored and the rows rebuilt, which also resets
            ' exporttousb and refreshes the value labels before the redraw and the immediate
            ' header refresh.
            globals.menus.restorefrom(Me.backupmenus)
            SetupMenuItems()
            globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)
            timerUpdateHeader_Tick(Nothing, Nothing)
            timerUpdateHeader.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Defines three rows in order: sort order with value and left/right options, filter with a
    ''' value, and export as a plain action. It sets count to 3, which limits the visible boxes and
    ''' the digit keys.
    ''' </summary>
    Sub SetupMenuItems(Optional ByVal init As Boolean = False)
        globals.menus.item(0).setup(globals.lang.names(203), classmenu.menuflags.value Or classmenu.menuflags.showoptions, "", 0)
        globals.menus.item(1).setup(globals.lang.names(204), classmenu.menuflags.value, "", 0)
        globals.menus.item(2).setup(globals.lang.names(232), 0, "", 0)
        globals.menus.count = 3


        Me.ordertext(0) = globals.lang.values(111)
        Me.ordertext(1) = globals.lang.values(110)
        exporttousb = False

        UpdateMenuValues()
    End Sub

    Sub UpdateMenuValues()
        ' ordertext(order) only has entries for order 0 and 1.
        globals.menus.item(0).value = Me.ordertext(Me.order)
        ' Any filter value other than exactly 63, including 0, is shown as Custom.
        If filter = 63 Then
            globals.menus.item(1).value = globals.lang.values(2)          'All
        Else
            globals.menus.item(1).value = globals.lang.values(3)          'Custom

        End If
        ' The flag is only cleared in the Load handler, so once a repopulate is pending these rows
        ' stay disabled for the rest of this showing.
        If Me.repopulatelist Then
            globals.menus.item(2).flags = classmenu.menuflags.disabled ' empty or full of values
            globals.menus.item(3).flags = classmenu.menuflags.disabled ' empty or full of values
        End If


        If Me.repopulatelist Then
            globals.menus.item(2).flags = classmenu.menuflags.disabled ' empty or full of values
        End If
    End Sub

    '-------------------------------------------------------------------


    Private Sub frmMenuToolsSyslogOptions_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops header redraws once the form begins closing.
        Me.timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Cleared on every load so the caller sees only changes made during this showing.
        repopulatelist = False
        Me.lastkeydownobject = Nothing
        ' The rows must exist before SetupForm runs, because it reads globals.menus.count to
        ' decide which boxes are visible.
        SetupMenuItems(True)
        Me.SetupForm()
    End Sub


    Sub SetupForm()
        Dim i As Integer

        ' Fixed layout 480 pixels wide, with Quit and Home side by side below the separator.
        picSeparator.Location = New Point(0, 696)
        picSeparator.Size = New Size(480, 4)
        picQuit.Location = New Point(16, 708)
        picQuit.Size = New Size(216, 76)
        picQuit.Tag = globals.MENU_BUTTONID_QUIT
        picHome.Location = New Point(248, 708)
        picHome.Size = New Size(216, 76)
        picHome.Tag = globals.MENU_BUTTONID_HOME
        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Size(480, 78)

        ' Rows are 76 pixels high on an 84-pixel pitch starting at 94, so row n's top is 94 + 84n.
        ' The seventh row ends at 674, above the separator at 696, and each Tag is the row index.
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



        ' The boxes are created as fields and only appear once they are added to Controls.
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
        Me.BackColor = globals.mainbackcolour
        picSeparator.BackColor = globals.separatorcolor
        ' Set up the list of menu PictureBoxes
        picMenuItems.Clear()

        ' The list order must match Tags 0 to 6, since the visibility loop pairs list index with
        ' row number.
        picMenuItems.Add(picMenu0)
        picMenuItems.Add(picMenu1)
        picMenuItems.Add(picMenu2)
        picMenuItems.Add(picMenu3)
        picMenuItems.Add(picMenu4)
        picMenuItems.Add(picMenu5)
        picMenuItems.Add(picMenu6)

        For i = 0 To picMenuItems.Count - 1
            ' With count 3, only boxes 0 to 2 are shown and the other four stay hidden.
            picMenuItems(i).Visible = i < globals.menus.count
        Next

        ' Set up the fixed items: Quit and Home
        globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

        ' Drawn once right away so the header is not blank during the first 1000 ms interval.
        timerUpdateHeader_Tick(New Object, New EventArgs)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True


    End Sub


    ''' <summary>
    ''' Renders Quit into a new bitmap of the box's size, with the back icon and the label from
    ''' language key 1, then swaps it in with replaceimage.
    ''' </summary>
    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim buttonBitmap As Bitmap
        Dim g As Graphics
        buttonBitmap = New Bitmap(picQuit.Width, picQuit.Height)
        g = Graphics.FromImage(buttonBitmap)
        globals.drawiconbutton(buttonBitmap, buttonstate, globals.lang.keyrefs(1), globalicons.back, True, globals.buttoncolouropt)
        g.Dispose()
        replaceimage(picQuit, buttonBitmap)
    End Sub


    ''' <summary>
    ''' Works like updateQuitButton but uses the home icon and language key 35.
    ''' </summary>
    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim buttonBitmap As Bitmap
        Dim g As Graphics
        buttonBitmap = New Bitmap(picHome.Width, picHome.Height)
        g = Graphics.FromImage(buttonBitmap)
        globals.drawiconbutton(buttonBitmap, buttonstate, globals.lang.keyrefs(35), globalicons.home, True, globals.buttoncolouropt)
        g.Dispose()
        replaceimage(picHome, buttonBitmap)
    End Sub

    ''' <summary>
    ''' Handles presses on the rows and on Quit and Home; the Escape key also calls it, with no
    ''' event data, to show the pressed state.
    ''' </summary>
    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picMenu0.MouseDown, picMenu1.MouseDown, picMenu2.MouseDown, picMenu3.MouseDown, picMenu4.MouseDown, picMenu5.MouseDown, picMenu6.MouseDown, picQuit.MouseDown, picHome.MouseDown
        Dim itemnumber As Integer = globals.menus.buttonid(sender)

        noclickevent = False
        If itemnumber >= 0 And itemnumber <> globals.MENU_BUTTONID_DISABLED Then
            ' A touch on a row's value area acts at once instead of waiting for Click, and
            ' noclickevent then makes the Click handler skip the same press.
            If globals.menus.valuetouched(e.X, e.Y, sender, itemnumber) Then
                MenuActions()
                noclickevent = True
            End If
            ' The row is drawn pressed whether or not its value area was hit.
            globals.menus.picMenuUpDown(CType(sender, PictureBox), globals.BUTTON_DOWN)
        ElseIf itemnumber = globals.MENU_BUTTONID_QUIT Then
            updateQuitButton(globals.BUTTON_DOWN, Me.picQuit)
        ElseIf itemnumber = globals.MENU_BUTTONID_HOME Then
            updateHomeButton(globals.BUTTON_DOWN, Me.picHome)
        End If
    End Sub

    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.MouseUp, picMenu1.MouseUp, picMenu2.MouseUp, picMenu3.MouseUp, picMenu4.MouseUp, picMenu5.MouseUp, picMenu6.MouseUp, picQuit.MouseUp, picHome.MouseUp
        Dim itemnumber As Integer = globals.menus.buttonid(sender)
        If itemnumber >= 0 And itemnumber <> globals.MENU_BUTTONID_DISABLED Then
            ' Mirrors MouseDown, redrawing whichever button was pressed in its up state.
            globals.menus.picMenuUpDown(CType(sender, PictureBox), globals.BUTTON_UP)
        ElseIf itemnumber = globals.MENU_BUTTONID_QUIT Then
            updateQuitButton(globals.BUTTON_UP, Me.picQuit)
        ElseIf itemnumber = globals.MENU_BUTTONID_HOME Then
            updateHomeButton(globals.BUTTON_UP, Me.picHome)
        End If


    End Sub

    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picMenu0.Click, picMenu1.Click, picMenu2.Click, picMenu3.Click, picMenu4.Click, picMenu5.Click, picMenu6.Click, picQuit.Click, picHome.Click
        Dim itemnumber As Integer
        ' Skipped when MouseDown already handled this press through the value area.
        If Not noclickevent Then
            itemnumber = globals.menus.buttonid(sender)

            If itemnumber = globals.MENU_BUTTONID_QUIT Then
                ' picBack was touched
                globals.menus.action = classmenu.menuaction.quit
            ElseIf itemnumber = globals.MENU_BUTTONID_HOME Then
                ' Home is a quit that also sets quittomeasurementdisplay.
                globals.menus.action = classmenu.menuaction.quit
                globals.menus.quittomeasurementdisplay = True
            ElseIf itemnumber <> globals.MENU_BUTTONID_DISABLED Then
                globals.menus.curpos = itemnumber
                globals.menus.action = classmenu.menuaction.selected
            Else
                ' A disabled row moves the cursor back to the first row and triggers nothing.
                globals.menus.curpos = 0
                globals.menus.action = classmenu.menuaction.none
            End If
            If itemnumber <> globals.MENU_BUTTONID_DISABLED Then
                MenuActions()
            End If

        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpdateHeader.Tick
        ' Redraws the same bitmap with the title from language entry 202 and assigns it to
        ' picHeader again.
        colourandconnect.drawHeader(headerbitmap, globals.lang.names(202), False, False)
        picHeader.Image = headerbitmap
    End Sub


    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Auto-repeat sends KeyDown again from the same sender; only the first one is handled
        ' until KeyUp clears lastkeydownobject.
        If Me.lastkeydownobject Is sender Then
            Exit Sub
        End If
        Me.lastkeydownobject = sender

        globals.showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                ' Shift+Escape stands for Home and Escape alone for Quit; KeyDown only shows the
                ' pressed button, and the KeyUp handler performs the action through Click.
                If e.Shift Then
                    picMenuItems_MouseDown(Me.picHome, Nothing)
                Else
                    picMenuItems_MouseDown(Me.picQuit, Nothing)
                End If
            Case Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' KeyCode minus D0 is the digit, and digits above count are ignored. With count 3,
                ' key 3 gives 3, passes, and selects row 2 (export); key 4 gives 4 and is dropped.
                If e.KeyCode - Keys.D0 > globals.menus.count Then
                    Exit Sub
                End If

                ' KeyDown only moves the cursor and marks the row as selected; MenuActions runs on
                ' KeyUp.
                globals.menus.curpos = e.KeyCode - Keys.D1
                globals.menus.action = classmenu.menuaction.selected
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)
        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim [EVENT] As New System.Windows.Forms.MouseEventArgs(Windows.Forms.MouseButtons.XButton1, 0, 0, 0, 0)
        Me.lastkeydownobject = Nothing
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    picMenuItems_Click(Me.picHome, Nothing)
                Else
                    picMenuItems_Click(Me.picQuit, Nothing)
                End If

            Case Keys.Enter
                ' Enter acts on the highlighted row unless that row is disabled.
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then
                    globals.menus.action = classmenu.menuaction.selected
                    MenuActions()
                End If


            Case Keys.Left
                ' Left and Right only act on rows that have showoptions and are not disabled; of
                ' the rows set up here, only the order row has showoptions.
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And Not ((globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    globals.menus.action = classmenu.menuaction.left
                    MenuActions()
                    globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

                End If
            Case Keys.Right
                If (globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And Not ((globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    globals.menus.action = classmenu.menuaction.right
                    MenuActions()
                    globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

                End If
            Case Keys.Down
                ' Each cursor move is followed by a redraw so the highlight follows the cursor.
                globals.menus.Menu_Down()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

            Case Keys.Up
                globals.menus.Menu_Up()
                globals.menus.drawbuttons(Me.picQuit, Me.picHome, Me.picMenuItems, 0)

            Case Keys.D0, Keys.D1, Keys.D2, Keys.D3, Keys.D4, Keys.D5, Keys.D6, Keys.D7, Keys.D8, Keys.D9
                ' Uses the same count bound as KeyDown, so a digit ignored there is ignored here
                ' too, and MenuActions then acts on the row KeyDown selected. Zero passes this
                ' bound, but KeyDown never selects anything for it, so it only runs MenuActions
                ' with whatever action is already set.
                If e.KeyCode - Keys.D0 <= globals.menus.count And Not ((globals.menus.item(globals.menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    MenuActions()
                End If

        End Select

    End Sub


End Class
