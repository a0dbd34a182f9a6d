Public Class StartTests
    <Fact>
    Public Sub LoaderOnFreshDataFolderLoadsUsersMethodsAndConfig()
        StartProgram()
        Assert.True(IO.File.Exists("/SDMemory/ADP600/Databases/CONFIG.SDF"))
        Assert.True(users.member.Count >= 5)
        Assert.Equal("normal", methods.items(METHOD_NORMAL).name)
        Assert.Equal("span", methods.items(METHOD_SPAN).name)
        Assert.Equal("english", lang.loaded)
        Assert.True(syslog.count > 0)
    End Sub
End Class
