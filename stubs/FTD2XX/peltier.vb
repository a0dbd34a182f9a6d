' Part of the FTDI D2XX stand-in: the Peltier temperature controller (TC-36-25 style frames:
' "*" address command [data] checksum CR, answered by "*" data checksum "^"). Its registers hold
' what the program writes and read back the same. A simple thermal model gives the two inputs:
' with the power on, the Peltier plate (input 1, chamber) follows the desired control value within
' a couple of seconds and the sample (input 2, probe) follows the plate with a 10 s time constant
' and a 1.65 'C gradient; with the power off both drift to the sample file's temperature. A new
' temperature in the sample file is a new sample put in: the probe starts from it.
Friend Class peltier
    Inherits ftdevice

    Private Shared ReadOnly model As New Object
    Private Shared tplate As Double = Double.NaN
    Private Shared tsample As Double
    Private Shared lastupdate As Date
    Private Shared lastambient As Double = Double.NaN
    Private Shared ReadOnly registers As New Dictionary(Of String, Integer) From {
        {"2d", 0}, {"34", 0}, {"1c", 2000}, {"26", 0}, {"27", 0}, {"1d", 500}, {"1e", 100}, {"1f", 0}, {"25", 0}, {"0c", 100}, {"0d", 100}}
    ' Read commands and the register each one reads back.
    Private Shared ReadOnly readbacks As New Dictionary(Of String, String) From {
        {"46", "2d"}, {"4c", "34"}, {"50", "1c"}, {"5a", "26"}, {"5b", "27"}, {"51", "1d"}, {"52", "1e"}, {"53", "1f"}, {"59", "25"}, {"5c", "0c"}, {"5d", "0d"}}
    Private frame As String = ""

    ''' <summary>Brings the thermal model up to now.</summary>
    Private Shared Sub update()
        SyncLock model
            Dim ambient As Double = sample.number("temperature", 20)
            If Double.IsNaN(tplate) Then tplate = ambient : tsample = ambient : lastupdate = Date.UtcNow
            If ambient <> lastambient Then lastambient = ambient : tsample = ambient
            Dim dt As Double = Date.UtcNow.Subtract(lastupdate).TotalSeconds
            lastupdate = Date.UtcNow
            If registers("2d") = 1 Then
                tplate += (registers("1c") / 100 - tplate) * (1 - Math.Exp(-dt / 2))
                tsample += (tplate + 1.65 - tsample) * (1 - Math.Exp(-dt / 10))
            Else
                tplate += (ambient - tplate) * (1 - Math.Exp(-dt / 60))
                tsample += (ambient - tsample) * (1 - Math.Exp(-dt / 60))
            End If
        End SyncLock
    End Sub

    Public Shared Function chamber() As Double
        update()
        Return tplate
    End Function

    Public Shared Function probe() As Double
        update()
        Return tsample
    End Function

    Public Overrides Sub receive(ByVal b As Byte)
        If b = Asc("*") Then
            frame = "*"
        ElseIf frame <> "" Then
            If b = 13 Then
                command(frame.Substring(1))
                frame = ""
            Else
                frame &= Chr(b)
            End If
        End If
    End Sub

    Private Sub command(ByVal body As String)
        ' body: address(2) command(2) [data(8)] checksum(2)
        Dim reply As String = "XXXXXXXX"
        If body.Length = 6 Or body.Length = 14 Then
            Dim cmd As String = body.Substring(2, 2).ToLower
            update()
            SyncLock model
                If body.Length = 14 AndAlso registers.ContainsKey(cmd) Then
                    registers(cmd) = Convert.ToInt32(body.Substring(4, 8), 16)
                    reply = body.Substring(4, 8).ToLower
                ElseIf body.Length = 6 Then
                    Select Case cmd
                        Case "01" : reply = hex(tplate * 100 + registers("26"))
                        Case "06" : reply = hex(tsample * 100 + registers("27"))
                        Case "02" : reply = hex(If(registers("2d") = 1, Math.Min(511, Math.Abs(registers("1c") / 100 - tplate) * 100 + 40), 0))
                        Case "05" : reply = hex(0)
                        Case Else
                            If readbacks.ContainsKey(cmd) Then reply = hex(registers(readbacks(cmd)))
                    End Select
                End If
            End SyncLock
        End If
        Dim sum As Integer = 0
        For Each c As Char In reply
            sum += Asc(c)
        Next
        send("*" & reply & (sum And 255).ToString("x2") & "^", 30)
    End Sub

    Private Shared Function hex(ByVal value As Double) As String
        Return CInt(Math.Round(value)).ToString("x8")
    End Function
End Class
