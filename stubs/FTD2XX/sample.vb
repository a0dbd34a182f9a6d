Imports System.IO
Imports System.Globalization

' Part of the FTDI D2XX stand-in: the sample put into the instrument from outside the program. A
' small settings file of key=value lines (path: the setting ADP600_SAMPLE, else
' \SDMemory\ADP600\sample.txt) is read again whenever it changes, so a test or a person can change
' the sample between reads:
'   angle=12.345        optical rotation of the sample in the tube, degrees (a blank is 0)
'   temperature=20.0    temperature of the sample as put in, 'C (and of the room)
'   tag=                RFID tag held to the reader (presented when the value changes)
'   offset=0.05         the polariser's own zero offset of this instrument, degrees
'   error=              text of a board error for every read, e.g. Sample too dark
'   diag9=6.5           diagnostics: value of line 9 (0-28) instead of the one the board measures
'   absent=             devices not connected: any of polarimeter, peltier, rfid
Friend Module sample
    Private values As New Dictionary(Of String, String)
    Private ReadOnly lock As New Object
    Private lastcontent As String = Nothing

    Public Function path() As String
        Dim p As String = Environment.GetEnvironmentVariable("ADP600_SAMPLE")
        If String.IsNullOrEmpty(p) Then p = "\SDMemory\ADP600\sample.txt"
        If IO.Path.DirectorySeparatorChar = "/"c Then p = p.Replace("\"c, "/"c)
        Return p
    End Function

    ''' <summary>Reads the file again when its content changed.</summary>
    Public Sub refresh()
        SyncLock lock
            Try
                Dim p As String = path()
                If Not File.Exists(p) Then
                    If Not Directory.Exists(IO.Path.GetDirectoryName(p)) Then Exit Sub
                    File.WriteAllText(p, "# The sample in the instrument (read by the device stand-ins)" & vbLf & "angle=0" & vbLf & "temperature=20.0" & vbLf & "tag=" & vbLf)
                End If
                Dim content As String = File.ReadAllText(p)
                If content = lastcontent Then Exit Sub
                Dim newvalues As New Dictionary(Of String, String)
                For Each line As String In content.Split(ControlChars.Lf)
                    Dim i As Integer = line.IndexOf("="c)
                    If Not line.TrimStart.StartsWith("#") AndAlso i > 0 Then newvalues(line.Substring(0, i).Trim.ToLower) = line.Substring(i + 1).Trim
                Next
                values = newvalues
                lastcontent = content
            Catch ex As IOException
            End Try
        End SyncLock
    End Sub

    Public Function text(ByVal key As String) As String
        refresh()
        SyncLock lock
            If values.ContainsKey(key) Then Return values(key)
        End SyncLock
        Return ""
    End Function

    Public Function number(ByVal key As String, ByVal defaultvalue As Double) As Double
        Dim v As Double
        If Double.TryParse(text(key), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
        Return defaultvalue
    End Function

    Public Function present(ByVal description As String) As Boolean
        Dim absent As String = text("absent").ToLower
        For Each w As String In New String() {"polarimeter", "peltier", "rfid"}
            If description.ToLower.Contains(w) AndAlso absent.Contains(w) Then Return False
        Next
        Return True
    End Function
End Module
