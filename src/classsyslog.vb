' Records instrument events in a SQL Server CE database (syslog.sdf) and reads them back for
' display, counting and CSV export to a USB disk. Each new entry becomes a classsyslogitem stamped
' with the current time and a user name, and perform_add writes it through a private connection. A
' busy flag and a queue turn add calls made during a write into first-in, first-out writes that
' the outer call drains. Rows are keyed by a consecutive integer i: once the count reaches
' maxevents, the lowest i is deleted before max(i)+1 is appended. Reading goes through the shared
' SQL helper, and count can leave that handle open for a following run of load calls.
Imports System.Data.SqlServerCe
Imports System.IO

Public Class classsyslog
    ''' <summary>
    ''' Stored as the numeric type column. The first nine names take 0 to 8 in order, and the later
    ''' names are aliases sharing those values, so errors and warning both store 3. wheretext and
    ''' typetext number types differently.
    ''' </summary>
    Public Enum types As Byte
        LOGENTRY_BLANK
        LOGENTRY_CALIB
        LOGENTRY_CONFIG
        LOGENTRY_ERROR
        LOGENTRY_POWER
        LOGENTRY_APPSAVE
        LOGENTRY_FACTSAVE
        LOGENTRY_INFO
        LOGENTRY_SECURITY
        calibration = LOGENTRY_CALIB
        config = LOGENTRY_CONFIG
        settings = LOGENTRY_CONFIG
        useractivity = LOGENTRY_CONFIG
        errors = LOGENTRY_ERROR
        warning = LOGENTRY_ERROR
        compl = LOGENTRY_POWER
        system = LOGENTRY_POWER
        information = LOGENTRY_INFO
        data = LOGENTRY_INFO
        SystemMessage = LOGENTRY_INFO
        login = LOGENTRY_SECURITY
        UserManagement = LOGENTRY_SECURITY
        security_changes = LOGENTRY_SECURITY
    End Enum
    ''' <summary>
    ''' Row cap for the syslog table; perform_add deletes the oldest row when the count equals this
    ''' value.
    ''' </summary>
    Public Const maxevents As Integer = 16384

    ''' <summary>
    ''' One pending log entry. Both constructors stamp datetime with Now and store the matching
    ''' dd/MM/yy and HH:mm:ss strings alongside it.
    ''' </summary>
    Public Class classsyslogitem
        Public type As classsyslog.types
        Public datestr As String
        Public timestr As String
        Public datetime As DateTime
        Public username As String
        Public text As String

        Public Sub New(ByVal _type As classsyslog.types, ByVal _text As String)
            type = _type
            text = _text
            datetime = Now
            datestr = datetime.ToString("dd/MM/yy")
            timestr = datetime.ToString("HH:mm:ss")

            ' Member 0 is used when loggedin is out of range or when member 2's pin equals
            ' disablingpin. Otherwise the logged-in member is used, shown as supervisor instead of
            ' administrator while cfrenabled is 0.
            If users.loggedin < users.member.Count Then
                If users.member(2).pin = users.disablingpin Then
                    username = users.member(0).name
                Else
                    username = users.member(users.loggedin).name
                    If instrument.cfrenabled = 0 Then
                        If username = "administrator" Then
                            username = "supervisor"
                        End If
                    End If
                End If
            Else
                username = users.member(0).name
            End If
        End Sub

        ''' <summary>
        ''' The caller supplies the user name, so the login state is not consulted.
        ''' </summary>
        Public Sub New(ByVal _type As classsyslog.types, ByVal _username As String, ByVal _text As String)
            type = _type
            text = _text
            username = _username
            datetime = Now
            datestr = datetime.ToString("dd/MM/yy")
            timestr = datetime.ToString("HH:mm:ss")
        End Sub
    End Class

    ''' <summary>
    ''' Filled by load with the entry read most recently.
    ''' </summary>
    Public type As types
    Public datestr, timestr As String
    Public datetime As DateTime
    Public username As String
    Public text As String

    ''' <summary>
    ''' busy stays set while a write is in progress. Any add call made before it clears is appended
    ''' to queue and written later by the outer call, in arrival order.
    ''' </summary>
    Private busy As Boolean
    Private queue As New List(Of classsyslogitem)

    ''' <summary>
    ''' Connection and command that perform_add hands to sqlcommon, separate from the SQL helper
    ''' used by the reading methods.
    ''' </summary>
    Private SQL_Connection As New SqlCeConnection
    Private SQL_Command As New SqlCeCommand

    ''' <summary>
    ''' Last-backup text, kept in the data table of the same database; it becomes a dashed
    ''' placeholder when no row exists.
    ''' </summary>
    Public lastbackup As String

    ''' <summary>
    ''' Logs with an explicit user name and returns True whether the entry was written or queued.
    ''' </summary>
    Public Function add(ByVal _type As classsyslog.types, ByVal _user As String, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _user, _text)

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True
            add(syslogitem)
            busy = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Logs with a caller-supplied timestamp. The user name still comes from the login state
    ''' through the two-argument constructor.
    ''' </summary>
    Public Function add(ByVal _date As DateTime, ByVal _type As classsyslog.types, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _text)

        syslogitem.datetime = _date ' cannot be done with the constructor as it resets the date (to now)
        syslogitem.datestr = _date.ToString("dd/MM/yy")
        syslogitem.timestr = _date.ToString("HH:mm:ss")

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True
            add(syslogitem)
            busy = False
        End If

        Return True
    End Function

    Public Function add(ByVal _type As classsyslog.types, ByVal _text As String) As Boolean
        Dim syslogitem As New classsyslogitem(_type, _text)

        ' Besides logging, keeps the latest message text on the shared syslog object.
        syslog.text = _text

        If busy Then
            queue.Add(syslogitem)
        Else
            busy = True
            add(syslogitem)
            busy = False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Writes the given entry, then drains the queue from the front until it is empty. Entries
    ''' queued during any of these writes are therefore written before the caller clears busy.
    ''' </summary>
    Private Function add(ByVal syslogitem As classsyslogitem) As Boolean
        perform_add(syslogitem)
        While queue.Count > 0
            perform_add(queue(0))
            queue.RemoveAt(0)
        End While
    End Function

    ''' <summary>
    ''' Opens the database, picks the next key, inserts the row, closes the database, and copies
    ''' error entries into globals.lastloggederror.
    ''' </summary>
    Private Function perform_add(ByVal syslogitem As classsyslogitem) As Boolean
        Dim noofsyslogentries As Long
        Dim lastindex As String = ""

        sqlcommon.DB_Open(SQL_Connection, True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")

        noofsyslogentries = sqlcommon.Count(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>", "syslog", "i", "")
        ' Worked case: a full table holding i = 100..16483 loses row 100, and the branch below
        ' then gives i = 16484. Setting the count to 1 only forces that branch to run.
        If noofsyslogentries = maxevents Then 'syslog table is full
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>", "min(i)", "syslog", "i >= 0", lastindex) 'first index
            noofsyslogentries = Convert.ToInt32(lastindex)
            sqlcommon.Delete(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>", "syslog", "i=" & noofsyslogentries.ToString)
            noofsyslogentries = 1
        End If

        ' An empty table skips this branch and starts at i = 0. Otherwise the new key is one past
        ' the largest, which keeps i consecutive for the offset arithmetic in load.
        If noofsyslogentries > 0 Then
            sqlcommon.Get_Text_Generic(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>", "max(i)", "syslog", "i >= 0", lastindex) 'last index
            noofsyslogentries = Convert.ToInt32(lastindex) + 1
        End If

        ' The values are concatenated into the insert. Username and text pass through
        ' SQL.FormatString, type is written as its byte value, and datetime uses DateTime.ToString
        ' in the current culture's format.
        sqlcommon.Add_To_Table(SQL_Connection, SQL_Command, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>", "syslog", "i,type,datestr,timestr,datetime,username,text", noofsyslogentries.ToString & "," & Convert.ToByte(syslogitem.type).ToString & ",'" & syslogitem.datestr & "','" & syslogitem.timestr & "','" & syslogitem.datetime.ToString & "','" & SQL.FormatString(syslogitem.username) & "','" & SQL.FormatString(syslogitem.text) & "'")

        sqlcommon.DB_Open(SQL_Connection, False, "\SDMemory\ADP600\Databases\syslog.sdf", "")

        ' update last syslog event
        If syslogitem.type = types.LOGENTRY_ERROR Then
            ' Only LOGENTRY_ERROR and its aliases errors and warning reach this record.
            globals.lastloggederror.type = syslogitem.type
            globals.lastloggederror.datestr = syslogitem.datestr
            globals.lastloggederror.timestr = syslogitem.timestr
            globals.lastloggederror.datetime = syslogitem.datetime
            globals.lastloggederror.username = syslogitem.username
            globals.lastloggederror.text = syslogitem.text
        End If
        Return True
    End Function

    ''' <summary>
    ''' Deletes every syslog row, so the next add sees a count of zero and restarts numbering at i =
    ''' 0.
    ''' </summary>
    Public Function clear() As Boolean
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")
        SQL.Delete_All("syslog")
        SQL.DB_Open(False, "", "")
        Return True
    End Function

    ''' <summary>
    ''' filter is the bit mask that wheretext handles, and the default 255 selects types 1 to 8.
    ''' With leaveopen True the syslog handle stays open, so following load calls skip reopening it.
    ''' </summary>
    Public Function count(Optional ByVal filter As Long = 255, Optional ByVal leaveopen As Boolean = False) As Long
        ' keep handle to database open
        If Not (SQL.SQL_Database_Filename = "\SDMemory\ADP600\Databases\syslog.sdf" And SQL.SQL_Connection.State = ConnectionState.Open) Then
            ' Whatever database the shared helper has open is closed before syslog is opened.
            SQL.DB_Open(False, "", "")
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")
        End If

        ' count syslog entries of the desired type
        count = SQL.Count("syslog", "i", wheretext(filter))

        ' close handle to syslog database
        If Not leaveopen Then
            SQL.DB_Open(False, "", "")
        End If
    End Function

    ''' <summary>
    ''' Builds an OR list from the low eight bits, with bit n selecting type n+1: filter 5 (bits 0
    ''' and 2) gives "type=1 OR type=3". Type 0 can never be selected, and a filter with none of
    ''' these bits set returns an empty string.
    ''' </summary>
    Public Function wheretext(ByVal filter As Integer) As String
        Dim first As Boolean
        Dim filterbitno As Integer
        wheretext = ""

        first = True
        For filterbitno = 0 To 7
            If (filter And (2 ^ filterbitno)) Then
                If first Then
                    first = False
                Else
                    wheretext &= " OR "
                End If
                wheretext &= "type=" & (filterbitno + 1).ToString
            End If
        Next
    End Function

    ''' <summary>
    ''' Makes sure a two-column data table exists, then reads the lastbackup row into lastbackup,
    ''' inserting a dashed placeholder row when that row is missing. Returns the result of closing
    ''' the database.
    ''' </summary>
    Public Function load_lastbackup() As Boolean
        If SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>") Then
            Dim tbl(3, 10) As String
            Dim rows As Integer
            Dim columns As Integer = 0
            Dim synced As Boolean

            ' A failed read of the data table is taken to mean the table does not exist yet, so it
            ' is created with lookup and value text columns.
            synced = SQL.Get_Table("data", tbl, rows, columns, "", "*", "")
            If Not synced Then
                synced = SQL.Create_Table("data", "lookup nvarchar(32),value nvarchar(32)")
                SQL.DB_Open(False, "", "")
                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")
            End If

            synced = SQL.Get_Text_Generic("value", "data", "lookup='lastbackup'", lastbackup)
            If Not synced Then
                lastbackup = "--/--/-- --:--:--"
                SQL.Add_To_Table("data", "lookup,value", "'lastbackup','" & lastbackup & "'")
            End If
        End If

        Return (SQL.DB_Open(False, "", ""))
    End Function

    ''' <summary>
    ''' Writes lastbackup into the row that load_lastbackup creates when it is missing; this method
    ''' never inserts that row itself.
    ''' </summary>
    Public Function save_lastbackup() As Boolean
        If SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>") Then
            SQL.Set_Text_Generic("value", "data", "lookup='lastbackup'", "'" & lastbackup & "'")
        End If
        Return (SQL.DB_Open(False, "", ""))
    End Function

    ''' <summary>
    ''' index is a zero-based position counted from the oldest entry. The row read is i = min(i) +
    ''' index, so min 100 and index 5 read i = 105. Returns False, leaving the fields untouched,
    ''' when index is not below the row count.
    ''' </summary>
    Public Function load(ByVal index As Long, Optional ByVal leavedbopen As Boolean = False) As Boolean
        Dim noofsyslogentries As Long
        Dim queryresult As String = ""

        ' Opens syslog only when the shared helper has no database open, so a handle left open by
        ' count(..., True) is reused.
        If SQL.SQL_Database_Filename = "" Then
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")
        End If

        noofsyslogentries = SQL.Count("syslog", "i", "")
        If index < noofsyslogentries Then
            SQL.Get_Text_Generic("min(i)", "syslog", "i >= 0", queryresult) 'first index
            noofsyslogentries = Convert.ToInt32(queryresult)
            noofsyslogentries += index
            SQL.Get_Text_Generic("type,datetime,datestr,timestr,username,text", "syslog", "i=" & noofsyslogentries.ToString, queryresult)

            ' The helper returns the selected columns tab-separated, in the order listed in the
            ' query.
            Dim values() As String = queryresult.Split(vbTab)
            Me.type = CType(Convert.ToInt32(values(0)), types)
            Me.datetime = CDate(values(1))
            Me.datestr = values(2)
            Me.timestr = values(3)
            Me.username = values(4)
            Me.text = values(5)
            load = True
        Else
            load = False
        End If

        If Not leavedbopen Then
            SQL.DB_Open(False, "", "")
        End If
    End Function

    Public Sub close()
        SQL.DB_Open(False, "", "")
    End Sub

    ''' <summary>
    ''' typeindex must be 0 to 7 and uses display numbering, not the enum: 5 is Information, 6
    ''' Security and 7 Unknown. Callers must therefore shift stored types 7 and 8 down, as
    ''' exporttousb does.
    ''' </summary>
    Public Function typetext(ByVal typeindex As Integer, ByVal shorttext As Boolean) As String
        Dim typetext_short() As String = {"", "Calib.", "Config.", "Error", "Power", "Info.", "Security", "Unknown"}
        Dim typetext_long() As String = {"", "Calibration", "Configuration", "Error Message", "Power Status", "Information", "Security", "Unknown"}

        If shorttext Then
            Return typetext_short(typeindex)
        Else
            Return typetext_long(typeindex)
        End If
    End Function

    ''' <summary>
    ''' Writes the rows matching filtering to systemlog.csv, in a time-stamped folder under the
    ''' instrument serial number on the single attached USB disk, and draws progress as it goes.
    ''' sortorder oldestfirst walks upward from the lowest i; any other value walks downward from
    ''' the highest. Returns True only when the file was opened and every write completed without an
    ''' exception.
    ''' </summary>
    Public Function exporttousb(ByRef picprogress As PictureBox, ByRef picboxIcon As PictureBox, Optional ByVal filtering As Integer = 255, Optional ByVal sortorder As Byte = 0) As Boolean
        Dim dirdata As DirectoryInfo
        Dim noofrecs As Long
        Dim success, error_opening_file As Boolean
        Dim recindex, eventindex As Long
        Dim wherecondition As String
        Dim queryresult, usbdiskname As String
        Dim values() As String
        Dim typeindex As Integer
        Dim filestream As System.IO.StreamWriter
        Dim ex_dir, ex_file As Exception

        usbdiskname = ""
        success = False
        error_opening_file = False
        filestream = Nothing
        queryresult = ""
        wherecondition = ""
        eventindex = 0
        typeindex = 0
        recindex = 0
        eventindex = 0
        ' Counted before this method opens the database; this count bounds the loop below.
        noofrecs = syslog.count(filtering)

        picprogress.Visible = True
        drawprogress(picprogress, picboxIcon, lang.names(130))

        ' Export runs only when exactly one USB disk is attached; zero disks and several disks
        ' each show their own message.
        If colourandconnect.usbdisk.noofusbdisks(True) = 1 Then
            If colourandconnect.usbdisk.singleusbdiskname(usbdiskname) Then
                ' path: usbdisk\serialno\Exported System Logs\yyMMdd_HHmmss\systemlog.csv
                dirdata = New DirectoryInfo(usbdiskname & "\" & instrument.serialno & "\Exported System Logs\" & Now.ToString("yyMMdd_HHmmss"))
                If Not dirdata.Exists Then
                    Try
                        dirdata.Create()
                    Catch ex_dir
                        success = False
                    End Try
                End If

                If Not error_opening_file Then
                    SQL.DB_Open(True, "\SDMemory\ADP600\Databases\syslog.sdf", "<SYSLOG_DB_PASSWORD>")

                    ' eventindex starts just outside the key range in the chosen direction, so the
                    ' first search finds the first matching row.
                    If sortorder = classconfig.classrecord.sortorder.oldestfirst Then
                        eventindex = -1
                    Else
                        eventindex = Int64.MaxValue
                    End If

                    Try
                        filestream = New StreamWriter(dirdata.FullName & "\systemlog.csv")
                    Catch ex_file
                        error_opening_file = True
                    End Try

                End If

                If Not error_opening_file Then
                    Try
                        filestream.WriteLine("Index,Date,Time,Type,User,Text")
                    Catch ex_file
                        error_opening_file = True
                    End Try
                End If

                ' Each pass finds the nearest matching key at or beyond eventindex, writes that
                ' row, and steps one past it, skipping rows of other types. Example, oldest first
                ' with filter 4 (type 3) over rows i = 10 error, 11 info, 12 error: starting at -1
                ' finds 10, then starting at 11 finds 12.
                While recindex < noofrecs And Not error_opening_file
                    drawprogress(picprogress, picboxIcon, lang.names(303) & (recindex + 1).ToString & lang.names(88) & noofrecs.ToString)

                    If sortorder = classconfig.classrecord.sortorder.oldestfirst Then
                        wherecondition = "(" & syslog.wheretext(filtering) & ") and i >= " & eventindex.ToString
                        SQL.Get_Text_Generic("min(i)", "syslog", wherecondition, queryresult) 'next index
                    Else
                        wherecondition = "(" & syslog.wheretext(filtering) & ") and i <= " & eventindex.ToString
                        SQL.Get_Text_Generic("max(i)", "syslog", wherecondition, queryresult) 'previous index
                    End If

                    eventindex = Convert.ToInt32(queryresult)

                    SQL.Get_Text_Generic("datestr,timestr,type,username,text", "syslog", "i=" & eventindex.ToString, queryresult)

                    values = queryresult.Split(vbTab)
                    ' Maps stored types to typetext numbering: 5 and 6 print as an empty type,
                    ' while 7 and 8 become 5 and 6.
                    typeindex = Convert.ToInt16(values(2))
                    If typeindex = 5 Or typeindex = 6 Then
                        typeindex = 0
                    ElseIf typeindex = 7 Or typeindex = 8 Then
                        typeindex -= 2
                    End If
                    values(2) = syslog.typetext(typeindex, True)

                    Try
                        ' The first column is the export's own counter from 0, not the key i. User
                        ' and text are wrapped in double quotes, and degree signs in the text
                        ' become apostrophes.
                        filestream.WriteLine(recindex.ToString & "," & values(0) & "," & values(1) & "," & values(2) & ",""" & values(3) & """,""" & values(4).Replace("°", "'") & """")
                    Catch ex_file
                        error_opening_file = True
                    End Try

                    recindex += 1
                    If sortorder = classconfig.classrecord.sortorder.oldestfirst Then
                        eventindex += 1
                    Else
                        eventindex -= 1
                    End If
                End While

                ' The export's handle is closed first; the log entry added below is written
                ' through perform_add's own connection.
                SQL.DB_Open(False, "", "")

                Try
                    filestream.Close()

                    syslog.add(classsyslog.types.LOGENTRY_INFO, "System log exported to USB (" & dirdata.FullName & ")")
                Catch ex_file
                    error_opening_file = True
                End Try

                ' success is set here even after a write error; the error_opening_file check below
                ' turns it back to False.
                success = True
            Else
                error_opening_file = True
            End If

        ElseIf colourandconnect.usbdisk.noofusbdisks(True) = 0 Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), "", 1, False, False, False)
        Else
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), "", 1, False, False, False)
        End If

        If error_opening_file Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", globalicons.stop, False, False, False)
            success = False
        End If

        picprogress.Visible = False

        Return success
    End Function

End Class
