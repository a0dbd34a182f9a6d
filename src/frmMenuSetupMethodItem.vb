''' <summary>
''' The method editor. It edits the global methodtoedit in place; the caller compares it with the
''' stored method and saves it. Page 0 holds the reading settings; the other pages open as new
''' instances of this form from its rows: 1 more settings, 2 stability, 3 limits, 4 the equation
''' constants of the scale, 5 the sample (tube length, multiplier, range, comment).
''' </summary>
Public Class frmMenuSetupMethodItem
    Inherits frm_UIMenuTemplate

    ''' <summary>0 reading configuration (methods off), 1 from the Setup method list (the name can be
    ''' changed), 2 opened by holding a button on the display.</summary>
    Public titletype As Integer
    Public allowdelete As Boolean
    ''' <summary>Shows the row to the further pages; Setup leaves it as it is, the display sets it.</summary>
    Public allowadvanced As Boolean = True
    ''' <summary>True while the button that opened the editor may still be held down.</summary>
    Public buttonheld As Boolean
    ''' <summary>Set when the operator confirmed Delete; the caller removes the method.</summary>
    Public deletemethod As Boolean
    Public page As Integer
    Dim openedat As DateTime
    ''' <summary>The name stored for the method, which a rename here does not change until saved.</summary>
    Dim openedname As String

    Private Sub addrow(ByVal name As String, ByVal flags As Integer, ByVal value As String)
        menus.item(menus.count).setup(name, flags, value, 0)
        menus.count += 1
    End Sub

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        Dim m As classmethods.classmethod = methodtoedit
        If init Then openedat = Now : openedname = m.name
        menus.count = 0
        Select Case page
            Case 0
                menus.title = If(titletype = 0, lang.dialogs(156), lang.names(138) & " " & m.name)
                If titletype = 1 And allowdelete Then addrow(lang.names(741), classmenu.menuflags.value, m.name)
                addrow(lang.names(29), classmenu.menuflags.value, m.scale)
                addrow(lang.names(51), classmenu.menuflags.value, m.tc)
                addrow(lang.names(52), classmenu.menuflags.value, m.settemp.ToString(m.resoltempstring) & " °C")
                addrow(lang.names(234), classmenu.menuflags.value, m.wavelength.ToString & " nm")
                If allowadvanced Then addrow(lang.names(742), 0, "")
                If allowdelete Then addrow(lang.names(743), 0, "")
            Case 1
                menus.title = lang.names(742)
                addrow(lang.names(235), classmenu.menuflags.value Or classmenu.menuflags.showoptions, m.scans.ToString)
                addrow(lang.names(744), classmenu.menuflags.value Or classmenu.menuflags.showoptions, m.resol.ToString)
                addrow(lang.names(745), classmenu.menuflags.value Or classmenu.menuflags.showoptions, If(m.resoltemp = 0, "0.1", "0.01") & " °C")
                addrow(lang.names(746), classmenu.menuflags.value, lang.values(222 + m.stability.mode))
                addrow(lang.names(747), classmenu.menuflags.value, If(m.limits.items.Count = 0, lang.values(2), m.limits.items.Count.ToString))
                addrow(lang.names(748), If(constants().Length = 0, classmenu.menuflags.disabled, 0), "")
                addrow(lang.names(760), 0, "")
            Case 2
                menus.title = lang.names(746)
                addrow(lang.names(749), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(222 + m.stability.mode))
                If m.stability.mode = classmethods.classmethod.classstability.STABDELAY Then addrow(lang.names(750), classmenu.menuflags.value, m.stability.value.ToString & " s")
                If m.stability.mode = classmethods.classmethod.classstability.STABTEMP Then
                    addrow(lang.names(751), classmenu.menuflags.value, m.stability.value.ToString("0.00") & " °C")
                    addrow(lang.names(752), classmenu.menuflags.value Or classmenu.menuflags.showoptions, m.stability.noof.ToString & " s")
                End If
            Case 3
                menus.title = lang.names(747)
                For p As Integer = 0 To 2
                    Dim l As classmethods.classmethod.classlimits.classlimititem = findlimit(p)
                    addrow(lang.names(753 + p), classmenu.menuflags.value Or classmenu.menuflags.showoptions, If(l Is Nothing, lang.values(2), l.lower.ToString & " - " & l.upper.ToString))
                Next
            Case 4
                menus.title = lang.names(748)
                For Each c As Double() In constants()
                    addrow(lang.names(CInt(c(1))).TrimEnd(":"c), classmenu.menuflags.value, m.eqconsts(CInt(c(0))).ToString("0.0000"))
                Next
            Case 5
                menus.title = lang.names(760)
                addrow(lang.names(756), classmenu.menuflags.value, m.tubelength.ToString("0.000") & " dm")
                addrow(lang.names(757), classmenu.menuflags.value, m.multi.ToString("0.000"))
                addrow(lang.names(758), classmenu.menuflags.value Or classmenu.menuflags.showoptions, If(m.range = 3, lang.values(225), lang.values(90 + m.range)))
                addrow(lang.names(759), classmenu.menuflags.value, m.comment)
        End Select
        globalheadericon = globalicons.settings
    End Sub

    ''' <summary>
    ''' The constants that the scale's equation asks for at each reading, as the display asks for
    ''' them: {index in eqconsts, lang.names caption, min, max}. The method holds their defaults.
    ''' </summary>
    Private Function constants() As Double()()
        Select Case methodtoedit.scaleequation
            Case 102 : Return New Double()() {New Double() {3, 191, 0.0001, 1500}}
            Case 107 : Return New Double()() {New Double() {3, 191, 0.0001, 1500}, New Double() {4, 309, 0, 99.9999}}
            Case 103 : Return New Double()() {New Double() {2, 193, -36000, 36000}}
            Case 104 : Return New Double()() {New Double() {3, 188, 0.01, 100}}
            Case 105, 106 : Return New Double()() {New Double() {3, 184, 0.0001, 1500}}
        End Select
        Return New Double()() {}
    End Function

    Private Function findlimit(ByVal p As Integer) As classmethods.classmethod.classlimits.classlimititem
        For Each l As classmethods.classmethod.classlimits.classlimititem In methodtoedit.limits.items
            If l.parameter = p Then Return l
        Next
        Return Nothing
    End Function

    ''' <summary>Types a number into v; True when one was entered.</summary>
    Private Function entervalue(ByVal caption As String, ByRef v As Double, ByVal min As Double, ByVal max As Double) As Boolean
        numin.showdialoglimitedrange(menus.title, caption, v, 128, "", True, False, min < 0, min, max)
        Return numin.action = classnumin.actionresults.entered
    End Function

    Private Sub openpage(ByVal p As Integer)
        Using f As New frmMenuSetupMethodItem
            f.page = p
            f.ShowDialog()
        End Using
        ' Quit there leaves this page open; Home (quittomeasurementdisplay) closes it as well.
        menus.action = classmenu.menuaction.none
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Dim m As classmethods.classmethod = methodtoedit
        ' The release of the button held on the display, landing on a row, is not a choice.
        If buttonheld And (Now - openedat).TotalMilliseconds < 1000 Then Exit Sub
        Select Case name
            Case lang.names(741)
                frmMenuSetup.requestProfileName(m, 1, methods.findindex(openedname))
            Case lang.names(29) : selectscale()
            Case lang.names(51) : selecttc()
            Case lang.names(52) : selectsettemp()
            Case lang.names(234) : selectfilter()
            Case lang.names(235) : selectscans()
            Case lang.names(742) : openpage(1)
            Case lang.names(746) : openpage(2)
            Case lang.names(747) : openpage(3)
            Case lang.names(748) : openpage(4)
            Case lang.names(760) : openpage(5)
            Case lang.names(743)
                If msgpopup.showdialog(lang.dialogs(9), lang.dialogs(720) & vbCrLf & m.name, lang.keyrefsmuli(18, 19), globalicons.warning) = 1 Then
                    deletemethod = True
                    m.name = openedname
                    menus.action = classmenu.menuaction.quit
                End If
            Case lang.names(749)
                alist.autolist(m.stability.mode, name, 222, 3)
            Case lang.names(750)
                entervalue(name, m.stability.value, 1, 600)
            Case lang.names(751)
                entervalue(name, m.stability.value, 0.01, 5)
            Case lang.names(752)
                entervalue(name, m.stability.noof, 1, 255)
            Case lang.names(753), lang.names(754), lang.names(755)
                Dim p As Integer = Array.IndexOf(New String() {lang.names(753), lang.names(754), lang.names(755)}, name)
                Dim l As classmethods.classmethod.classlimits.classlimititem = findlimit(p)
                Dim lo As Double = If(l Is Nothing, 0, l.lower)
                Dim hi As Double = If(l Is Nothing, 0, l.upper)
                If entervalue(lang.dialogs(725), lo, -99999, 99999) AndAlso entervalue(lang.dialogs(726), hi, lo, 99999) Then
                    If l Is Nothing Then
                        l = New classmethods.classmethod.classlimits.classlimititem
                        l.parameter = p
                        m.limits.items.Add(l)
                    End If
                    l.lower = lo
                    l.upper = hi
                End If
            Case lang.names(756)
                entervalue(name, m.tubelength, 0.001, 10)
            Case lang.names(757)
                entervalue(name, m.multi, 0.001, 1000)
            Case lang.names(759)
                alphain.title = menus.title
                alphain.caption = name & ":"
                alphain.text = m.comment
                alphain.maxtextlen = 40
                alphain.allowcase = True
                alphain.showdialog()
                alphain.allowcase = False
                If alphain.action = classalphain.alphainaction.enter Then m.comment = alphain.text
            Case Else
                If page = 4 Then
                    For Each c As Double() In constants()
                        If name = lang.names(CInt(c(1))).TrimEnd(":"c) Then entervalue(name, m.eqconsts(CInt(c(0))), c(2), c(3))
                    Next
                Else
                    MenuLeftRight(name)
                End If
        End Select
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        Dim m As classmethods.classmethod = methodtoedit
        Dim a As classmenu.menuaction = menus.action
        Select Case name
            Case lang.names(235) : menus.incrementsetting(m.scans, 1, 10, 1, a)
            Case lang.names(744) : menus.incrementsetting(m.resol, 0, instrument.maxresol, 1, a)
            Case lang.names(745) : m.resoltemp = If(m.resoltemp = 0, 1, 0)
            Case lang.names(749) : menus.incrementsetting(m.stability.mode, 0, 2, 1, a)
            Case lang.names(752) : menus.incrementsetting(m.stability.noof, 1, 255, 1, a)
            Case lang.names(758) : menus.incrementsetting(m.range, 0, 3, 1, a)
            Case lang.names(753), lang.names(754), lang.names(755)
                ' The arrows switch a limit off; a limit that is off is typed in.
                Dim l As classmethods.classmethod.classlimits.classlimititem = findlimit(Array.IndexOf(New String() {lang.names(753), lang.names(754), lang.names(755)}, name))
                If l Is Nothing Then
                    menus.action = classmenu.menuaction.selected
                    MenuSelected(name)
                Else
                    m.limits.items.Remove(l)
                End If
        End Select
    End Sub
End Class
