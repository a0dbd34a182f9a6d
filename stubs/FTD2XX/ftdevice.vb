' Part of the FTDI D2XX stand-in: what every device behind a handle has in common. Bytes the
' program writes go to receive(); the device's answers wait in a queue, each part released at the
' time the device would have sent it, so the program reads them as they arrive.
Friend MustInherit Class ftdevice
    Private ReadOnly ready As New Queue(Of Byte)
    Private ReadOnly pending As New Queue(Of KeyValuePair(Of Date, Byte()))
    Private lastdue As Date = Date.MinValue
    Protected ReadOnly lock As New Object

    ''' <summary>Takes one byte written by the program.</summary>
    Public MustOverride Sub receive(ByVal b As Byte)

    ''' <summary>Queues text to be sent delayms after the previous part (or after now).</summary>
    Protected Sub send(ByVal text As String, Optional ByVal delayms As Double = 0)
        SyncLock lock
            If lastdue < Date.UtcNow Then lastdue = Date.UtcNow
            lastdue = lastdue.AddMilliseconds(delayms)
            pending.Enqueue(New KeyValuePair(Of Date, Byte())(lastdue, System.Text.Encoding.ASCII.GetBytes(text)))
        End SyncLock
    End Sub

    ''' <summary>Drops what the device has not sent yet (a stop request).</summary>
    Protected Sub dropunsent()
        SyncLock lock
            pending.Clear()
            lastdue = Date.UtcNow
        End SyncLock
    End Sub

    Protected Function sending() As Boolean
        SyncLock lock
            Return pending.Count > 0
        End SyncLock
    End Function

    Public Overridable Function available() As Integer
        SyncLock lock
            Do While pending.Count > 0 AndAlso pending.Peek.Key <= Date.UtcNow
                For Each b As Byte In pending.Dequeue.Value
                    ready.Enqueue(b)
                Next
            Loop
            Return ready.Count
        End SyncLock
    End Function

    Public Function read(ByVal buffer() As Byte, ByVal count As Integer) As Integer
        Dim n As Integer = 0
        available()
        SyncLock lock
            Do While n < count AndAlso ready.Count > 0
                buffer(n) = ready.Dequeue
                n += 1
            Loop
        End SyncLock
        Return n
    End Function

    ''' <summary>Empties the receive queue, as FT_Purge does.</summary>
    Public Sub purge()
        SyncLock lock
            ready.Clear()
            dropunsent()
        End SyncLock
    End Sub
End Class
