Imports System.IO

' Stand-in for the USB device link between the instrument and a PC (remote commands). Without
' the setting ADP600_USBLINK the link has no PC on it: no data comes in and what is written is
' dropped. With it, the link is a pair of files: bytes the PC sends are read from <ADP600_USBLINK>.in
' (as it grows) and the instrument's replies are appended to <ADP600_USBLINK>.out.
Public Module usbcomms
    Private readpos As Long = 0

    Private Function link(ByVal ext As String) As String
        Dim p As String = Environment.GetEnvironmentVariable("ADP600_USBLINK")
        If String.IsNullOrEmpty(p) Then Return ""
        Return p & ext
    End Function

    Public Function USBCommsDataAvailable() As Boolean
        Dim p As String = link(".in")
        Return p <> "" AndAlso File.Exists(p) AndAlso New FileInfo(p).Length > readpos
    End Function

    Public Function USBCommsReadByte() As Byte
        Do Until USBCommsDataAvailable()
            Threading.Thread.Sleep(10)
        Loop
        Using f As New FileStream(link(".in"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            f.Position = readpos
            readpos += 1
            Return CByte(f.ReadByte())
        End Using
    End Function

    Public Sub USBCommsWrite(ByVal s As String)
        Dim p As String = link(".out")
        If p <> "" Then File.AppendAllText(p, s)
    End Sub
End Module
