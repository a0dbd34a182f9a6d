' Stand-in for the linked refractometer that the purity scale asks for its Brix value (frmCollectRFMData).
' A TCP server on 127.0.0.1 (port = first argument, default 240; config.read.rfmport is 1-255). For each
' request line "BRIX?" it reads the settings file (second argument, default rfm.settings), whose line
' "brix=<value>" holds the sample's Brix, and answers "BRIX <value>"; without a value it answers "NOVALUE".
' Other lines get "ERROR".
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module RFMRefractometer

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 240)
        Dim settings As String = If(args.Length > 1, args(1), "rfm.settings")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Dim reader As New StreamReader(client.GetStream())
                    Dim writer As New StreamWriter(client.GetStream()) With {.NewLine = vbCrLf, .AutoFlush = True}
                    Dim line As String = reader.ReadLine()
                    Do While line IsNot Nothing
                        If line.Trim.ToUpper = "BRIX?" Then
                            Dim value As String = brix(settings)
                            writer.WriteLine(If(value = "", "NOVALUE", "BRIX " & value))
                        Else
                            writer.WriteLine("ERROR")
                        End If
                        line = reader.ReadLine()
                    Loop
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

    Private Function brix(ByVal settings As String) As String
        If Not File.Exists(settings) Then Return ""
        For Each line As String In File.ReadAllLines(settings)
            Dim parts() As String = line.Split("="c)
            Dim value As Double
            If parts.Length = 2 AndAlso parts(0).Trim.ToLower = "brix" AndAlso Double.TryParse(parts(1).Trim, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then
                Return value.ToString(Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return ""
    End Function

End Module
