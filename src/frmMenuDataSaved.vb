Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports Microsoft.WindowsCE.Forms

Partial Public Class frmMenuDataSaved
    Inherits System.Windows.Forms.Form

    Private _noofsavedresults As Int64
    ''' <summary>
    ''' cursorpos is the 0-based position of the highlighted result within all results matching the
    ''' filter, and listviewpos is its row in the visible window. cursorpos minus listviewpos is the
    ''' number of newer results scrolled off above. For example, with 32 rows shown and the 40th
    ''' result highlighted, cursorpos is 39 and listviewpos is 31.
    ''' </summary>
    Private cursorpos As Int64
    Private listviewpos As Int32
    Dim maxnoofitemsshown As Byte = 32      '38 on Detta, 32 on Base (otherwise results get cut off if displaying ovality degree)

    ''' <summary>
    ''' Maps each listview row to the result id (column i) shown on it, so row n always shows
    ''' rowresultids(n). View loads rowresultids(listviewpos). The array is sized from maxnoofitemsshown as it
    ''' stands at construction, 32, giving 33 slots (0 to 32). Load later changes maxnoofitemsshown
    ''' but does not resize this array.
    ''' </summary>
    Private rowresultids(maxnoofitemsshown) As Int64 'Datastructure needs to match 1 more than the total number of results displayed.  
    Public loadedresult As New classresult
    Dim includeod As Byte = 0 'Set to 0 on Base or to 1 on Detta to include a column showing ovality degree in the listview object

#Region " Timers "

    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerCloseDatabase As New Timer
    Private WithEvents timerDownHeld As New Timer
    Private WithEvents timerUpHeld As New Timer
    Private WithEvents timerCheckRFID As New Timer
    Private WithEvents timerPopulating As New Timer

#End Region

#Region " Form Variables "

    Private filteruser As String = ""
    Private filterdate As String = ""
    Private buttondown As Boolean = False

#End Region

#Region " Form Load and Unload "

    'Form Load And Unload Controls
    Private Sub frmMenuToolsSaved_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        'Disable all required timers
        timerUpdateHeader.Enabled = False
        ' Stops the periodic header redraw and RFID polling once the form closes.
        timerCheckRFID.Enabled = False
    End Sub

#End Region

#Region " Button & Panoramic Wheel Events "

    Private Sub frmMenuToolsSaved_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                ' Hardware keys drive the same handlers as the on-screen buttons, with Nothing for
                ' the mouse arguments. Shift+Escape is Home and Escape alone is Quit.
                If e.Shift Then picHome_MouseDown(Nothing, Nothing) Else picQuit_MouseDown(Nothing, Nothing)
            Case Keys.Up : picUp_MouseDown(Nothing, Nothing)
            Case Keys.Down : picDown_MouseDown(Nothing, Nothing)
            Case Keys.Space : picOption_MouseDown(Nothing, Nothing)
            Case Keys.Enter : picView_MouseDown(Nothing, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' KeyUp must mirror KeyDown, otherwise held-key timers keep running and buttons stay drawn
    ''' pressed.
    ''' </summary>
    Private Sub frmMenuToolsSaved_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then picHome_MouseUp(Nothing, Nothing) Else picQuit_MouseUp(Nothing, Nothing)
            Case Keys.Up : picUp_MouseUp(Nothing, Nothing)
            Case Keys.Down : picDown_MouseUp(Nothing, Nothing)
            Case Keys.Space : picOption_MouseUp(Nothing, Nothing)
            Case Keys.Enter : picView_MouseUp(Nothing, Nothing)
        End Select
    End Sub

#End Region

#Region " Populate Result List "

    Private Sub frmGridViewer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Local Variables
        Dim i As Int32 = 0
        Dim statusstringfont As Font
        Dim combinedcolumnswidth As Integer
        Dim lastcolumntext As String

        'Initialise Listview
        listviewResults.Items.Clear()
        listviewResults.Columns.Clear()

        'Begin Code...

        'Setup listview columns and width - may need to be adjusted depending on resolution
        'Westfont – current resolution
        '1 - 60
        '2 - 62
        '3 - 60
        '4 - 50
        '5 - 60
        '6 - 50

        'Chinsfont – current resolution
        '1 - 75
        '2 - 80
        '3 - 60
        '4 - 50
        '5 - 70
        '6 - 70
        '7 - 50

        If lang.loaded.ToLower = "chinese" Or lang.loaded.ToLower = "japanese" Then
            ' Chinese and Japanese get wider columns, an extra column for lang.names(92), a
            ' 12-point font and 28 rows instead of 32.
            listviewResults.Columns.Add(lang.names(136), 75, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(89), 80, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(70), 60, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(19), 50, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(17), 70, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(91), 70, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(92), 50, HorizontalAlignment.Center)
            statusstringfont = CreateFont(stdchinfontface, 12, LogFontWeight.Normal, LogFontQuality.ClearType)
            maxnoofitemsshown = 28
        Else
            listviewResults.Columns.Add(lang.names(136), 60, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(89), 62, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(70), 60, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(19), 50, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(17), 60, HorizontalAlignment.Center)
            listviewResults.Columns.Add(lang.names(91), 50, HorizontalAlignment.Center)
            statusstringfont = CreateFont(stdwestfontface, 10, LogFontWeight.Normal, LogFontQuality.ClearType)
            maxnoofitemsshown = 32
        End If
        listviewResults.Font = statusstringfont

        'Add the OD column if appropriate
        If includeod <> 0 Then listviewResults.Columns.Add(lang.names(212), 50, HorizontalAlignment.Center)

        'Add the last column using the remaining available width
        lastcolumntext = lang.names(135)
        ' lang.names(135) is used without its final character.
        lastcolumntext = lastcolumntext.Substring(0, lastcolumntext.Length - 1)
        combinedcolumnswidth = 0
        For i = 0 To listviewResults.Columns.Count - 1
            combinedcolumnswidth += listviewResults.Columns.Item(i).Width
        Next
        ' The last column takes the remaining width, less 2. With western fonts and no OD column:
        ' 60+62+60+50+60+50 = 342, so 480 - 342 - 2 = 136. With Chinese or Japanese: 455, so 23.
        listviewResults.Columns.Add(lastcolumntext, listviewResults.Width - combinedcolumnswidth - 2, HorizontalAlignment.Center)

        'Ensure column headings do not contain any colons
        For i = 0 To listviewResults.Columns.Count - 1
            listviewResults.Columns.Item(i).Text = listviewResults.Columns.Item(i).Text.Replace(":", "")
        Next

        'Set form variables
        filterdate = ""
        filteruser = ""

        'Set background colour of popup and visibilty to false...
        picPopup.BackColor = mainbackcolour
        picPopup.Visible = False

        'Set background to controls...
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        'Set the font of status label and Set the status label forecolor
        labStatus.Font = statusstringfont
        labStatus.ForeColor = sbtextonform.color

        'Set cursorposition and listviewposition
        cursorpos = 0
        listviewpos = 0
        buttondown = False

        'Purge RFID
        ftdi.PurgeRFID(ftdi_rfid_handle)

        'Populate Results
        timerPopulating.Interval = 1
        timerPopulating.Enabled = True

        'Update the status label
        updatelabStatus()

        'Update the Up and Down Buttons
        updateButtons(BUTTON_DISABLED)

        'Update the header
        timerUpdateHeader_Tick(sender, e)

        'Next enable the update header control...
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

        'Set the timerDownHeld Interval
        timerDownHeld.Interval = 1000
        timerCheckRFID.Interval = 250
        ' Tags are polled every 250 ms from Load onwards.
        timerCheckRFID.Enabled = True

    End Sub

    ''' <summary>
    ''' Fills the window with results in descending i. It takes the largest matching i, then
    ''' repeatedly the largest i below the previous one, up to the lesser of the matching count and
    ''' maxnoofitemsshown. Always returns to the top with cursor and row at 0.
    ''' </summary>
    Public Sub populateresultlist()
        Dim x As Int64 = 0
        Dim pdata As String() 'Carries the resultdata to be added to the listview object 
        Dim filter As String = ""
        pdata = New String(8) {}

        'Clear the listviewResults and reset the cursor position
        cursorpos = 0
        listviewpos = 0
        listviewResults.Items.Clear()

        'Open required database connection
        DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DATABASE_PASSWORD_PLACEHOLDER")
        ' This count under the current filters sets the scrolling limits used by movedown and the
        ' status label. At zero or below, Up, Down, View and Options do nothing.
        _noofsavedresults = loadedresult.noofsavedresults(True, filterdate, filteruser)

        If _noofsavedresults <= 0 Then   'If no saved results then do nothing else continue
        Else
            'Local Variables

            Dim filterstring As String = ""

            'Filter None
            'Filter on Date
            'Filter on User
            'Filter on Date+User

            'Determine required ResultID
            If filterdate = "" And filteruser = "" Then
                filterstring = ""
            ElseIf filterdate = "" Then
                ' Single quotes are doubled so a name containing an apostrophe stays one SQL
                ' string literal. user is bracketed because it is a reserved word in SQL Server.
                filterstring = "[user]='" & filteruser.Replace("'", "''") & "'"
            ElseIf filteruser = "" Then
                filterstring = "date='" & filterdate.Replace("'", "''") & "'"
            Else
                filterstring = "date='" & filterdate.Replace("'", "''") & "'" & " AND " & "[user]='" & filteruser.Replace("'", "''") & "'"
            End If

            x = 0
            Dim resultid As Int64 = 0
            resultid = SQL.Max("results", "i", filterstring)

            loadedresult.loadfromdatabase(resultid, False, True)
            AddResultToListView(listviewResults, loadedresult)

            'Insert this resultid into array
            rowresultids(x) = resultid
            x = x + 1

            'Add the rest of the results 
            Do While x < _noofsavedresults And x < maxnoofitemsshown
                If filterstring = "" Then
                    resultid = SQL.Max("results", "i", "i < " & resultid.ToString)
                Else
                    resultid = SQL.Max("results", "i", filterstring & "AND i < " & resultid.ToString)
                End If

                'Insert this resultid into array
                rowresultids(x) = resultid

                loadedresult.loadfromdatabase(resultid, False, True)
                AddResultToListView(listviewResults, loadedresult)

                'Increase index
                x = x + 1
            Loop

            'Close required Database connection
            DB_Open(False, "", "")

            'Highlight the selected item if any items have been added to the listview object
            If listviewResults.Items.Count > 0 Then listviewResults.Items.Item(0).Selected = True
        End If

        'Update the label with the cursor position
        updatelabStatus()

        'Update Buttons
        updateButtons(BUTTON_UP)

    End Sub

    Private Sub AddResultToListView(ByRef listviewobject As ListView, ByRef result As classresult)
        Dim pdata As String() 'Carries the resultformatted "for the grid" data to be added to the listview object 

        pdata = New String(8) {}
        result.tostringarray(pdata, False)
        listviewobject.Items.Add(New ListViewItem(pdata))
    End Sub

#End Region

#Region " Timers "

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'Draw the Header Section of the Form 
        drawHeader(headerbitmap, lang.names(13), False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub timerCloseDatabase_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerCloseDatabase.Tick
        timerCloseDatabase.Enabled = False
        result.closedatabase()
    End Sub

    Private Sub timerDownHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerDownHeld.Tick
        ' The first tick comes after the 1000 ms set on press. Later ticks repeat every 200 ms
        ' until release disables the timer.
        timerDownHeld.Interval = 200
        movedown()
    End Sub

    Private Sub timerUpHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpHeld.Tick
        timerUpHeld.Interval = 200
        moveup()
    End Sub

    Private Sub timerCheckRFID_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerCheckRFID.Tick
        'Local Variables
        Dim tagread As Boolean = False
        Dim tagid As String = ""            'RFID tag number (string version)
        Dim i As Int32 = 0                  'Index of user with this tag number 
        Dim validRFID As Boolean = False    'Is the tag read a valid ADP600 RFID tag?
        'Begin Code...
        timerCheckRFID.Enabled = False
        If ftdi.ReadRFID(ftdi_rfid_handle, tagid) Then
            'If a tag has been read then determine username of linked tag and then filteruser accordingly
            'Toggle... if filteruser then set to nothing else set to this username

            validRFID = True
            ' findtagid reports a 1-based index through i. 0 means the tag matched no user, and
            ' the scan is then ignored. Scanning the tag of the user already filtered on clears
            ' the filter.
            i = 0
            'Find the tag id
            users.findtagid(tagid, i)

            'If the tag id has been found...
            If i > 0 Then
                'Offset required since commencing with i = 0; not 1
                i -= 1

                'Switch the filteruser on or off depending upon whether actual name is the same as the filteruser
                'Toggle... if filteruser then set to nothing else set to this username
                If filteruser = users.member(i).actualname Then filteruser = "" Else filteruser = users.member(i).actualname

                'Repopulate results with this filter in place...
                populateresultlist()
            End If
        End If
        timerCheckRFID.Enabled = True
    End Sub

#End Region

#Region " Capacitive Buttons "

    ''' <summary>
    ''' Buttons draw with state 2 while pressed and 1 when released. Load draws them with 0.
    ''' </summary>
    Private Sub updateButtons(Optional ByVal buttonstate As Integer = 1)
        updateQuit(buttonstate)
        updateHome(buttonstate)
        updateUp(buttonstate)
        updateDown(buttonstate)
        updateOption(buttonstate)
        updateView(buttonstate)
    End Sub

#Region " Quit and Home "

    Private Sub updateQuit(ByVal buttonstate As Integer)
        Dim quitbutton As New Bitmap(picQuit.Width, picQuit.Height)
        Dim imggr As Graphics = Graphics.FromImage(quitbutton)
        drawiconbutton(quitbutton, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        picQuit.Image = quitbutton
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer)
        Dim homebutton As New Bitmap(picHome.Width, picHome.Height)
        Dim imggr As Graphics = Graphics.FromImage(homebutton)
        drawiconbutton(homebutton, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        picHome.Image = homebutton
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        ' MouseUp acts only when buttondown is set. A release without a press on this form, since
        ' Load reset the flag, does not close it.
        buttondown = True
        updateQuit(BUTTON_DOWN)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        If buttondown = True Then Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        buttondown = True
        updateHome(BUTTON_DOWN)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' The flag is also checked by the Options and View handlers after their dialogs return, so
        ' Home pressed inside them closes this form too.
        If buttondown = True Then menus.quittomeasurementdisplay = True : Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

#End Region

#Region " Up and Down "

    Private Sub picUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseDown
        timerUpHeld.Interval = 1000
        timerUpHeld.Enabled = True
        updateUp(BUTTON_DOWN)
    End Sub

    Private Sub picUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picUp.MouseUp
        timerUpHeld.Enabled = False
        ' Release always performs one step, so a short press moves exactly one row. The held timer
        ' only adds repeats.
        If _noofsavedresults <= 0 Then 'If no results exist then do nothing else move up
        Else
            timerCloseDatabase.Enabled = False
            moveup()
            timerCloseDatabase.Enabled = True
        End If
        updateUp(BUTTON_UP)
    End Sub

    Private Sub picDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDown.MouseDown
        timerDownHeld.Interval = 1000
        timerDownHeld.Enabled = True
        updateDown(BUTTON_DOWN)
    End Sub

    Private Sub picDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picDown.MouseUp
        timerDownHeld.Enabled = False
        If _noofsavedresults <= 0 Then 'If no results exist then do nothing else move down
        Else
            timerCloseDatabase.Enabled = False
            movedown()
            timerCloseDatabase.Enabled = True
        End If
        updateDown(BUTTON_UP)
    End Sub

    Private Sub moveup()
        Static moveuplock As Boolean = False 'Concurrency protection

        If Not moveuplock Then

            'General Variables
            Dim filter As String

            'If no results exist then do nothing else move up
            'Then re-enable the move up...

            If _noofsavedresults > 0 Then
                ' The window only scrolls down once the highlight sits on its last row, so
                ' whenever cursorpos is above listviewpos the window is full. That is what lets
                ' this branch remove the row at maxnoofitemsshown - 1.
                If listviewpos > 0 Then
                    'If listview positon is greater than 0 then just move cursor up by first 
                    'unhighlighting the current listview item, then moving listview position up 
                    'by 1 and lastly highlight selected item.
                    listviewResults.Items(listviewpos).Selected = False
                    listviewpos = listviewpos - 1
                    listviewResults.Items(listviewpos).Selected = True
                    cursorpos -= 1
                ElseIf cursorpos > 0 Then
                    'Otherwise if the cursorposition is greater than 0 and the listview posion is at 
                    'the top of the listview object then shift all listview items to "down" by 1 item
                    'so that the top item is what was previously the top selected item then set the 
                    'cursor position to top and increment listview object by 1

                    'Shift all elements up in array by 1; thereby discarding the last element.
                    For i As Integer = rowresultids.Length - 2 To 1 Step -1
                        rowresultids(i) = rowresultids(i - 1)
                    Next

                    'Open the database connection
                    'Also setup a filter so that only these results are returned which were saved by the appropriate user

                    filter = ""
                    If filterdate = "" And filteruser = "" Then
                        filter = ""
                    ElseIf filterdate = "" Then
                        filter = "[user]='" & filteruser.Replace("'", "''") & "'"
                    ElseIf filteruser = "" Then
                        filter = "date='" & filterdate.Replace("'", "''") & "'"
                    Else
                        filter = "date='" & filterdate.Replace("'", "''") & "'" & " AND " & "[user]='" & filteruser.Replace("'", "''") & "'"
                    End If
                    DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DATABASE_PASSWORD_PLACEHOLDER")

                    'Select the smallest 
                    'This result will thereby show what was previously the second result in the listview object
                    If filter = "" Then
                        ' rowresultids(1) now holds the previous top row, so the smallest i above it is
                        ' the next newer result.
                        rowresultids(0) = SQL.Min("results", "i", "i > " & rowresultids(1).ToString)
                    Else
                        rowresultids(0) = SQL.Min("results", "i", filter & "AND i > " & rowresultids(1).ToString)
                    End If

                    'Upload this measurement data into the results class...
                    loadedresult.loadfromdatabase(rowresultids(0), False, False)

                    'Zero the cursor position and listview position
                    listviewResults.Items(0).Selected = False

                    'Remove the result from the bottom of the listview object...
                    listviewResults.Items.RemoveAt(maxnoofitemsshown - 1)

                    'Insert a new listviewitem at the start
                    Dim pdata() As String
                    pdata = New String(8) {}
                    loadedresult.tostringarray(pdata, False)
                    listviewResults.Items.Insert(0, New ListViewItem(pdata))
                    listviewResults.Items(0).Selected = True

                    'Decrease cursor counter
                    cursorpos -= 1

                End If

                'Update the Label
                updatelabStatus()
            End If

            moveuplock = False
        End If

        listviewResults.Focus()

    End Sub

    Private Sub movedown()
        Static movedownlock As Boolean = False 'Concurrency protection

        If Not movedownlock Then
            movedownlock = True

            'If no results exist then do nothing else move down
            'Then enable move down
            If _noofsavedresults > 0 Then
                ' Moves the highlight only if it is not on the last window row and not on the last
                ' result. With 10 results and 32 rows, it stops at cursorpos 9, listviewpos 9.
                ' With 50 results, the highlight reaches row 31, then the window scrolls until
                ' cursorpos is 49.
                If (listviewpos < maxnoofitemsshown - 1) And (cursorpos < _noofsavedresults - 1) Then
                    'If listview postion is less than the last shown item then just move cursor down by first 
                    'unhighlighting the current listview item, then moving listview position down 
                    'by 1 and lastly highlight selected item.
                    listviewResults.Items(listviewpos).Selected = False
                    listviewpos += 1
                    listviewResults.Items(listviewpos).Selected = True
                    cursorpos += 1
                ElseIf cursorpos < _noofsavedresults - 1 Then
                    'Local Variables
                    Dim i As Integer = 0
                    Dim filter As String

                    'Otherwise if the cursorposition is less than the final dataset and the listview posion is at 
                    'the bottom of the listview object then shift all listview items to "up" by 1 item
                    'so that the bottom item is what was previously the bottom selected item then set the 
                    'cursor position to bottom and decrement listview object by 1

                    'Shift all elements down in array by 1; thereby discarding the 1st element.
                    For i = 0 To rowresultids.Length - 2 Step 1
                        rowresultids(i) = rowresultids(i + 1)
                    Next

                    filter = ""
                    If filterdate = "" And filteruser = "" Then
                        filter = ""
                    ElseIf filterdate = "" Then
                        filter = "[user]='" & filteruser.Replace("'", "''") & "'"
                    ElseIf filteruser = "" Then
                        filter = "date='" & filterdate.Replace("'", "''") & "'"
                    Else
                        filter = "date='" & filterdate.Replace("'", "''") & "'" & " AND " & "[user]='" & filteruser.Replace("'", "''") & "'"
                    End If
                    DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "DATABASE_PASSWORD_PLACEHOLDER")
                    If filter = "" Then
                        ' rowresultids(maxnoofitemsshown - 2) now holds the previous bottom row, so the
                        ' largest i below it is the next older result.
                        rowresultids(maxnoofitemsshown - 1) = SQL.Max("results", "i", "i < " & rowresultids(maxnoofitemsshown - 2).ToString)
                    Else
                        rowresultids(maxnoofitemsshown - 1) = SQL.Max("results", "i", filter & "AND i < " & rowresultids(maxnoofitemsshown - 2).ToString)
                    End If

                    loadedresult.loadfromdatabase(rowresultids(maxnoofitemsshown - 1), False, False)

                    ' listviewpos stays on the last row index, and the row added after RemoveAt(0)
                    ' lands there, so the same index is highlighted again.
                    listviewResults.Items(listviewpos).Selected = False

                    'Remove the result from the top of the listview object...
                    listviewResults.Items.RemoveAt(0)

                    'Insert a new listviewitem at the bottom
                    AddResultToListView(listviewResults, loadedresult)

                    listviewResults.Items(listviewpos).Selected = True
                    cursorpos += 1
                End If

                'Update the Label
                updatelabStatus()
            End If

            movedownlock = False
        End If

        listviewResults.Focus()

    End Sub

#End Region

    Private Sub picOption_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption.MouseDown
        updateOption(BUTTON_DOWN)
    End Sub

    Private Sub picOption_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption.MouseUp
        'Local Variables
        Dim previousfilterdate As String = filterdate
        Dim clearconfirmed As Boolean = False

        ' RFID polling stays off while the options dialog is open, so a scan cannot repopulate
        ' behind it.
        timerCheckRFID.Enabled = False

        'Allow user to load both
        If _noofsavedresults <= 0 Then
        Else
            ' The date filter round-trips through the options dialog. The list is repopulated only
            ' if the date came back changed.
            frmMenuDataSavedOptions.filterdate = filterdate
            frmMenuDataSavedOptions.ShowDialog()

            'Re-read date
            filterdate = frmMenuDataSavedOptions.filterdate

            'Purge RFID
            ftdi.PurgeRFID(ftdi_rfid_handle)

            'Quit to Measurement Display
            If menus.quittomeasurementdisplay = True Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Else

                'Repopulate or not?
                If filterdate <> previousfilterdate Then
                    'If results exist then re-populate listview with corresponding results.
                    populateresultlist()

                    'Update the status label
                    updatelabStatus()
                End If

                'What do we want to do?
                'Check if we want to export the data to USB
                If frmMenuDataSavedOptions.exporttousb = True Then
                    'Option to Export this filtered date to USB...
                    'Export Data to USB
                    Me.Refresh()
                    ' Clearing is offered only after a successful export with no date filter. A
                    ' return of 1 is the first button, lang.keyrefs(18).
                    If loadedresult.exporttousb(picPopup, filterdate, _noofsavedresults, picHourglass) = True Then
                        'Or if filterdate is blank...
                        If filterdate = "" Then
                            'Are you sure you want to clear all stored measurement data?
                            If msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(250, 1), lang.keyrefs(18) & "," & lang.keyrefs(19), 4, False, False, False) = 1 Then clearconfirmed = True
                        End If
                    End If

                ElseIf frmMenuDataSavedOptions.clearresults = True Then
                    'Build the question to be asked...
                    'Option to Delete this filtered date...
                    If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(37) & lang.dialogs(38), lang.keyrefs(18) & "," & lang.keyrefs(19), 4, False, False, False) = 1 Then clearconfirmed = True
                End If

                'Delete all measurement stored in database
                If clearconfirmed = True Then
                    ' Reached only when clearing was confirmed. The list is emptied and the form
                    ' closes with OK.
                    loadedresult.clearall()
                    listviewResults.Items.Clear()
                    syslog.add(classsyslog.types.SystemMessage, "Saved results cleared.")
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                End If
            End If

        End If

        updateOption(BUTTON_UP)
        timerCheckRFID.Enabled = True

        'Quit to Measurement Display
        If menus.quittomeasurementdisplay = True Then
            ' Checked again after all branches, because Home may have been pressed in either
            ' dialog.
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    ''' <summary>
    ''' cursorpos + 1 is shown, so the first result reads as 1 of the count.
    ''' </summary>
    Private Sub updatelabStatus()
        'Local Variables
        Dim statuslabelstr As String = "" 'Number of results
        Dim counttext As String = "" 'Number of results

        'Update the label with the cursor position and update the title with the corresponding 
        'filename or dataupload date.
        If timerPopulating.Enabled = False Then
            If _noofsavedresults > 0 Then
                statuslabelstr = lang.dialogs(202) & _
                                 String.Format(lang.dialogs(206), cursorpos + 1, _noofsavedresults)
            Else
                statuslabelstr = lang.dialogs(202) & lang.dialogs(203)
            End If
            ' Keeps the count text without the filter prefix as the fallback when the full text is
            ' too wide.
            counttext = statuslabelstr

            If filterdate <> "" And filteruser = "" Then
                statuslabelstr = lang.dialogs(308) & config.datetime.datestrformat(filterdate) & " - " & statuslabelstr
            ElseIf filterdate = "" And filteruser <> "" Then
                statuslabelstr = lang.dialogs(471) & filteruser & " - " & statuslabelstr
            ElseIf filterdate <> "" And filterdate <> "" Then
                statuslabelstr = lang.dialogs(472) & config.datetime.datestrformat(filterdate) & " / " & filteruser & " - " & statuslabelstr
            End If

        Else
            statuslabelstr = lang.names(120)
        End If

        'If the statuslabelstr cannot be fitted into the labstatus then revert to the shorter message.
        Dim sg As Graphics = Me.CreateGraphics
        ' With the designer label width of 463, the limit is 443 pixels.
        If stringwidth(statuslabelstr, labStatus.Font, sg) > labStatus.Width - 20 Then
            statuslabelstr = lang.names(204) & " - " & counttext
        End If
        sg.Dispose()
        labStatus.Text = statuslabelstr
        'This refresh is particularly important if the statuslabelstr has also changed since a the last refresh
        labStatus.Refresh()
    End Sub

    Private Sub picView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picView.MouseDown
        updateView(BUTTON_DOWN)
    End Sub

    Private Sub picView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picView.MouseUp
        If _noofsavedresults <= 0 Then 'If no results exist then do nothing else display results.
        Else
            timerCheckRFID.Enabled = False
            ' The second argument differs from the True/False/True used when loading list rows.
            loadedresult.loadfromdatabase(rowresultids(listviewpos), True, False)
            loadedresult.calcaverage(False, False, False)

            frmMenuDataSavedResult.ShowDialog()
            ' Polling stays off while the detail form is open and is re-enabled only after the
            ' purge.
            ftdi.PurgeRFID(ftdi_rfid_handle)
            timerCheckRFID.Enabled = True
        End If

        'Quit to Measurement Display
        If menus.quittomeasurementdisplay = True Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            updateView(BUTTON_UP)
        End If
    End Sub

    ''' <summary>
    ''' Runs once: the timer disables itself first, so the updatelabStatus call after populating
    ''' shows counts instead of the loading text.
    ''' </summary>
    Private Sub timerPopulating_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerPopulating.Tick
        'Show popup with hourglass inside
        timerPopulating.Enabled = False
        picPopup.Visible = True
        drawprogress(picPopup, picHourglass, lang.names(130))
        'Populate results
        populateresultlist()
        updatelabStatus()
        updateButtons(BUTTON_UP)
        'Hide popup
        picPopup.Visible = False
    End Sub

#End Region


    Private Sub updateUp(ByVal buttonstate As Integer)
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
