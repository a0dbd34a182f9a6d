Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The network printer link: a raw TCP connection (port 9100) to config.record.printeripaddress,
''' held in NetworkPrinterPort / NetworkPrintedStream while one printout is sent. The setting
''' ADP600_PRINTERPORT (an environment variable) moves the port, e.g. for a listener in a test.
''' </summary>
Partial Module globals

    Public Sub opennetworkprinterconnection(ByVal ipaddress As IPAddress)

        Dim port As Integer
        Integer.TryParse(Environment.GetEnvironmentVariable("ADP600_PRINTERPORT"), port)
        If port = 0 Then port = 9100
        ' A printer that does not answer within 3 s leaves the socket unconnected, so
        ' sendstringtoprinter drops the text.
        NetworkPrinterPort = New TcpClient
        Try
            If NetworkPrinterPort.ConnectAsync(ipaddress, port).Wait(3000) Then
                NetworkPrintedStream = NetworkPrinterPort.GetStream()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Opens the network printer when it is the selected printer; False when it cannot be reached.
    ''' Other printers need no connection.
    ''' </summary>
    Public Function openprinterconnection() As Boolean

        If config.record.printer = classrecord.printertype.network Then
            opennetworkprinterconnection(config.record.printeripaddress)
            Return NetworkPrinterPort.Connected
        End If
        Return True

    End Function

    Public Sub closenetworkprinterconnection()

        If NetworkPrintedStream IsNot Nothing Then NetworkPrintedStream.Close()
        If NetworkPrinterPort IsNot Nothing Then NetworkPrinterPort.Close()
        NetworkPrintedStream = Nothing

    End Sub

End Module
