''' <summary>
''' Checks that StartProgram's single run of the power-up loader on an empty data folder creates the
''' settings database, users, default methods, English language and instrument serial, and logs
''' power-on.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoaderOnFreshDataFolderLoadsUsersMethodsAndConfig()
        StartProgram()
        Assert.True(IO.File.Exists("/SDMemory/ADP600/Databases/CONFIG.SDF"))
        Assert.True(users.member.Count >= 5)
        Assert.Equal("normal", methods.items(METHOD_NORMAL).name)
        Assert.Equal("span", methods.items(METHOD_SPAN).name)
        Assert.Equal("english", lang.loaded)
        Assert.StartsWith(instrSerNoPrefix, instrument.serialno)
        Assert.Equal(1, instrument.cfrenabled)
        ' The loader's last entry, with the type the filter shows as Power.
        Assert.True(syslog.count(8) > 0)
        Dim found As Boolean = False
        ' The log is read entry by entry: load fills syslog.text for that index.
        For i As Long = 0 To syslog.count() - 1
            syslog.load(i)
            If syslog.text = "Instrument powered ON." Then found = True
        Next
        Assert.True(found)
    End Sub
End Class
