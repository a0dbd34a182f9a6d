Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' What leaves the instrument: a PDF of a result, a printout on the network printer and the
''' remote commands over TCP, all on this machine's loopback.
''' </summary>
Public Class ServiceTests
    Private Shared Function tool(ByVal name As String, ByVal args As String) As String
        Dim p As Process = Process.Start(New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim output As String = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        Return output
    End Function

    <Fact>
    Public Sub ResultPdfOpensWithItsTextAndRefusesModification()
        measure(12.345)
        Dim filename As String = pdfoutput.createfilename(result.average.datenum, "pdftest")
        pdfoutput.createsingle(result, "", filename)
        Dim file As String = "/SDMemory/ADP600/User/PDFs/" & result.average.datenum.ToString("yyyy/MM/") & filename
        Assert.True(IO.File.Exists(file))
        Dim info As String = tool("pdfinfo", file)
        Assert.Matches("Encrypted:\s+yes", info)
        Assert.Contains("change:no", info)
        Dim text As String = tool("pdftotext", "-layout " & file & " -")
        Assert.Contains(instrument.serialno, text)
        Assert.Contains("Reading:", text)
        Assert.Contains(formatreading(result.average.reading, result.average.numformat), text)
    End Sub

    <Fact>
    Public Sub ResultPrintedOnNetworkPrinterArrivesAs24Columns()
        measure(-7.25)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Environment.SetEnvironmentVariable("ADP600_PRINTERPORT", CType(listener.LocalEndpoint, IPEndPoint).Port.ToString)
        Dim printed As New StringBuilder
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
            config.record.printer = 4
            result.printresult(config.record.printer, IPAddress.Loopback)
            Assert.True(reader.Join(10000))
        Finally
            config.record.printer = keep
            listener.Stop()
            Environment.SetEnvironmentVariable("ADP600_PRINTERPORT", Nothing)
        End Try
        Dim lines() As String = printed.ToString.Replace(Chr(12), "").Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.True(lines.Length > 3)
        Assert.All(lines, Sub(l) Assert.True(l.Length <= 24, l))
        Assert.Contains(lines, Function(l) l.Contains(formatreading(result.average.reading, result.average.numformat)))
    End Sub

    <Fact>
    Public Sub RemoteCommandsOverTcpAnswerLastResultAndMeasure()
        measure(3.5)
        frmMeasDisp = New frmMeasurementDisplay
        frmMeasDisp.Show()
        Assert.True(TCPServerStart())
        Try
            Using client As New TcpClient("127.0.0.1", 23), s As NetworkStream = client.GetStream()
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
                Assert.Equal(-10.125 + offset, Double.Parse(measured.Substring(0, measured.IndexOf(" Ok ")).Replace(" ", "")), 3)
            End Using
        Finally
            TCPServerStop()
            frmMeasDisp.Close()
        End Try
    End Sub
End Class
