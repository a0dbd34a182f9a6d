Imports System.IO

' Stand-in for the board support DLL of the instrument's processor board and the OS calls beside
' it: the system clock and the battery-backed RTC (kept here as offsets from this machine's clock,
' which the stand-in does not change), the keypad build key, the NTLM account call, and the USB
' printer, whose output is appended to a file (the setting ADP600_USBPRINTER, else
' \SDMemory\ADP600\usbprinter.txt).
Public Module Declare_TX53_RFM340_DLL
    Public Structure SYSTEMTIME
        Public Year As Short
        Public Month As Short
        Public DayOfWeek As Short
        Public Day As Short
        Public Hour As Short
        Public Minute As Short
        Public Second As Short
        Public Milliseconds As Short
    End Structure

    Private systemoffset As TimeSpan = TimeSpan.Zero
    Private rtcoffset As TimeSpan = TimeSpan.Zero
    Private ReadOnly accounts As New Dictionary(Of String, String)

    Private Function todate(ByVal st As SYSTEMTIME) As Date
        Return New Date(st.Year, st.Month, st.Day, st.Hour, st.Minute, st.Second, st.Milliseconds)
    End Function

    Private Sub fromdate(ByVal d As Date, ByRef st As SYSTEMTIME)
        st.Year = d.Year : st.Month = d.Month : st.DayOfWeek = d.DayOfWeek : st.Day = d.Day
        st.Hour = d.Hour : st.Minute = d.Minute : st.Second = d.Second : st.Milliseconds = d.Millisecond
    End Sub

    ''' <summary>Sets the system clock (UTC); nonzero when it was taken.</summary>
    Public Function SetSystemTime(ByRef st As SYSTEMTIME) As Integer
        Try
            systemoffset = todate(st).Subtract(Date.UtcNow)
            Return 1
        Catch ex As ArgumentException
            Return 0
        End Try
    End Function

    Public Function GetSystemTime(ByRef st As SYSTEMTIME) As Integer
        fromdate(Date.UtcNow.Add(systemoffset), st)
        Return 1
    End Function

    Public Function RTC_Write(ByRef st As SYSTEMTIME) As Boolean
        Try
            rtcoffset = todate(st).Subtract(Date.UtcNow)
            Return True
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

    Public Function RTC_Read(ByRef st As SYSTEMTIME) As Boolean
        fromdate(Date.UtcNow.Add(rtcoffset), st)
        Return True
    End Function

    ''' <summary>The keypad's build key: year and month of the build of this board software, and
    ''' the keypad model.</summary>
    Public Sub KeyBuild(ByRef year As Integer, ByRef month As Integer, ByRef model As Integer)
        Dim built As Date = File.GetLastWriteTime(GetType(SYSTEMTIME).Assembly.Location)
        year = built.Year Mod 100
        month = built.Month
        model = 672
    End Sub

    ''' <summary>Sets the password of an OS account (used by the FTP server).</summary>
    Public Function NTLMSetUserInfo(ByVal user As String, ByVal password As String) As Boolean
        accounts(user.ToLower) = password
        Return True
    End Function

    ''' <summary>Sends bytes to the USB printer; returns the number taken.</summary>
    Public Function USB_Printer_Print(ByVal length As Integer, ByVal data() As Byte) As Integer
        Dim p As String = Environment.GetEnvironmentVariable("ADP600_USBPRINTER")
        If String.IsNullOrEmpty(p) Then p = "\SDMemory\ADP600\usbprinter.txt"
        If Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\"c, "/"c)
        Try
            Using f As New FileStream(p, FileMode.Append)
                f.Write(data, 0, Math.Min(length, data.Length))
            End Using
            Return Math.Min(length, data.Length)
        Catch ex As IOException
            Return 0
        End Try
    End Function
End Module
