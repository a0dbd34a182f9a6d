''' <summary>The English language data read through structlang, as the loader and the popups use it.</summary>
Public Class LanguageTests
    <Fact>
    Public Sub EnglishLoadsTitlesPopupLinesAndKeyCaptions()
        Dim l As New structlang
        l.loadavailable(False)
        Assert.Contains("ENGLISH", l.available)
        Assert.True(l.loadlanguage("ENGLISH"))
        Assert.Equal("english", l.loaded)
        Assert.Equal("Main menu", l.titles(1))
        ' The switch-off question: dialogs 31 and 32 as two lines of one popup.
        Assert.Equal("Switch the instrument off?" & vbCrLf & "A reading in progress is cancelled.", l.dialogsnext(31))
        ' A key row as frm_UIPopupMessage splits it, in both calling forms.
        Assert.Equal("Yes,No", l.keyrefsmuli(18, 19))
        Assert.Equal(l.keyrefsmuli(18, 19), l.keyrefsmuli(New Integer() {18, 19}))
        Assert.Equal(l.dialogs(140) & vbCrLf & l.dialogs(139), l.dialogsmulti(New Integer() {140, 139}))
    End Sub

    <Fact>
    Public Sub UnknownLanguageKeepsTextsAndMissingIndexShows()
        Dim l As New structlang
        Assert.True(l.loadlanguage("english"))
        Assert.False(l.loadlanguage("KLINGON"))
        Assert.Equal("english", l.loaded)
        Assert.Equal("Main menu", l.titles(1))
        Assert.Equal("?names.9999", l.names(9999))
    End Sub
End Class
