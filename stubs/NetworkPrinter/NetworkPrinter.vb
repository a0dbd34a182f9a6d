' Stand-in for the network printer (printer setting 4): a raw TCP listener on 127.0.0.1 (port = first argument,
' default 9100) that appends every byte it receives to a file (second argument, default printer.txt), one
' connection after the other, as a printer prints one job after the other.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module NetworkPrinter

    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 9100)
        Dim output As String = If(args.Length > 1, args(1), "printer.txt")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim buffer(4095) As Byte
                Try
                    Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                    Do While count > 0
                        Using file As New FileStream(output, FileMode.Append)
                            file.Write(buffer, 0, count)
                        End Using
                        count = stream.Read(buffer, 0, buffer.Length)
                    Loop
                Catch ex As IOException
                End Try
            End Using
        Loop
    End Sub

End Module
