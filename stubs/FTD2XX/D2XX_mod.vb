' Stand-in for the FTDI D2XX driver module. The instrument's three USB devices sit behind it: the
' polarimeter board, the Peltier temperature controller and the RFID reader (polboard.vb,
' peltier.vb, rfidreader.vb). Each handle the program opens is handed to its device stand-in,
' which answers over the same calls as the real device would.
Public Module D2XX_mod
    Public Enum FT_STATUS
        FT_OK = 0
        FT_INVALID_HANDLE = 1
        FT_DEVICE_NOT_FOUND = 2
        FT_IO_ERROR = 4
        FT_OTHER_ERROR = 18
    End Enum
    Public Enum FT_PURGE_ As Integer
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum
    Public Const FT_PURGE_RX As Integer = 1
    Public Const FT_PURGE_TX As Integer = 2
    Public Const FT_OPEN_BY_DESCRIPTION As Integer = 2

    Private ReadOnly opened As New Dictionary(Of Integer, ftdevice)
    Private lasthandle As Integer = 0

    ''' <summary>
    ''' Opens a device by the description it reports ("ADP600 Polarimeter", "ADP600 Peltier",
    ''' "ADP600 RFID"); handle stays 0 when no such device is there.
    ''' </summary>
    Public Function FT_OpenEx(ByVal description As String, ByVal flags As Integer, ByRef handle As Integer) As FT_STATUS
        Dim dev As ftdevice
        Select Case description
            Case "ADP600 Polarimeter" : dev = New polboard
            Case "ADP600 Peltier" : dev = New peltier
            Case "ADP600 RFID" : dev = New rfidreader
            Case Else : handle = 0 : Return FT_STATUS.FT_DEVICE_NOT_FOUND
        End Select
        If Not sample.present(description) Then handle = 0 : Return FT_STATUS.FT_DEVICE_NOT_FOUND
        SyncLock opened
            lasthandle += 1
            handle = lasthandle
            opened(handle) = dev
        End SyncLock
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Close(ByVal handle As Integer) As FT_STATUS
        SyncLock opened
            If Not opened.Remove(handle) Then Return FT_STATUS.FT_INVALID_HANDLE
        End SyncLock
        Return FT_STATUS.FT_OK
    End Function

    Private Function device(ByVal handle As Integer) As ftdevice
        SyncLock opened
            If opened.ContainsKey(handle) Then Return opened(handle)
        End SyncLock
        Return Nothing
    End Function

    Public Function FT_GetStatus(ByVal handle As Integer, ByRef rxqueue As Integer, ByRef txqueue As Integer, ByRef eventstatus As Integer) As FT_STATUS
        Dim dev As ftdevice = device(handle)
        rxqueue = 0 : txqueue = 0 : eventstatus = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        rxqueue = dev.available()
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Read(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As Integer, ByRef got As Integer) As FT_STATUS
        Dim dev As ftdevice = device(handle)
        got = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        got = dev.read(buffer, Math.Min(count, buffer.Length))
        Return FT_STATUS.FT_OK
    End Function

    Public Function FT_Write(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As Integer, ByRef written As Integer) As FT_STATUS
        Dim dev As ftdevice = device(handle)
        written = 0
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        written = Math.Min(count, buffer.Length)
        For i As Integer = 0 To written - 1
            If buffer(i) <> 0 Then dev.receive(buffer(i))
        Next
        Return FT_STATUS.FT_OK
    End Function

    ''' <summary>Writes like FT_Write; a count past the end of the buffer is cut to its length.</summary>
    Public Function FT_WriteStream(ByVal handle As Integer, ByVal buffer() As Byte, ByVal count As Integer, ByRef written As Integer) As FT_STATUS
        Return FT_Write(handle, buffer, count, written)
    End Function

    Public Function FT_Purge(ByVal handle As Integer, ByVal mask As Integer) As FT_STATUS
        Dim dev As ftdevice = device(handle)
        If dev Is Nothing Then Return FT_STATUS.FT_INVALID_HANDLE
        If (mask And FT_PURGE_RX) <> 0 Then dev.purge()
        Return FT_STATUS.FT_OK
    End Function
End Module
