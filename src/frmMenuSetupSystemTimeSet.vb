''' <summary>
''' System > Date/time > Set: the new date and time, field by field (arrows step, a touch types the
''' number), then Set writes the system clock and the board's real-time clock as the summertime
''' change in frmMenuSetupSystemTime does, logs it and closes.
''' </summary>
Public Class frmMenuSetupSystemTimeSet
    Inherits frm_UIMenuTemplate

    Dim newtime As DateTime

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then newtime = Now.AddSeconds(-Now.Second)
        menus.title = lang.names(38)
        menus.item(0).setup(lang.names(762), classmenu.menuflags.value Or classmenu.menuflags.showoptions, newtime.Day.ToString, 0)
        menus.item(1).setup(lang.names(763), classmenu.menuflags.value Or classmenu.menuflags.showoptions, newtime.Month.ToString, 0)
        menus.item(2).setup(lang.names(764), classmenu.menuflags.value Or classmenu.menuflags.showoptions, newtime.Year.ToString, 0)
        menus.item(3).setup(lang.names(765), classmenu.menuflags.value Or classmenu.menuflags.showoptions, newtime.Hour.ToString("00"), 0)
        menus.item(4).setup(lang.names(766), classmenu.menuflags.value Or classmenu.menuflags.showoptions, newtime.Minute.ToString("00"), 0)
        menus.item(5).setup(lang.names(767), classmenu.menuflags.value, newtime.ToString(config.datetime.currentdateformat & " HH:mm"), 0)
        menus.count = 6
        globalheadericon = globalicons.settings
    End Sub

    ''' <summary>Field 0-4 (day, month, year, hour, minute) of the row name, or -1.</summary>
    Private Function field(ByVal name As String) As Integer
        For i As Integer = 0 To 4
            If name = lang.names(762 + i) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>The fields day, month, year, hour and minute of the new time.</summary>
    Private Function parts() As Integer()
        Return New Integer() {newtime.Day, newtime.Month, newtime.Year, newtime.Hour, newtime.Minute}
    End Function

    ''' <summary>Puts v into field f, keeping the day within the month.</summary>
    Private Sub setfield(ByVal f As Integer, ByVal v As Integer)
        Dim d() As Integer = parts()
        d(f) = v
        d(2) = Math.Min(Math.Max(d(2), 2000), 2099)
        d(1) = (d(1) + 11) Mod 12 + 1
        ' Stepping the day wraps round the month; a typed day or a shorter month is kept within it.
        Dim days As Integer = DateTime.DaysInMonth(d(2), d(1))
        If d(0) < 1 Then d(0) = days
        If d(0) > days Then d(0) = If(f = 0 And menus.action <> classmenu.menuaction.selected, 1, days)
        d(3) = (d(3) + 24) Mod 24
        d(4) = (d(4) + 60) Mod 60
        newtime = New DateTime(d(2), d(1), d(0), d(3), d(4), 0)
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        Dim f As Integer = field(name)
        If f >= 0 Then setfield(f, parts()(f) + If(menus.action = classmenu.menuaction.left, -1, 1))
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Dim f As Integer = field(name)
        If f >= 0 Then
            Dim mins() As Integer = {1, 1, 2000, 0, 0}
            Dim maxs() As Integer = {31, 12, 2099, 23, 59}
            Dim v As Double = parts()(f)
            numin.showdialoglimitedrange(lang.names(38), name, v, 128, "", False, False, False, mins(f), maxs(f))
            If numin.action = classnumin.actionresults.entered Then setfield(f, CInt(v))
        ElseIf name = lang.names(767) Then
            setclock()
        End If
    End Sub

    Private Sub setclock()
        Dim clockset As Boolean
        Dim st As Declare_TX53_RFM340_DLL.SYSTEMTIME
        st.Day = newtime.Day
        st.Month = newtime.Month
        st.Year = newtime.Year
        st.Hour = newtime.Hour
        st.Minute = newtime.Minute
        st.Second = 0
        st.Milliseconds = 0
        ' The login time moves with the clock, so the automatic logout keeps its interval.
        If users.timeloggedin <> Nothing Then users.timeloggedin = users.timeloggedin.Add(newtime - Now)
        Try
            clockset = (Declare_TX53_RFM340_DLL.SetSystemTime(st) <> 0)
            If clockset Then
                clockset = Declare_TX53_RFM340_DLL.RTC_Write(st)
                clockset = Declare_TX53_RFM340_DLL.RTC_Read(st)
                clockset = (Declare_TX53_RFM340_DLL.GetSystemTime(st) <> 0)
            End If
        Catch
            clockset = False
        End Try
        If clockset Then
            syslog.add(classsyslog.types.system, "Date and time set to " & newtime.ToString(config.datetime.currentdateformat & " HH:mm") & ".")
            frmBlankScreen.timerDrawInfoHeader_Tick(Nothing, Nothing)
            menus.action = classmenu.menuaction.quit
        Else
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(19, 1), "", classmsgpopup.icontype.warning)
        End If
    End Sub
End Class
