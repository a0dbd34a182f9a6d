''' <summary>
''' Runs a touch-and-keyboard setup menu for the date format and the summertime setting, plus an
''' entry that opens a separate time-setting dialog. On load it presets the shared menus object,
''' lays out seven row picture boxes and quit/home buttons, copies config.datetime into
''' backupdatetime, and starts a one-second header timer. Mouse and key handlers only set
''' menus.curpos and menus.action and then call MenuActions. MenuActions dispatches on the current
''' item's name and applies the change. It then either closes the form with DialogResult OK or
''' restores, rebuilds and redraws the menu. backupdatetime is the reference that decides when the
''' clock is shifted and when the format change is logged and saved.
''' </summary>
Public Class frmMenuSetupSystemTime

    ''' <summary>
    ''' Menu preset number passed to menus.presetmenu in SetupMenuItems to load this form's entries.
    ''' </summary>
    Private presetmenuindex As Integer = 9
    ''' <summary>
    ''' Snapshot of config.datetime taken at load; summertime differing from it triggers the clock
    ''' shift, and format differing from it at quit triggers a log entry and save.
    ''' </summary>
    Private backupdatetime As New classconfig.classdatetime
    ''' <summary>
    ''' Key debounce: the sender of the last KeyDown, so auto-repeated KeyDowns are ignored until
    ''' KeyUp or MenuActions clears it.
    ''' </summary>
    Private lastkeydownobject As Object = Nothing
    ''' <summary>
    ''' Set by MouseDown when the touch already ran MenuActions, so the Click that follows does not
    ''' run the action a second time.
    ''' </summary>
    Private noclickevent As Boolean

    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private picMenuItems As New List(Of System.Windows.Forms.PictureBox)
    ''' <summary>
    ''' MenuActions copies menus here before dispatching and restores from it afterwards on the
    ''' non-quit path.
    ''' </summary>
    Private backupmenus As New classmenu
    ''' <summary>
    ''' Reused on every header redraw; its 480x78 size matches picHeader.
    ''' </summary>
    Private headerbitmap As New System.Drawing.Bitmap(480, 78)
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

    Private Sub frmMenuSetupSystemTime_Closing(ByVal sender As Object, _
                                               ByVal e As System.ComponentModel.CancelEventArgs) _
                                               Handles Me.Closing
        ' Stops the timer so no further header redraws happen once the form is closing.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lastkeydownobject = Nothing
        ' Menu items must be loaded before SetupForm, which uses menus.count to hide unused rows
        ' and draws the buttons.
        SetupMenuItems(True)
        SetupForm()
        config.datetime.copycontents(backupdatetime)
    End Sub

    Public Sub SetupForm()


        'Setup Layout
        picSeparator.Location = New Point(0, 800 - 104)
        ' Footer starts at y = 800 - 104 = 696; the two 216-wide buttons at x = 16 and x = 248
        ' leave a 16-pixel margin on each side of the 480 width.
        picSeparator.Size = New Point(480, 4)
        picQuit.Location = New Point(16, 800 - 104 + 12)
        picQuit.Size = New Point(216, 76)
        picQuit.Tag = MENU_BUTTONID_QUIT
        picHome.Location = New Point(16 * 2 + 216, 800 - 104 + 12)
        picHome.Size = New Point(216, 76)
        picHome.Tag = MENU_BUTTONID_HOME
        picHeader.Location = New Point(0, 0)
        picHeader.Size = New Point(480, 78)

        ' Rows start at y = 94 and step by 84 (76 high plus 8 gap), so picMenu1 at 78 + 76 + 24 =
        ' 178 equals 94 + 84, and picMenu6 ends at 674, above the separator.
        picMenu0.Location = New Point(16, 78 + 16)
        picMenu0.Size = New Point(480 - 32, 76)
        ' Row tags are 0 to 6, while the quit and home tags are the MENU_BUTTONID constants.
        picMenu0.Tag = 0

        picMenu1.Location = New Point(16, 78 + 76 + 24)
        picMenu1.Size = New Point(480 - 32, 76)
        picMenu1.Tag = 1

        picMenu2.Location = New Point(16, 78 + 16 + (76 + 8) * 2)
        picMenu2.Size = New Point(480 - 32, 76)
        picMenu2.Tag = 2

        picMenu3.Location = New Point(16, 78 + 16 + (76 + 8) * 3)
        picMenu3.Size = New Point(480 - 32, 76)
        picMenu3.Tag = 3

        picMenu4.Location = New Point(16, 78 + 16 + (76 + 8) * 4)
        picMenu4.Size = New Point(480 - 32, 76)
        picMenu4.Tag = 4

        picMenu5.Location = New Point(16, 78 + 16 + (76 + 8) * 5)
        picMenu5.Size = New Point(480 - 32, 76)
        picMenu5.Tag = 5

        picMenu6.Location = New Point(16, 78 + 16 + (76 + 8) * 6)
        picMenu6.Size = New Point(480 - 32, 76)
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
        picMenuItems.Add(Me.picMenu0)
        picMenuItems.Add(Me.picMenu1)
        picMenuItems.Add(Me.picMenu2)
        picMenuItems.Add(Me.picMenu3)
        picMenuItems.Add(Me.picMenu4)
        picMenuItems.Add(Me.picMenu5)
        picMenuItems.Add(Me.picMenu6)
        For i As Integer = 0 To picMenuItems.Count - 1
            ' Rows past the item count are hidden; with three items, rows 0 to 2 show and rows 3
            ' to 6 are hidden.
            picMenuItems(i).Visible = (i < menus.count)
        Next

        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

        ' Draws the header at once instead of waiting one interval for the first tick.
        Call timerUpdateHeader_Tick(New Object, New EventArgs)


        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

    End Sub


    'Setup Generic Menu

    Private Sub updateQuitButton(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        ' Renders the back icon with caption lang.keyrefs(1) in the given state into a fresh
        ' bitmap sized to the box, then swaps it in through replaceimage.
        Dim tmpbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim tmpgraphics As Graphics = Graphics.FromImage(tmpbitmap)
        drawiconbutton(tmpbitmap, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        tmpgraphics.Dispose()
        replaceimage(picQuit, tmpbitmap)
    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        ' Same as updateQuitButton but with the home icon and caption lang.keyrefs(35).
        Dim tmpbitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim tmpgraphics As Graphics = Graphics.FromImage(tmpbitmap)
        drawiconbutton(tmpbitmap, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        tmpgraphics.Dispose()
        replaceimage(picHome, tmpbitmap)
    End Sub

    Private Sub picMenuItems_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
                                       Handles picMenu0.MouseDown, _
                                       picMenu1.MouseDown, _
                                       picMenu2.MouseDown, _
                                       picMenu3.MouseDown, _
                                       picMenu4.MouseDown, _
                                       picMenu5.MouseDown, _
                                       picMenu6.MouseDown, _
                                       picHome.MouseDown, picQuit.MouseDown


        ' Maps the pressed box to a row index or to one of the MENU_BUTTONID constants.
        Dim i As Integer = menus.buttonid(sender)


        ' Cleared on every press, so only a press that acted immediately suppresses its own Click.
        noclickevent = False
        If i >= 0 And i <> MENU_BUTTONID_DISABLED Then
            ' A touch that valuetouched accepts runs the action at once on press; the Click for
            ' this press is then skipped.
            If menus.valuetouched(e.X, e.Y, sender, i) Then
                MenuActions()
                noclickevent = True
            End If
            ' Shows the row pressed; MouseUp redraws it up.
            menus.picMenuUpDown(sender, BUTTON_DOWN)


        ElseIf i = MENU_BUTTONID_QUIT Then

            Call updateQuitButton(BUTTON_DOWN, picQuit)


        ElseIf i = MENU_BUTTONID_HOME Then

            Call updateHomeButton(BUTTON_DOWN, picHome)

        Else



        End If


    End Sub


    Private Sub picMenuItems_MouseUp(ByVal sender As Object, ByVal e As System.EventArgs) _
                                     Handles picMenu0.MouseUp, _
                                     picMenu1.MouseUp, _
                                     picMenu2.MouseUp, _
                                     picMenu3.MouseUp, _
                                     picMenu4.MouseUp, _
                                     picMenu5.MouseUp, _
                                     picMenu6.MouseUp, _
                                     picHome.MouseUp, picQuit.MouseUp

        Dim i As Integer = menus.buttonid(sender)
        If i >= 0 And i <> MENU_BUTTONID_DISABLED Then

            menus.picMenuUpDown(sender, BUTTON_UP)

        ElseIf i = MENU_BUTTONID_QUIT Then

            Call updateQuitButton(BUTTON_UP, picQuit)

        ElseIf i = MENU_BUTTONID_HOME Then

            Call updateHomeButton(BUTTON_UP, picHome)

        Else

        End If

    End Sub

    Private Sub picMenuItems_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
                                   Handles picMenu0.Click, _
                                   picMenu1.Click, _
                                   picMenu2.Click, _
                                   picMenu3.Click, _
                                   picMenu4.Click, _
                                   picMenu5.Click, _
                                   picMenu6.Click, _
                                   picHome.Click, picQuit.Click

        ' The action already ran in MouseDown for this press.
        If noclickevent = True Then Exit Sub

        Dim i As Integer = menus.buttonid(sender)

        If i = MENU_BUTTONID_QUIT Then

            menus.action = classmenu.menuaction.quit

        ElseIf i = MENU_BUTTONID_HOME Then

            ' Home is a quit plus quittomeasurementdisplay, which MenuActions also treats as a
            ' quit condition.
            menus.action = classmenu.menuaction.quit
            menus.quittomeasurementdisplay = True

        ElseIf i <> MENU_BUTTONID_DISABLED Then

            menus.curpos = i
            menus.action = classmenu.menuaction.selected

        Else

            ' Disabled rows reset the cursor to 0, and MenuActions is not called for them.
            menus.curpos = 0
            menus.action = classmenu.menuaction.none

        End If

        If i <> MENU_BUTTONID_DISABLED Then MenuActions()

    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Redrawn once a second from menus.title into the shared bitmap.
        drawHeader(headerbitmap, menus.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub menu_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        'Check Keyboard Debounce
        If lastkeydownobject Is sender Then Exit Sub
        ' Remembered until KeyUp, so held-key repeats are dropped.
        lastkeydownobject = sender

        showcursor = True


        Select Case e.KeyCode

            Case Keys.Escape
                If (e.Shift) Then
                    ' KeyDown only shows the pressed state; the quit or home action runs on KeyUp.
                    ' Shift+Escape means home.
                    Call picMenuItems_MouseDown(picHome, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                Else
                    Call picMenuItems_MouseDown(picQuit, New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0))
                End If

            Case Keys.D1 To Keys.D9
                ' Digits move the cursor without running anything; with five items, key 3 sets
                ' curpos 2, and key 7 is ignored.
                If (e.KeyCode - Keys.D0) <= menus.count Then
                    menus.curpos = (e.KeyCode - Keys.D0) - 1
                    menus.action = classmenu.menuaction.selected
                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
                End If

        End Select

    End Sub

    Private Sub menu_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        '29.03.2011
        Dim me_e As New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Releases the debounce so the next KeyDown is handled.
        lastkeydownobject = Nothing

        Select Case e.KeyCode

            Case Keys.Escape

                If (e.Shift) Then 'We hold down SHIFT
                    ' Click ignores its EventArgs, so Nothing is passed.
                    Call picMenuItems_Click(picHome, Nothing)
                Else
                    Call picMenuItems_Click(picQuit, Nothing)
                End If

            Case Keys.Enter

                ' Enter runs the current item unless its disabled flag is set.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0 Then

                    menus.action = classmenu.menuaction.selected
                    MenuActions()

                End If

            Case Keys.Left

                ' Left/Right act only on items that show options and are not disabled; they toggle
                ' the value through MenuActions.
                If (menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And _
                   Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    menus.action = classmenu.menuaction.left
                    MenuActions()

                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

                End If

            Case Keys.Right

                If (menus.item(menus.curpos).flags And classmenu.menuflags.showoptions) <> 0 And _
                   Not ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) <> 0) Then
                    menus.action = classmenu.menuaction.right
                    MenuActions()

                    menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

                End If

            Case Keys.Down

                ' Up/Down only move the cursor; the redraw shows the new position.
                Call menus.Menu_Down()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.Up

                Call menus.Menu_Up()
                menus.drawbuttons(picQuit, picHome, picMenuItems, 0)

            Case Keys.D0 To Keys.D9

                ' On release, a digit runs the item KeyDown moved to with action selected. Key 0
                ' passes the count test for any non-negative count and runs MenuActions on the
                ' current item, provided it is not disabled.
                If ((e.KeyCode - Keys.D0) <= menus.count) And _
                   ((menus.item(menus.curpos).flags And classmenu.menuflags.disabled) = 0) Then
                    Call MenuActions()
                End If

        End Select

    End Sub

    Private Sub MenuActions()

        ' Paused while an action or dialog runs, and re-enabled at the end only when the form
        ' stays open.
        timerUpdateHeader.Enabled = False

        lastkeydownobject = Nothing

        '28032011 
        menus.backupto(backupmenus)

        ' menus was copied to backupmenus just above and is restored after dispatch, so changes
        ' made to menus during dispatch are undone before SetupMenuItems rebuilds the list.
        Select Case menus.action

            Case classmenu.menuaction.selected
                Dim dtoffset As Integer

                Select Case menus.item(menus.curpos).name

                    Case lang.names(36)
                        ' 27 matches the lang.values offset UpdateMenuValues uses for the format
                        ' text (26 + 1 + format).
                        alist.autolist(config.datetime.format, menus.item(menus.curpos).name, 27, 2)
                    Case lang.names(37)
                        Dim clockset As Boolean
                        alist.autolist(config.datetime.summertime, menus.item(menus.curpos).name, 2, 2)
                        ' The clock is shifted only when the chosen value differs from the last
                        ' applied one.
                        If config.datetime.summertime <> backupdatetime.summertime Then

                            Dim dt As DateTime = Now
                            ' Turning summertime off moves the clock back an hour, and turning it
                            ' on moves it forward; at 14:30, switching on gives 15:30.
                            If (config.datetime.summertime = 0) Then
                                dtoffset = -1
                            Else
                                dtoffset = +1
                            End If
                            dt = dt.AddHours(dtoffset)
                            'timeloggedin
                            If users.timeloggedin <> Nothing Then
                                ' Shifts the login time by the same hour so the elapsed session
                                ' time is unchanged.
                                users.timeloggedin = users.timeloggedin.AddHours(dtoffset)
                            End If

                            Dim st As Declare_TX53_RFM340_DLL.SYSTEMTIME

                            st.Day = dt.Day
                            st.Month = dt.Month
                            st.Year = dt.Year
                            st.Hour = dt.Hour
                            st.Minute = dt.Minute
                            st.Second = dt.Second
                            ' Seconds precision only; milliseconds are written as zero.
                            st.Milliseconds = 0

                            Try
                                ' A non-zero SetSystemTime result means success; only then are the
                                ' hardware clock write, read-back and system time read done, and
                                ' clockset ends as the GetSystemTime result.
                                clockset = (Declare_TX53_RFM340_DLL.SetSystemTime(st) <> 0)
                                If clockset Then
                                    clockset = Declare_TX53_RFM340_DLL.RTC_Write(st)
                                    clockset = Declare_TX53_RFM340_DLL.RTC_Read(st)
                                    clockset = (Declare_TX53_RFM340_DLL.GetSystemTime(st) <> 0)
                                End If

                                If clockset Then
                                    ' Indexed by summertime, so 0 logs NO and 1 logs YES.
                                    Dim ls() As String = {"no", "yes"}
                                    syslog.add(classsyslog.types.system, _
                                                          "Summertime setting changed to " & ls(config.datetime.summertime).ToUpper & ".")
                                End If
                            Catch
                                ' Any exception from the clock calls or the log shows a warning
                                ' popup; saving below still happens.
                                Call msgpopup.showdialogicons(lang.dialogs(9), _
                                                               lang.dialogsnext(19, 1), _
                                                               "", _
                                                               classmsgpopup.icontype.warning, _
                                                               False, False, False, 0, 0, 0, 0)

                            End Try

                            ' Saved whether or not the clock was set.
                            config.datetime.save()

                            ' Records the applied value so a second toggle in this session
                            ' compares against it, not the load-time value.
                            backupdatetime.summertime = config.datetime.summertime

                            ' Refreshes the other form's info header and this header so both show
                            ' the shifted time.
                            frmBlankScreen.timerDrawInfoHeader_Tick(Nothing, Nothing)
                            timerUpdateHeader_Tick(Nothing, Nothing)

                        End If

                    Case lang.names(38)
                        ' Modal, so MenuActions resumes only after that dialog closes.
                        Call frmMenuSetupSystemTimeSet.ShowDialog()

                End Select
                ' Resets the action after the item has run.
                menus.action = classmenu.menuaction.none

            Case classmenu.menuaction.left, classmenu.menuaction.right

                Select Case menus.item(menus.curpos).name

                    Case lang.names(36)
                        ' Left/Right flip the value between 0 and 1; for summertime this changes
                        ' only the setting, while the clock shift happens only on the selected
                        ' path.
                        menus.togglesetting(config.datetime.format, 0, 1, menus.action)
                    Case lang.names(37)
                        menus.togglesetting(config.datetime.summertime, 0, 1, menus.action)

                End Select
                menus.action = classmenu.menuaction.none

        End Select

        ' Reached by quit and by home, which sets quittomeasurementdisplay.
        If menus.action = classmenu.menuaction.quit Or _
           menus.quittomeasurementdisplay Then

            ' Format is logged and saved only if it differs from the load-time copy; summertime
            ' was already saved when it changed.
            If backupdatetime.format <> config.datetime.format Then
                syslog.add(classsyslog.types.system, "Date format changed to " & _
                                                      lang.values(26 + 1 + config.datetime.format).ToUpper & ".")
                config.datetime.save()
            End If

            menus.action = classmenu.menuaction.quit
            ' Setting DialogResult closes the modally shown form.
            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If

        ' Quitting skips the restore and redraw and leaves the header timer off.
        If menus.action = classmenu.menuaction.quit Then Exit Sub

        menus.action = classmenu.menuaction.none
        ' Restores the menu state saved before dispatch, then reloads the items and their value
        ' texts.
        menus.restorefrom(backupmenus)
        SetupMenuItems()
        menus.drawbuttons(picQuit, picHome, picMenuItems, 0)
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Enabled = True

    End Sub

    Public Sub SetupMenuItems(Optional ByVal init As Boolean = False)

        ' init is True only from Load; later calls pass False.
        menus.presetmenu(presetmenuindex, init)
        ' Overrides whatever flags the preset gave item 1, setting them to the value flag.
        menus.item(1).flags = classmenu.menuflags.value

        Call UpdateMenuValues()

    End Sub


    Sub UpdateMenuValues()

        ' Value texts follow the settings: format 1 shows lang.values(28), and summertime 0 shows
        ' lang.values(2).
        menus.item(0).value = lang.values(26 + 1 + config.datetime.format)
        menus.item(1).value = lang.values(1 + 1 + config.datetime.summertime)

    End Sub


End Class
