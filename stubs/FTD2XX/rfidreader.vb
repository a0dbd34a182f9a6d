' Part of the FTDI D2XX stand-in: the RFID reader. When a tag is held to it (the sample file's
' tag= changes to a new, non-empty value while the reader is open) it sends the tag's id as ASCII
' text ended by CR. It takes no commands.
Friend Class rfidreader
    Inherits ftdevice

    Private lasttag As String = sample.text("tag")

    Public Overrides Sub receive(ByVal b As Byte)
    End Sub

    Public Overrides Function available() As Integer
        Dim tag As String = sample.text("tag")
        If tag <> lasttag Then
            lasttag = tag
            If tag <> "" Then send(tag & vbCr)
        End If
        Return MyBase.available()
    End Function
End Class
