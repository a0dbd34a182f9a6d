Imports System.IO
Imports System.Threading

''' <summary>
''' Settings, saved results, the system log and the USB memory backup, through the program's own
''' classes and its databases.
''' </summary>
Public Class DataTests
    ''' <summary>
    ''' The values are saved, then overwritten in memory with different ones before the reload, so
    ''' the assertions pass only if loadfromdatabase brings back what save wrote and not what the
    ''' object still held.
    ''' </summary>
    <Fact>
    Public Sub RecordingSettingSurvivesReload()
        StartProgram()
        config.record.mode = classconfig.classrecord.resultstoragetype.printersaved_results
        config.record.printeripaddress = Net.IPAddress.Parse("127.0.0.2")
        Assert.True(config.record.save())
        config.record.mode = classconfig.classrecord.resultstoragetype.turnedoff
        config.record.printeripaddress = Net.IPAddress.Loopback
        config.loadfromdatabase()
        ' The mode is compared as a Byte, the type the field holds after the reload.
        Assert.Equal(CByte(classconfig.classrecord.resultstoragetype.printersaved_results), config.record.mode)
        Assert.Equal("127.0.0.2", config.record.printeripaddress.ToString)
    End Sub

    ''' <summary>
    ''' The new row is loaded by the count taken before the save, so the test expects zero-based
    ''' positions with the newest result last.
    ''' </summary>
    <Fact>
    Public Sub SavedResultSurvivesReload()
        measure(21.5)
        Dim before As Long = result.noofsavedresults()
        result.batch = "B-7"
        result.savetodatabase()
        Assert.Equal(before + 1, result.noofsavedresults())
        Dim loaded As New classresult
        loaded.loadfromdatabase(before, True)
        Assert.Equal("B-7", loaded.batch)
        ' The reading is compared to 4 decimals only, so a value rounded in storage still matches.
        Assert.Equal(result.average.reading, loaded.average.reading, 4)
        Assert.Equal(result.method.scans, loaded.method.scans)
        Assert.Equal(result.source.Count, loaded.source.Count)
        Assert.Equal(result.method.name, loaded.method.name)
    End Sub

    <Fact>
    Public Sub SystemLogCountsPagesAndFiltersByType()
        StartProgram()
        ' The counts are taken first so the assertions hold whatever the shared log already
        ' contains.
        Dim all As Long = syslog.count(), errors As Long = syslog.count(4), calibrationorerrors As Long = syslog.count(5)
        syslog.add(classsyslog.types.calibration, "first")
        syslog.add(classsyslog.types.errors, "second")
        syslog.add(classsyslog.types.config, "third")
        syslog.add(classsyslog.types.errors, "fourth")
        Assert.Equal(all + 4, syslog.count())
        ' Bit n of the filter selects type n+1: 4 is errors only, 5 calibration and errors.
        Assert.Equal(errors + 2, syslog.count(4))
        ' Of the four entries added, one is calibration and two are errors, so filter 5 grows by
        ' 3; the config entry is left out.
        Assert.Equal(calibrationorerrors + 3, syslog.count(5))
        ' 5 is binary 101, so bits 0 and 2 select types 1 and 3, joined with OR.
        Assert.Equal("type=1 OR type=3", syslog.wheretext(5))
        ' Entries page from the oldest: the last four positions hold the entries just written.
        Assert.True(syslog.load(all))
        Assert.Equal("first", syslog.text)
        Assert.True(syslog.load(all + 3))
        Assert.Equal("fourth", syslog.text)
        ' One past the last position there is no entry to load.
        Assert.False(syslog.load(all + 4))
    End Sub

    <Fact>
    Public Sub MemoryBackupOnUsbFolderIsRestored()
        StartProgram()
        ' A fresh folder name for each run keeps backups from earlier runs off the disk.
        Dim disk As String = Path.Combine(Path.GetTempPath(), "adp600-usb-" & Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("ADP600_USBDISK", disk)
        Try
            ' The folder does not exist yet, so no disk is found and a backup has nowhere to go.
            Assert.Equal(0, usbdisk.noofusbdisks(True))
            Assert.False(usbdisk.backupmemory("nodisk"))
            Directory.CreateDirectory(disk)
            ' The recurrence is 1 when the backup is taken and 0 afterwards, so reading 1 after
            ' the restore proves the value came from the backup.
            config.read.recurrence = 1
            config.read.save()
            Assert.True(usbdisk.backupmemory("before"))
            Assert.NotEqual("--/--/-- --:--:--", syslog.lastbackup)
            config.read.recurrence = 0
            config.read.save()

            ' The only instrument folder on the disk is expected to be named after this
            ' instrument's serial number.
            Dim folders() As String = usbdisk.restoreoptionsinstr()
            Assert.Equal(New String() {instrument.serialno}, folders)
            Dim backups() As String = Nothing
            Assert.True(usbdisk.restoreoptionsbackup(folders(0), backups))
            Assert.Contains("before", backups)
            Dim folder As String = disk & "\" & folders(0) & "\Backups\before\"
            Assert.True(usbdisk.clonefoldercompatible(folder, True))
            ' The disk root is not a backup folder, so it must be refused.
            Assert.False(usbdisk.clonefoldercompatible(disk, True))
            Assert.True(usbdisk.restorefromfolder(folder))
            config.loadfromdatabase()
            Assert.Equal(CByte(1), config.read.recurrence)
        Finally
            ' Cleanup resets the recurrence, the disk setting and the folder even when an
            ' assertion failed, so later tests start from the usual state.
            config.read.recurrence = 0
            config.read.save()
            Environment.SetEnvironmentVariable("ADP600_USBDISK", Nothing)
            If Directory.Exists(disk) Then Directory.Delete(disk, True)
        End Try
    End Sub
    ''' <summary>The saved results list under each filter: none, date, user, date and user.</summary>
    <Fact>
    Public Sub SavedResultsListGivesEachFilterCaseItsOwnRows()
        measure(2.5)
        ' The measurement comes first, then every saved result is cleared, so the list holds only
        ' the three rows saved below.
        result.clearall()
        For Each row() As String In {New String() {"alice", "01/02/25"}, New String() {"bob", "01/02/25"}, New String() {"alice", "03/04/25"}}
            result.user = row(0)
            result.average.vdate = row(1)
            result.savetodatabase()
        Next
        Dim list As New frmMenuDataSaved
        list.Show()
        Try
            ' The private filter fields are set by reflection, the list is rebuilt, and its rows
            ' are returned as "user@date" from subitems 3 and 0, in list order.
            Dim shown = Function(filterdate As String, filteruser As String) As String
                            For Each field As String In {"filterdate", "filteruser"}
                                GetType(frmMenuDataSaved).GetField(field, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(list, If(field = "filterdate", filterdate, filteruser))
                            Next
                            list.populateresultlist()
                            Return String.Join(" ", list.listviewResults.Items.Cast(Of ListViewItem).Select(Function(r) r.SubItems(3).Text & "@" & r.SubItems(0).Text))
                        End Function
            ' With no filter all three rows show, newest first, the reverse of the save order.
            Assert.Equal("alice@03/04/25 bob@01/02/25 alice@01/02/25", shown("", ""))
            Assert.Equal("bob@01/02/25 alice@01/02/25", shown("01/02/25", ""))
            Assert.Equal("alice@03/04/25 alice@01/02/25", shown("", "alice"))
            Assert.Equal("alice@01/02/25", shown("01/02/25", "alice"))
        Finally
            list.Close()
        End Try
    End Sub

    ''' <summary>Clear results right after the system log was read with its database kept open.</summary>
    <Fact>
    Public Sub ResultsClearedWhileAnotherDatabaseIsOpen()
        measure(4.5)
        result.savetodatabase()
        ' The system log is read with its database left open before the results are cleared.
        Assert.True(syslog.load(0, True))
        result.clearall()
        Assert.Equal(0L, result.noofsavedresults())
    End Sub

    ''' <summary>Threads opening a database that is not there yet all find it with its tables.</summary>
    <Fact>
    Public Sub NewDatabaseIsNeverSeenWithoutItsTables()
        StartProgram()
        Dim file As String = dbPath & "results.sdf"
        ' The race is repeated over five rounds, each starting with the results file deleted.
        For round As Integer = 1 To 5
            SQL.DB_Open(False, "", "")
            ' The backslashes become slashes so the file is found where the path separator is "/".
            IO.File.Delete(file.Replace("\", "/"))
            ' The gate holds every thread until all 16 are started, so they open the missing
            ' database at about the same time.
            Dim gate As New ManualResetEvent(False), counts(15) As Long
            Dim threads As Thread() = Enumerable.Range(0, 16).Select(Function(n) New Thread(Sub()
                                                                                                   gate.WaitOne()
                                                                                                   ' A count of 0 from each thread means each found the
                                                                                                   ' results table already there and empty, not
                                                                                                   ' missing.
                                                                                                   counts(n) = sqlcommon.Count(SQL.sqlconnect(file), Nothing, file, "", "results", "i", "")
                                                                                               End Sub)).ToArray
            For Each t As Thread In threads : t.Start() : Next
            gate.Set()
            For Each t As Thread In threads : t.Join() : Next
            Assert.All(counts, Sub(c) Assert.Equal(0L, c))
        Next
    End Sub

    ''' <summary>Down to the last system log event and back up: one row selected, the right one.</summary>
    <Fact>
    Public Sub SystemLogListScrollsWithOneSelectedRow()
        StartProgram()
        ' 255 sets every filter bit, so events of each type are listed.
        config.record.syslogfilter = 255
        config.record.syslogorder = classconfig.classrecord.sortorder.oldestfirst
        For n As Integer = 1 To 30
            syslog.add(classsyslog.types.config, "scroll " & n.ToString)
        Next
        ' With the oldest first, the newest event sits at count - 1, reached from the first row by
        ' that many Down presses.
        Dim last As Integer = CInt(syslog.count()) - 1
        Dim list As New keyedsyslog
        list.Show()
        Try
            For n As Integer = 1 To last
                list.press(Keys.Down)
            Next
            Assert.Equal(1, list.listviewEvents.SelectedItems.Count)
            ' Column 4 holds the event text; "scroll 30" was written last, so under oldest-first
            ' order it is the last row.
            Assert.Equal("scroll 30", list.listviewEvents.SelectedItems(0).SubItems(4).Text)
            For n As Integer = 1 To last
                list.press(Keys.Up)
            Next
            Assert.Equal(1, list.listviewEvents.SelectedItems.Count)
            ' Going back up the same number of presses returns to position 0, whose text must
            ' match the selected row.
            Assert.True(syslog.load(0))
            Assert.Equal(syslog.text, list.listviewEvents.SelectedItems(0).SubItems(4).Text)
        Finally
            list.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The subclass exposes the form's protected OnKeyUp so the test can press keys without a
    ''' keyboard.
    ''' </summary>
    Private Class keyedsyslog
        Inherits frmMenuDataSyslog
        Public Sub press(ByVal key As Keys)
            OnKeyUp(New KeyEventArgs(key))
        End Sub
    End Class
End Class
