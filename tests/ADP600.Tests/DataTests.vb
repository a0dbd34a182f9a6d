Imports System.IO

''' <summary>
''' Settings, saved results, the system log and the USB memory backup, through the program's own
''' classes and its databases.
''' </summary>
Public Class DataTests
    <Fact>
    Public Sub RecordingSettingSurvivesReload()
        StartProgram()
        config.record.mode = classconfig.classrecord.resultstoragetype.printersaved_results
        config.record.printeripaddress = Net.IPAddress.Parse("127.0.0.2")
        Assert.True(config.record.save())
        config.record.mode = classconfig.classrecord.resultstoragetype.turnedoff
        config.record.printeripaddress = Net.IPAddress.Loopback
        config.loadfromdatabase()
        Assert.Equal(CByte(classconfig.classrecord.resultstoragetype.printersaved_results), config.record.mode)
        Assert.Equal("127.0.0.2", config.record.printeripaddress.ToString)
    End Sub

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
        Assert.Equal(result.average.reading, loaded.average.reading, 4)
        Assert.Equal(result.method.scans, loaded.method.scans)
        Assert.Equal(result.source.Count, loaded.source.Count)
        Assert.Equal(result.method.name, loaded.method.name)
    End Sub

    <Fact>
    Public Sub SystemLogCountsPagesAndFiltersByType()
        StartProgram()
        Dim all As Long = syslog.count(), errors As Long = syslog.count(4), calibrationorerrors As Long = syslog.count(5)
        syslog.add(classsyslog.types.calibration, "first")
        syslog.add(classsyslog.types.errors, "second")
        syslog.add(classsyslog.types.config, "third")
        syslog.add(classsyslog.types.errors, "fourth")
        Assert.Equal(all + 4, syslog.count())
        ' Bit n of the filter selects type n+1: 4 is errors only, 5 calibration and errors.
        Assert.Equal(errors + 2, syslog.count(4))
        Assert.Equal(calibrationorerrors + 3, syslog.count(5))
        Assert.Equal("type=1 OR type=3", syslog.wheretext(5))
        ' Entries page from the oldest: the last four positions hold the entries just written.
        Assert.True(syslog.load(all))
        Assert.Equal("first", syslog.text)
        Assert.True(syslog.load(all + 3))
        Assert.Equal("fourth", syslog.text)
        Assert.False(syslog.load(all + 4))
    End Sub

    <Fact>
    Public Sub MemoryBackupOnUsbFolderIsRestored()
        StartProgram()
        Dim disk As String = Path.Combine(Path.GetTempPath(), "adp600-usb-" & Guid.NewGuid.ToString("N"))
        Environment.SetEnvironmentVariable("ADP600_USBDISK", disk)
        Try
            Assert.Equal(0, usbdisk.noofusbdisks(True))
            Assert.False(usbdisk.backupmemory("nodisk"))
            Directory.CreateDirectory(disk)
            config.read.recurrence = 1
            config.read.save()
            Assert.True(usbdisk.backupmemory("before"))
            Assert.NotEqual("--/--/-- --:--:--", syslog.lastbackup)
            config.read.recurrence = 0
            config.read.save()

            Dim folders() As String = usbdisk.restoreoptionsinstr()
            Assert.Equal(New String() {instrument.serialno}, folders)
            Dim backups() As String = Nothing
            Assert.True(usbdisk.restoreoptionsbackup(folders(0), backups))
            Assert.Contains("before", backups)
            Dim folder As String = disk & "\" & folders(0) & "\Backups\before\"
            Assert.True(usbdisk.clonefoldercompatible(folder, True))
            Assert.False(usbdisk.clonefoldercompatible(disk, True))
            Assert.True(usbdisk.restorefromfolder(folder))
            config.loadfromdatabase()
            Assert.Equal(CByte(1), config.read.recurrence)
        Finally
            config.read.recurrence = 0
            config.read.save()
            Environment.SetEnvironmentVariable("ADP600_USBDISK", Nothing)
            If Directory.Exists(disk) Then Directory.Delete(disk, True)
        End Try
    End Sub
End Class
