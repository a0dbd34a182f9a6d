' Shows the system event log from a SQL CE database as a scrolling window of at most
' maxnoofeventsshown rows, filtered and ordered by config.record.syslogfilter and syslogorder.
' populateeventslist fills the window from the first matching event. uppressed and downpressed
' move the selection, and at an edge they drop one row and fetch the neighbouring event by
' querying min(i) or max(i) relative to the key kept in each row's Tag. icursor tracks the
' selected event's position among all matches for the status label. Picture boxes act as buttons:
' MouseDown draws the pressed state, MouseUp acts, keys map onto the same handlers, and hold
' timers repeat Up and Down.
Imports System.ComponentModel
Imports O2S.Components.PDF4NET
Imports Microsoft.WindowsCE.Forms
Public Class frmMenuDataSyslog

    ''' <summary>
    ''' Number of events matching the current filter, set by populateeventslist; Up/Down do nothing
    ''' while it is zero and the status label shows it as the total.
    ''' </summary>
    Private _noofevents As Int64
    ''' <summary>
    ''' icursor is the zero-based position of the selected event among all _noofevents matches, not
    ''' its index in the visible list; populateeventslist resets it to 0 and Up/Down move it one
    ''' step per move.
    ''' </summary>
    Private istart, iend, icursor As Int64
    ''' <summary>
    ''' Window size; both language branches set 28. Scrolling only happens when more events match
    ''' than fit, so the window is full then and maxnoofeventsshown - 1 is the last row.
    ''' </summary>
    Private maxnoofeventsshown As Byte
    Private loadedevent As New classsyslog
    ''' <summary>
    ''' Redraws the header once a second; it is paused while the options dialog is open and stopped
    ''' on close.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer
    ''' <summary>
    ''' The hold timers auto-repeat Up/Down: MouseDown arms them at 1000 ms and the first tick drops
    ''' the interval to 200 ms.
    ''' </summary>
    Private WithEvents timerUpHeld As New Timer
    Private WithEvents timerDownHeld As New Timer
    ''' <summary>
    ''' Snapshot of config.record taken at load; after the options dialog it is compared to decide
    ''' whether to save, then refreshed.
    ''' </summary>
    Private backuprecord As New classconfig.classrecord

    Private Sub frmMenuToolsSyslog_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Stops header redraws once the form is closing.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenuToolsSyslog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim listfont As Font
        Dim i As Int64 = 0
        Dim listwidth As Integer

        ' Take the snapshot before anything can change config.record.
        config.record.copycontents(backuprecord)

        listviewEvents.Items.Clear()
        listviewEvents.Columns.Clear()

        'Set quantity of events that can be seen at once in the menu
        If lang.loaded.ToLower = "chinese" Or lang.loaded.ToLower = "japanese" Then
            ' Chinese and Japanese use the CJK font face and wider columns; the Trim strips both
            ' ASCII and full-width colons from the date and time labels.
            listfont = CreateFont(stdchinfontface, 12, LogFontWeight.Normal, LogFontQuality.ClearType)
            maxnoofeventsshown = 28
            listviewEvents.Columns.Add(lang.names(136).Trim(":"c, "："c), 75, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(89).Trim(":"c, "："c), 80, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(199), 80, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(200), 80, HorizontalAlignment.Center)

        Else
            listfont = CreateFont(stdwestfontface, 12, LogFontWeight.Normal, LogFontQuality.ClearType)
            maxnoofeventsshown = 28
            listviewEvents.Columns.Add(lang.names(136).Trim(":"c, "："c), 60, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(89).Trim(":"c, "："c), 65, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(199), 60, HorizontalAlignment.Center)
            listviewEvents.Columns.Add(lang.names(200), 80, HorizontalAlignment.Center)
        End If

        listviewEvents.Font = listfont

        ' Get list width
        listwidth = 0

        ' Sum the four fixed columns (265 px western, 315 px CJK) so the text column gets the rest
        ' of the list width less 2 px.
        For i = 0 To listviewEvents.Columns.Count - 1
            listwidth += listviewEvents.Columns(CInt(i)).Width
        Next i
        listviewEvents.Columns.Add(lang.names(201), listviewEvents.Width - listwidth - 2, HorizontalAlignment.Left)

        ' Strip any ASCII colon left in every header, including the untrimmed ones.
        For i = 0 To listviewEvents.Columns.Count - 1
            listviewEvents.Columns(CInt(i)).Text = listviewEvents.Columns(CInt(i)).Text.Replace(":", "")
        Next i

        'Populate list with recent events
        populateeventslist()

        picExporting.BackColor = mainbackcolour
        picExporting.Visible = False
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        labStatus.Font = listfont
        labStatus.ForeColor = sbtextonform.Color

        ' Draw every button in its released state before the form is shown.
        updatelabStatus()
        updateQuit(BUTTON_UP, picQuit)
        updateHome(BUTTON_UP, picHome)
        updateUp(BUTTON_UP)
        updateDown(BUTTON_UP)
        updateOption(BUTTON_UP)
        updateView(BUTTON_UP)

        ' Init timerUpdateHeader

        timerUpdateHeader_Tick(sender, e)

        ' The tick handler was called directly above so the header appears at once instead of
        ' after the first second.
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True


    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpdateHeader.Tick

        ' Redraws into the shared headerbitmap with the title from lang.names(196).
        colourandconnect.drawHeader(headerbitmap, lang.names(196), False, False)
        picHeader.Image = headerbitmap

    End Sub


    Private Sub timerDownHeld_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerDownHeld.Tick

        ' The first tick arrives 1000 ms after MouseDown; switching to 200 ms here makes a held
        ' button repeat five times a second until MouseUp disables the timer.
        timerDownHeld.Interval = 200
        downpressed()

    End Sub

    Private Sub timerUpHeld_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpHeld.Tick

        timerUpHeld.Interval = 200
        uppressed()

    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)

        ' Draws into an offscreen bitmap sized to the picture box, then hands it to replaceimage.
        Dim buttonbitmap As New Bitmap(picQuit.Width, picQuit.Height)
        Dim drawsurface As System.Drawing.Graphics = Graphics.FromImage(buttonbitmap)

        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        drawsurface.Dispose()
        replaceimage(picQuit, buttonbitmap)

    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)

        Dim buttonbitmap As New Bitmap(picHome.Width, picHome.Height)
        Dim drawsurface As System.Drawing.Graphics = Graphics.FromImage(buttonbitmap)

        drawiconbutton(buttonbitmap, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        drawsurface.Dispose()
        replaceimage(picHome, buttonbitmap)

    End Sub

    Private Sub uppressed()
        ' Static flag kept across calls so a timer tick and a MouseUp cannot run a move at the
        ' same time; it is cleared at the end of each call.
        Static uppressedlock As Boolean = False
        Dim i As Int64 = 0
        Dim querystr As String = ""
        Dim sqlresult As String = ""

        If uppressedlock = True Then
            Exit Sub
        Else
            uppressedlock = True
        End If

        If _noofevents > 0 Then

            ' i is the index of the selected row within the visible list.
            i = selecteditem()

            ' Not at the top row: move the selection within the window and keep icursor in step.
            If i > 0 Then
                listviewEvents.Items(CInt(i - 1)).Selected = True
                listviewEvents.Items(CInt(i)).Selected = False
                icursor -= 1
            Else
                ' See if the user is taken to the previous event 

                If icursor > 0 Then

                    ' At the top row with earlier matches: drop the bottom row and use the top
                    ' row's Tag, its database key, as the starting point.
                    icursor -= 1
                    listviewEvents.Items.RemoveAt(maxnoofeventsshown - 1)
                    i = CLng(listviewEvents.Items(0).Tag)

                    SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<syslog-db-password>")

                    ' Oldest-first lists keys ascending, so the previous event is the largest
                    ' filtered key below the top one; newest-first is the reverse. E.g.
                    ' oldest-first with top key 120 and keys 117 and 119 filtered out, max(i)
                    ' where i < 120 gives 118.
                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i < " & i.ToString
                        SQL.Get_Text_Generic("max(i)", "syslog", querystr, sqlresult)
                    Else
                        querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i > " & i.ToString
                        SQL.Get_Text_Generic("min(i)", "syslog", querystr, sqlresult)

                    End If

                    ' The event's columns come back as one tab-separated string: date, time, type,
                    ' user, text.
                    i = Convert.ToInt64(sqlresult)
                    SQL.Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" & i.ToString, sqlresult)

                    SQL.DB_Open(False, "", "")

                    Dim strarray() As String = sqlresult.Split(Chr(9))
                    Dim eventtypeint As Integer = Convert.ToInt16(strarray(2))

                    ' Fold type codes before getting their text: 5 and 6 become 0, 7 and 8 become
                    ' 5 and 6, so 8 shows as type 6.
                    If eventtypeint = 5 Or eventtypeint = 6 Then eventtypeint = 0
                    If eventtypeint = 7 Or eventtypeint = 8 Then eventtypeint -= 2

                    ' Format the date for display and replace the type code with its text; the Tag
                    ' keeps the database key for later moves.
                    strarray(0) = config.datetime.datestrformat(strarray(0))
                    strarray(2) = syslog.typetext(eventtypeint, True)

                    Dim insertitem As New ListViewItem(strarray)
                    insertitem.Tag = i
                    listviewEvents.Items.Insert(0, insertitem)

                    listviewEvents.Items(0).Selected = True

                End If
            End If

            updatelabStatus()
        End If

        uppressedlock = False

    End Sub

    Private Sub downpressed()

        Static downpressedlock As Boolean = False
        Dim i As Int64 = 0
        Dim querystr As String = ""
        Dim sqlresult As String = ""

        If downpressedlock = True Then
            Exit Sub
        Else
            downpressedlock = True
        End If

        If _noofevents > 0 Then

            i = selecteditem()

            ' Not at the bottom row: move the selection down within the window.
            If i < (listviewEvents.Items.Count - 1) Then

                listviewEvents.Items(CInt(i)).Selected = False
                listviewEvents.Items(CInt(i + 1)).Selected = True
                icursor += 1

            Else

                ' See if the user is taken to the next event 

                If icursor < (_noofevents - 1) Then

                    ' At the bottom row with later matches: drop the top row and continue from the
                    ' last row's key.
                    icursor += 1
                    listviewEvents.Items.RemoveAt(0)
                    i = CLng(listviewEvents.Items(listviewEvents.Items.Count - 1).Tag)


                    ' Step one past the last key and search inclusively, which matches the strict
                    ' < or > used in uppressed; min/max then skip keys the filter excludes.
                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        i += 1
                    Else
                        i -= 1
                    End If

                    SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<syslog-db-password>")

                    If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                        querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i >= " & i.ToString
                        SQL.Get_Text_Generic("min(i)", "syslog", querystr, sqlresult)
                    Else
                        querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i <= " & i.ToString
                        SQL.Get_Text_Generic("max(i)", "syslog", querystr, sqlresult)

                    End If

                    i = Convert.ToInt64(sqlresult)
                    SQL.Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" & i.ToString, sqlresult)

                    SQL.DB_Open(False, "", "")

                    Dim strarray() As String = sqlresult.Split(Chr(9))
                    Dim eventtypeint As Integer = Convert.ToInt16(strarray(2))

                    If eventtypeint = 5 Or eventtypeint = 6 Then eventtypeint = 0
                    If eventtypeint = 7 Or eventtypeint = 8 Then eventtypeint -= 2

                    strarray(0) = config.datetime.datestrformat(strarray(0))
                    strarray(2) = syslog.typetext(eventtypeint, True)

                    Dim insertitem As New ListViewItem(strarray)
                    insertitem.Tag = i

                    listviewEvents.Items.Add(insertitem)

                    ' Select the newly added last row, keeping the selection at the window's
                    ' bottom edge.
                    listviewEvents.Items(maxnoofeventsshown - 1).Selected = True

                End If

            End If

            updatelabStatus()
        End If

        downpressedlock = False

    End Sub

  
    Private Sub populateeventslist()

        Dim i As Int64 = 0
        Dim querystr As String = ""
        Dim sqlresult As String = ""
        Dim itemstoadd As Boolean = False
        Dim iterator As Int64 = 0

        ' The first row will be selected, so the cursor starts at position 0.
        icursor = 0

        'Get no of items 

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<syslog-db-password>")

        ' The database stays open for the count and the whole fill loop and is closed once after
        ' it.
        _noofevents = syslog.count(config.record.syslogfilter, True)

        ' List Events

        listviewEvents.Items.Clear()

        ' Start below every key for oldest-first so the first min(i) finds the smallest key, and
        ' at Int64.MaxValue for newest-first so max(i) finds the largest.
        If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then i = -1 Else i = Int64.MaxValue

        ' One query pair per row until all matches are listed or the window is full: 10 matches
        ' give 10 rows, 500 give 28.
        While iterator < _noofevents And iterator < maxnoofeventsshown

            If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then
                querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i >= " & i.ToString
                SQL.Get_Text_Generic("min(i)", "syslog", querystr, sqlresult)
            Else
                querystr = "(" & syslog.wheretext(config.record.syslogfilter) & ")" & " and i <= " & i.ToString
                SQL.Get_Text_Generic("max(i)", "syslog", querystr, sqlresult)
            End If

            i = Convert.ToInt64(sqlresult)

            ' Then get each record db_syslog

            SQL.Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" & i.ToString, sqlresult)

            Dim strarray() As String = sqlresult.Split(Chr(9))
            Dim eventtypeint As Integer = Convert.ToInt16(strarray(2))

            If eventtypeint = 5 Or eventtypeint = 6 Then eventtypeint = 0
            If eventtypeint = 7 Or eventtypeint = 8 Then eventtypeint -= 2

            strarray(0) = config.datetime.datestrformat(strarray(0))
            strarray(2) = syslog.typetext(eventtypeint, True)

            Dim insertitem As New ListViewItem(strarray)
            insertitem.Tag = i
            listviewEvents.Items.Add(insertitem)

            iterator += 1


            ' Step past the key just added so the next min/max query finds the following match.
            If config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst Then i += 1 Else i -= 1

        End While


        SQL.DB_Open(False, "", "")

        ' Select the first row to agree with icursor = 0.
        If listviewEvents.Items.Count > 0 Then listviewEvents.Items(0).Selected = True


        updatelabStatus()

    End Sub


    Private Sub updatelabStatus()
        If _noofevents > 0 Then
            ' Shown one-based, so icursor 0 of 20 events displays as 1 of 20.
            labStatus.Text = lang.dialogs(204) & String.Format(lang.dialogs(206), icursor + 1, _noofevents) 'Selected Result  1 of 20
        Else
            labStatus.Text = lang.dialogs(204) & lang.dialogs(205) 'Selected Result  No Results
        End If
        labStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Scans for the first selected row; the scan stops at the last index, so with no row selected
    ''' it returns Count - 1.
    ''' </summary>
    Private Function selecteditem() As Integer

        Dim i As Integer = 0

        While listviewEvents.Items(i).Selected = False And i < (listviewEvents.Items.Count - 1)
            i += 1
        End While

        Return i

    End Function


    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown

        updateQuit(BUTTON_DOWN, picQuit)

    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp

        ' Releasing Quit closes this form with OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown

        updateHome(BUTTON_DOWN, picHome)

    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp

        ' The flag tells the caller to return to the measurement display; the options and view
        ' handlers here also close this form when a child dialog sets it.
        menus.quittomeasurementdisplay = True

        Me.DialogResult = Windows.Forms.DialogResult.OK

    End Sub

    Private Sub picUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseDown

        ' Arm auto-repeat; a quick press and release disables the timer before it fires, and
        ' MouseUp performs the single step.
        timerUpHeld.Interval = 1000
        timerUpHeld.Enabled = True
        updateUp(BUTTON_DOWN)

    End Sub

    Private Sub picUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseUp

        timerUpHeld.Enabled = False
        uppressed()
        updateUp(BUTTON_UP)

    End Sub

    Private Sub picDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDown.MouseDown

        timerDownHeld.Interval = 1000
        timerDownHeld.Enabled = True
        updateDown(BUTTON_DOWN)

    End Sub

    Private Sub picDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDown.MouseUp

        timerDownHeld.Enabled = False
        downpressed()
        updateDown(BUTTON_UP)

    End Sub


    Private Sub picOption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption.MouseDown

        updateOption(BUTTON_DOWN)

    End Sub

    Private Sub picOption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption.MouseUp

        ' Pack the filter for the options form: bits 0-3 stay and bits 6-7 move down to 4-5, so
        ' &HC5 becomes &H35. And binds tighter than Or, and the shift tighter than And.
        frmMenuDataSyslogOptions.filter = config.record.syslogfilter And &HF Or (config.record.syslogfilter And (&HC0)) >> 2
        frmMenuDataSyslogOptions.order = config.record.syslogorder

        'Set up for unfiltered fields on last event

        If listviewEvents.Items.Count > 0 Then

            ' Pass the selected row's displayed fields to the options form.
            Dim i As Integer = selecteditem()

            frmMenuDataSyslogOptions.eventdate = listviewEvents.Items(i).SubItems(0).Text
            frmMenuDataSyslogOptions.eventtime = listviewEvents.Items(i).SubItems(1).Text
            frmMenuDataSyslogOptions.eventtype = listviewEvents.Items(i).SubItems(2).Text
            frmMenuDataSyslogOptions.eventuser = listviewEvents.Items(i).SubItems(3).Text
            frmMenuDataSyslogOptions.eventtext = listviewEvents.Items(i).SubItems(4).Text

        Else

            'no syslog events
            frmMenuDataSyslogOptions.eventdate = ""

        End If

        ' Pause header redraws while the modal dialog is open, resuming after it returns.
        timerUpdateHeader.Enabled = False
        frmMenuDataSyslogOptions.ShowDialog()

        timerUpdateHeader.Enabled = True

        ' This reverses the packing above: bits 0-3 stay and bits 4-5 move back up to 6-7, so
        ' &H35 becomes &HC5. Bits 4-5 of the stored result are always zero afterwards.
        config.record.syslogfilter = frmMenuDataSyslogOptions.filter And &HFL Or (frmMenuDataSyslogOptions.filter And (&H30L)) << 2
        config.record.syslogorder = frmMenuDataSyslogOptions.order

        ' Save only when the dialog changed the settings, then refresh the snapshot so later
        ' comparisons start from the saved state.
        If config.record.different(backuprecord) Then
            config.record.save()
            config.record.copycontents(backuprecord)
        End If

        ' Home was chosen inside the options dialog, so close this form as well.
        If menus.quittomeasurementdisplay = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            ' Rebuild the window only when the dialog asks; this also resets the cursor to the
            ' first event.
            If frmMenuDataSyslogOptions.repopulatelist = True Then populateeventslist()
            updateOption(BUTTON_UP)

            If frmMenuDataSyslogOptions.exporttousb = True Then
                ' Repaint first so the closed dialog is gone before the export shows picExporting
                ' and PictureBoxWait.
                Me.Refresh()
                syslog.exporttousb(picExporting, PictureBoxWait, config.record.syslogfilter, config.record.syslogorder)
            End If
        End If

    End Sub

    Private Sub picView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picView.MouseDown

        updateView(BUTTON_DOWN)

    End Sub

    Private Sub picView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picView.MouseUp

        ' With no rows, the event view dialog is not opened.
        If listviewEvents.Items.Count > 0 Then

            Dim i As Integer = selecteditem()

            frmMenuDataSyslogEvent.eventdate = listviewEvents.Items(i).SubItems(0).Text
            frmMenuDataSyslogEvent.eventtime = listviewEvents.Items(i).SubItems(1).Text
            frmMenuDataSyslogEvent.eventtype = listviewEvents.Items(i).SubItems(2).Text
            frmMenuDataSyslogEvent.eventuser = listviewEvents.Items(i).SubItems(3).Text
            frmMenuDataSyslogEvent.eventtext = listviewEvents.Items(i).SubItems(4).Text

            frmMenuDataSyslogEvent.ShowDialog()

        End If

        If menus.quittomeasurementdisplay = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            updateView(BUTTON_UP)
        End If

    End Sub

    ''' <summary>
    ''' Keys mirror the buttons: Escape is Quit, Shift+Escape is Home, Up/Down scroll, Enter views,
    ''' Space opens options; KeyDown draws the pressed state or arms a hold timer and KeyUp acts.
    ''' </summary>
    Private Sub frmMenuToolsSaved_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Select Case e.KeyCode

            Case Keys.Escape

                If e.Shift Then
                    ' The handlers here never read their sender or event arguments, so Nothing is
                    ' passed.
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If

            Case Keys.Up
                picUp_MouseDown(Nothing, Nothing)
            Case Keys.Down
                picDown_MouseDown(Nothing, Nothing)
            Case Keys.Enter
                picView_MouseDown(Nothing, Nothing)
            Case Keys.Space
                picOption_MouseDown(Nothing, Nothing)
        End Select

    End Sub

    Private Sub frmMenuToolsSaved_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Select Case e.KeyCode

            Case Keys.Escape

                If e.Shift Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If

            Case Keys.Up
                picUp_MouseUp(Nothing, Nothing)
            Case Keys.Down
                picDown_MouseUp(Nothing, Nothing)
            Case Keys.Enter
                picView_MouseUp(Nothing, Nothing)
            Case Keys.Space
                picOption_MouseUp(Nothing, Nothing)

        End Select

    End Sub

   
    Private Sub picOption_Click(ByVal sender As Object, ByVal e As EventArgs) Handles picOption.Click

    End Sub

    Private Sub updateUp(ByVal buttonstate As Integer)
        ' The four small buttons draw straight into their picture boxes with an icon and no
        ' caption.
        drawiconbutton(picUp, buttonstate, "", MENUICONS_UP, True, buttoncolouropt)
    End Sub

    Private Sub updateDown(ByVal buttonstate As Integer)
        drawiconbutton(picDown, buttonstate, "", MENUICONS_DOWN, True, buttoncolouropt)
    End Sub

    Private Sub updateOption(ByVal buttonstate As Integer)
        drawiconbutton(picOption, buttonstate, "", MENUICONS_SETUP, True, buttoncolouropt)
    End Sub

    Private Sub updateView(ByVal buttonstate As Integer)
        drawiconbutton(picView, buttonstate, "", MENUICONS_INFO, True, buttoncolouropt)
    End Sub

End Class
