Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' What leaves the instrument: a PDF of a result, a printout on the network printer and the
''' remote commands over TCP, all on this machine's loopback.
''' </summary>
Public Class ServiceTests
    ''' <summary>
    ''' Standard output is read to its end before WaitForExit, because a child blocked on a full
    ''' output pipe would never exit.
    ''' </summary>
    Private Shared Function tool(ByVal name As String, ByVal args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    <Fact>
    Public Sub ResultPdfOpensWithItsTextAndRefusesModification()
        measure(12.345)
        ' The file name is built from the result's date, and the file is found in a year/month
        ' folder under the PDF directory.
        Dim filename As String = pdfoutput.createfilename(result.average.datenum, "pdftest")
        pdfoutput.createsingle(result, "", filename)
        Dim file As String = "/SDMemory/ADP600/User/PDFs/" & result.average.datenum.ToString("yyyy/MM/") & filename
        Assert.True(IO.File.Exists(file))
        Dim info As String = tool("pdfinfo", file)
        ' pdfinfo must show the file encrypted and with changes not allowed.
        Assert.Matches("Encrypted:\s+yes", info)
        Assert.Contains("change:no", info)
        ' "-layout" keeps the page layout, and "-" sends the text to standard output.
        Dim text As String = tool("pdftotext", "-layout " & file & " -")
        Assert.Contains(instrument.serialno, text)
        Assert.Contains("Reading:", text)
        Assert.Contains(formatreading(result.average.reading, result.average.numformat), text)
    End Sub

    <Fact>
    Public Sub ResultPrintedOnNetworkPrinterArrivesAs24Columns()
        measure(-7.25)
        ' Port 0 lets the OS pick a free port, which the printer output is then pointed at.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Environment.SetEnvironmentVariable("ADP600_PRINTERPORT", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString)
        Dim printed As New StringBuilder
        ' One connection is accepted and read until the sender closes it, when Read returns 0.
        Dim reader As New Threading.Thread(Sub()
                                               Using c As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = c.GetStream()
                                                   Dim buf(4095) As Byte
                                                   Dim n As Integer = s.Read(buf, 0, buf.Length)
                                                   Do While n > 0
                                                       printed.Append(Encoding.UTF8.GetString(buf, 0, n))
                                                       n = s.Read(buf, 0, buf.Length)
                                                   Loop
                                               End Using
                                           End Sub)
        reader.Start()
        Dim keep As Byte = config.record.printer
        Try
            ' A purity result sent to the network printer while the USB printer is the one set up.
            config.record.printer = 2
            result.method.scale = "purity"
            result.printresult(4, IPAddress.Loopback)
            ' True only if the printer connection was closed within 10 seconds.
            Assert.True(reader.Join(10000))
        Finally
            config.record.printer = keep
            listener.Stop()
            Environment.SetEnvironmentVariable("ADP600_PRINTERPORT", Nothing)
        End Try
        ' Form feeds are dropped and the text is split on CRLF or LF with empty lines removed, so
        ' only printed rows are measured.
        Dim lines() As String = printed.ToString.Replace(Chr(12), "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.True(lines.Length > 3)
        ' Each printed row must fit 24 columns; a failure shows the offending line.
        Assert.All(lines, Sub(l) Assert.True(l.Length <= 24, l))
        Assert.Contains(lines, Function(l) l.Contains(formatreading(result.average.reading, result.average.numformat)))
        Assert.Contains(lines, Function(l) l.StartsWith("POL:"))
    End Sub

    <Fact>
    Public Sub RemoteCommandsOverTcpAnswerLastResultAndMeasure()
        measure(3.5)
        frmMeasDisp = New frmMeasurementDisplay
        frmMeasDisp.Show()
        Assert.True(TCPServerStart())
        Try
            Using client As New TcpClient("127.0.0.1", 23), s As NetworkStream = client.GetStream()
                ' The command is written, then after 200 ms the connection check and the display's
                ' serial handler are run by hand before a single read takes the reply.
                Dim answer = Function(command As String) As String
                                 s.Write(Encoding.ASCII.GetBytes(command), 0, command.Length)
                                 Threading.Thread.Sleep(200)
                                 tcpservertimercheckconnection_Tick()
                                 If TCPDataAvailable() Then frmMeasDisp.serialinterface("TCP")
                                 Dim buf(4095) As Byte
                                 Return Encoding.ASCII.GetString(buf, 0, s.Read(buf, 0, buf.Length))
                             End Function
                ' R: the last result as CSV.
                Dim offset As Double = result.average.reading - 3.5
                Assert.StartsWith(result.average.reading.ToString("0.00") & ",Ok,", answer("R"))
                ' CR: a new measurement of the sample now in the instrument.
                setsample("angle=-10.125;temperature=20.0;offset=0.05")
                Dim measured As String = answer(vbCr)
                ' The reading comes as the display shows it, e.g. "- 10.075 Ok 'a n -.-od 20.00'C".
                Assert.Contains(" Ok ", measured)
                ' Spaces are removed from the number before " Ok " (e.g. "- 10.075" gives
                ' "-10.075"), and it must equal -10.125 plus the same offset.
                Assert.Equal(-10.125 + offset, Double.Parse(measured.Substring(0, measured.IndexOf(" Ok ")).Replace(" ", "")), 3)
            End Using
        Finally
            TCPServerStop()
            frmMeasDisp.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RemoteCommandsSetScaleAndTcZeroSpanDriftAndSave()
        switchedon()
        Dim m As classmethods.classmethod = methods.items(methods.selected), keep As New classmethods.classmethod
        methods.copycontents(m, keep)
        ' The span method's calibration is kept, with its zero and span constants saved for the
        ' restore in Finally.
        Dim calib As optics.classcalib.classcalibwavelen = optics.newcalib.returncalibwavelen(methods.items(METHOD_SPAN).wavelength)
        Dim keepzero As Double = calib.current_zero_const, keepspan As Double = calib.current_span_const
        frmMeasDisp = New frmMeasurementDisplay
        frmMeasDisp.Show()
        Assert.True(TCPServerStart())
        Try
            Using client As New TcpClient("127.0.0.1", 23), s As NetworkStream = client.GetStream()
                Dim send = Sub(command As String)
                               s.Write(Encoding.ASCII.GetBytes(command), 0, command.Length)
                               Threading.Thread.Sleep(200)
                               tcpservertimercheckconnection_Tick()
                               If TCPDataAvailable() Then frmMeasDisp.serialinterface("TCP")
                           End Sub
                Dim answer = Function(command As String) As String
                                 send(command)
                                 Dim buf(4095) As Byte
                                 Return Encoding.ASCII.GetString(buf, 0, s.Read(buf, 0, buf.Length))
                             End Function
                ' The optional minus and the digits are joined past the spaces between them, e.g.
                ' "- 10.075 Ok " gives -10.075.
                Dim reading = Function(reply As String) Double.Parse(RegularExpressions.Regex.Match(reply, "(-?) *([\d.]+) Ok ").Result("$1$2"))
                ' S and T change the selected method as the reading-settings panel does; S9 and T0 change nothing.
                send("S2") : send("T3") : send("S9") : send("T0")
                ' The commands count from 1: S2 selects scale item 1 and T3 selects temperature
                ' item 2.
                Assert.Equal(scales.items(1).name, m.scale)
                Assert.Equal(tcs.items(2).name, m.tc)
                Assert.StartsWith("Mode configuration changed.", syslog.text)
                ' The first scale and temperature item are set again before the calibration
                ' commands.
                send("S1") : send("T1")
                ' C+Z zeros on the blank and replies as CR does.
                setsample("angle=0;temperature=20.0;offset=0.03")
                Assert.Equal(0.0, reading(answer("CZ")), 3)
                ' The zero constant takes the negative of the blank's 0.03 offset.
                Assert.Equal(-0.03, calib.current_zero_const, 4)
                ' C+S: span constant old x aim / read; an aim of 0 gets no reading.
                setsample("angle=10;temperature=20.0;offset=0.03")
                Dim read As Double = reading(answer(vbCr))
                Assert.DoesNotContain(" Ok ", answer("CS0" & vbCrLf))
                Assert.Equal(20.0, reading(answer("CS20" & vbCrLf)), 2)
                ' For example, a reading of 10.0 with an old span constant of 1 gives 1 x 20 / 10
                ' = 2.
                Assert.Equal(keepspan * 20 / read, calib.current_span_const, 3)
                Assert.StartsWith("Span calibration.", syslog.text)
                ' D: a CSV reading every interval until a byte comes; an interval of 0 gets none.
                Assert.Matches("\r\n\d+\.\d\d,Ok,", answer("D1" & vbCrLf & "x"))
                Assert.DoesNotContain(",Ok,", answer("D0" & vbCrLf))
                Assert.Contains("Settings saved.", answer(Chr(21)))
            End Using
        Finally
            TCPServerStop()
            ' The one remote client the server serves is dropped, so that another can connect.
            If mytcpclient IsNot Nothing Then mytcpclient.Close() : mytcpclient = Nothing : mytcpstream = Nothing
            frmMeasDisp.Close()
            ' The method is copied back and saved, and the calibration constants and both modes
            ' are reset, undoing what the remote commands changed.
            methods.copycontents(keep, m) : m.save()
            calib.current_zero_const = keepzero : calib.current_span_const = keepspan
            methods.spanmode = False : methods.zeromode = False
        End Try
    End Sub
End Class
