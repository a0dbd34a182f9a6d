Imports System.Globalization

' Part of the FTDI D2XX stand-in: the polarimeter board. It takes the board's bracketed commands
' and answers them from its own state (lamp, fans, polariser and filter position) and from the
' sample (sample.vb). A scan steps the polariser across the sample's angle: the light through the
' crossed polariser follows sin^2 of the angle between them, so the intensity dips where the
' polariser meets the sample's rotation. One motor step is 1/200 degree.
Friend Class polboard
    Inherits ftdevice

    Private Const STEPSPERDEGREE As Double = 200
    Private Const VERSION As String = "37-673.1.2D"
    Private frame As String = ""
    Private lamp As Boolean = False
    Private fans As Boolean = False
    Private position As Integer = 0
    Private filterslot As Integer = 0
    Private Shared ReadOnly inv As CultureInfo = CultureInfo.InvariantCulture
    Private Shared ReadOnly labels() As String = {"CPU 1.2V reference.......", "CPU 0V analog ground.....", "CPU 3.3V analog supply...",
        "CPU 1.65V battery........", "PCB 3.3V reference.......", "PCB 3.3V logic supply....", "PCB ref ground (Volts)...",
        "PCB 5V analogue supply...", "PCB 12.0V supply.........", "Lamp supply (Volts)......", "Lamp positive sense line.",
        "Lamp negative sense line.", "Lamp voltage.............", "Lamp on current (Amps)...", "Lamp off current (Amps)..",
        "PMT HT voltage...........", "PMT TIA range............", "PMT gain setting.........", "PMT current (uA).........",
        "HOME sensor position.....", "..position change of 50..", "Polariser step counter...", "Polariser angle ('A).....",
        "Filter limit switch......", "Temp probe 1 (Raw).......", "Temp probe 1 ('C)........", "Temp probe 2 (Raw).......",
        "Temp probe 2 ('C)........", "Fans - power cycle......."}

    Public Overrides Sub receive(ByVal b As Byte)
        Dim c As Char = Chr(b)
        If b = 27 Then
            ' Stop request: only a scan in progress is stopped and reported.
            If sending() Then dropunsent() : send("[Error - The reading has been stopped]" & vbLf & vbCr)
        ElseIf c = "["c Or c = "<"c Then
            frame = c
        ElseIf frame <> "" Then
            frame &= c
            If c = "]"c Or c = ">"c Then
                Dim f As String = frame
                frame = ""
                command(f.Substring(0, 1), f.Substring(1, f.Length - 2).Replace(vbLf, "").Trim)
            End If
        End If
    End Sub

    Private Sub command(ByVal bracket As String, ByVal body As String)
        Const EOL As String = vbLf & vbCr
        Dim args() As String = body.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If args.Length = 0 Then Exit Sub
        Dim name As String = args(0)
        If name.StartsWith("M") Then name = "M"
        If name.StartsWith("R") Then
            ' [R<motor> <position>]: motor 0 is the polariser, motor 1 the filter wheel.
            Dim target As Integer = CInt(args(1))
            If name = "R0" Then
                send("<OK>", Math.Min(2000, Math.Abs(target - position) / 10))
                position = target
            Else
                filterslot = target
                send("<OK>", 500)
            End If
            Exit Sub
        End If
        Select Case name
            Case "V" : send("<" & VERSION & ">" & EOL, 20)
            Case "v0"
                If lamp Then send("[OK]" & EOL, 20) Else send("[Error - The lamp is off]" & EOL, 20)
            Case "Q" : send("<q " & position & " 128 3 " & potvalue() & " " & intensity(position, 400, dipangle()) & ">" & EOL, 20)
            Case "H"
                send("<h1>" & EOL, 300 + Math.Abs(position) / 20)
                position = 0
            Case "r" : send("<r>", 200)
            Case "F0", "F1"
                fans = (name = "F1")
                send("<OK>" & EOL, 20)
            Case "L0", "L1"
                lamp = (name = "L1")
                send("<OK>" & EOL, 20)
            Case "u" : send("[OK]" & EOL, 20)
            Case "p" : send("< " & potvalue() & ">" & EOL, 20)
            Case "C", "C1" : diagnostics(name = "C1")
            Case "M"
                ' [M<scans> <steps> ...]
                If bracket = "<" Then
                    ' Warm-up scan ("prime"): acknowledged, then sent as lines.
                    send("<OK>" & EOL, 20)
                    scan(1, CInt(args(1)), EOL, 1)
                Else
                    Dim err As String = sample.text("error")
                    If err <> "" Then
                        send("[Error - " & err & "]" & EOL, 300)
                    ElseIf Not lamp Then
                        send("[Error - The lamp is off]" & EOL, 300)
                    Else
                        scan(CInt(body.Substring(1).Split(" "c)(0)), CInt(args(1)), EOL, 2)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>The angle the polariser finds: the sample's rotation plus this instrument's own
    ''' offset, seen through a polariser that repeats every 180 degrees.</summary>
    Private Function dipangle() As Double
        Dim a As Double = sample.number("angle", 0) + sample.number("offset", 0.05)
        a = a - 180 * Math.Floor((a + 90) / 180)
        Return a
    End Function

    ''' <summary>Detector counts at a polariser position for a scan of n steps: dark at the dip,
    ''' about 3200 counts at the ends of the scan.</summary>
    Private Function intensity(ByVal x As Integer, ByVal n As Integer, ByVal angle As Double) As Integer
        Dim rad As Double = Math.PI / 180 / STEPSPERDEGREE
        Dim s As Double = Math.Sin((x - angle * STEPSPERDEGREE) * rad) / Math.Sin(n / 2 * rad)
        Return CInt(Math.Min(4095, Math.Round(200 + 3000 * s * s)))
    End Function

    Private Sub scan(ByVal scans As Integer, ByVal n As Integer, ByVal eol As String, ByVal mspoint As Double)
        Dim angle As Double = dipangle()
        Dim centre As Integer = CInt(Math.Round(angle * STEPSPERDEGREE))
        Dim x As Integer
        For s As Integer = 0 To scans - 1
            For i As Integer = 0 To n - 1
                x = centre - n \ 2 + i
                send("<n " & x & " " & intensity(x, n, angle) & ">" & eol, mspoint)
            Next
            send("<m " & s & " " & n & ">" & eol, 50)
        Next
        position = x
        send("<t " & scans & " " & n & ">" & vbLf & vbCr, 20)
    End Sub

    Private Function potvalue() As Integer
        Return 2048 + position \ 16
    End Function

    ''' <summary>The self-test: 29 lines measured from the board's state, unless the sample file
    ''' sets a line's value (diag0 ... diag28).</summary>
    Private Sub diagnostics(ByVal fulltest As Boolean)
        Dim chamber As Double = peltier.chamber()
        Dim probe As Double = peltier.probe()
        Dim v() As String = {"1.20", "0.00", "3.30", "1.65", "3.30", "3.30", "0.06", "5.00", "12.0", "6.00",
            If(lamp, "4.80", "0.00"), If(lamp, "1.20", "0.00"), If(lamp, "3.60", "0.00"), "1.70", "0.02", "650", "3", "128",
            (intensity(position, 400, dipangle()) / 1000).ToString("0.00", inv), "2048", "50", position.ToString, (position / STEPSPERDEGREE).ToString("0.000", inv),
            "Detected", CInt(1000 + chamber * 40).ToString, chamber.ToString("0.00", inv), CInt(1000 + probe * 40).ToString, probe.ToString("0.00", inv),
            If(fans, "OK", "Off")}
        Dim lines(labels.Length - 1) As String
        For i As Integer = 0 To labels.Length - 1
            Dim o As String = sample.text("diag" & i)
            lines(i) = labels(i) & " " & If(o <> "", o, v(i))
        Next
        send("[" & String.Join(vbLf & vbCr, lines) & "]", If(fulltest, 3000, 1000))
    End Sub
End Class
