Imports System.Net.Sockets

''' <summary>
''' Fetches the Brix value for the purity scale from the linked refractometer over TCP
''' (rfmtcpclient) on port config.read.rfmport, at the address in the setting ADP600_RFMADDRESS
''' (an environment variable; 127.0.0.1 when unset). The request is the line "BRIX?"; the answer is
''' one line "BRIX &lt;value&gt;". On a valid value result.eqconsts(3) is set and the form closes with
''' DialogResult.OK; Quit cancels, Retry asks again after a failure.
''' </summary>
Public Class frmCollectRFMData
    Inherits frm_UIDialogBase

    Private WithEvents picMessage As New PictureBox
    Private WithEvents picRetry As New PictureBox
    Private WithEvents timerPoll As New System.Windows.Forms.Timer

    ''' <summary>
    ''' connecting lasts until ConnectAsync settles, waiting until a full line has arrived, and
    ''' failed until Retry or Enter calls startrequest again.
    ''' </summary>
    Private Enum stages
        connecting
        waiting
        failed
    End Enum
    Private stage As stages
    ''' <summary>
    ''' Nothing when ConnectAsync threw at once; the next tick then reports the connection failure.
    ''' </summary>
    Private connecttask As System.Threading.Tasks.Task
    Private started As DateTime
    ''' <summary>
    ''' Bytes build up here over several ticks, because the reply may arrive in pieces; startrequest
    ''' empties it for each new attempt.
    ''' </summary>
    Private answer As String

    ''' <summary>
    ''' Counted from started, so connecting and answering share the limit: a connect that takes 3 s
    ''' leaves 2 s for the reply.
    ''' </summary>
    Private Const TIMEOUTSECS As Integer = 5

    Public Sub New()
        picMessage.SetBounds(16, 110, 448, 300)
        ' Retry takes Home's place: this screen has no Home (Shift+Escape only quits).
        picHome.Visible = False
        quitheldhome = False
        picRetry.SetBounds(248, 708, 216, 76)
        Me.Controls.AddRange(New Control() {picMessage, picRetry})
        ' Polling every 200 ms keeps all socket work on the UI thread without blocking it, so a
        ' time-out shows about 5 to 5.2 s after the start.
        timerPoll.Interval = 200
    End Sub

    Protected Overrides Function headertitle() As String
        Return lang.names(194)
    End Function

    Protected Overrides Sub startdialog()
        startrequest()
    End Sub

    Private Sub frmCollectRFMData_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The timer stops first so that no tick uses the client after it is closed.
        timerPoll.Enabled = False
        rfmtcpclient.Close()
    End Sub

    ''' <summary>Connects afresh (a closed TcpClient cannot be reused) and waits for the answer.</summary>
    Private Sub startrequest()
        Dim address As String = Environment.GetEnvironmentVariable("ADP600_RFMADDRESS")
        ' In Visual Basic an unset variable (Nothing) also equals "", so both cases fall back to
        ' the loopback address.
        If address = "" Then address = "127.0.0.1"
        ' The client from any earlier attempt is closed before a new one replaces it.
        rfmtcpclient.Close()
        rfmtcpclient = New TcpClient
        answer = ""
        started = Now
        stage = stages.connecting
        Try
            connecttask = rfmtcpclient.ConnectAsync(address, config.read.rfmport)
        Catch ex As Exception
            connecttask = Nothing
        End Try
        picRetry.Visible = False
        showmessage(lang.dialogs(780))
        timerPoll.Enabled = True
    End Sub

    Private Sub timerPoll_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerPoll.Tick
        Dim brix As Double
        Try
            If stage = stages.connecting Then
                ' A faulted connect gives the same message as a time-out or an exception.
                If connecttask Is Nothing OrElse connecttask.IsFaulted Then
                    failed(lang.dialogs(781))
                ElseIf connecttask.IsCompleted Then
                    ' The request is written once, because the stage moves to waiting straight
                    ' after.
                    Dim request() As Byte = System.Text.Encoding.ASCII.GetBytes("BRIX?" & vbCrLf)
                    rfmtcpclient.GetStream.Write(request, 0, request.Length)
                    stage = stages.waiting
                End If
            ElseIf stage = stages.waiting Then
                Dim stream As NetworkStream = rfmtcpclient.GetStream
                ' Only bytes already received are read, so a tick never waits on the network; each
                ' byte becomes one character.
                Do While stream.DataAvailable
                    answer &= Chr(stream.ReadByte())
                Loop
                ' A line feed ends the answer, and Trim removes the CR LF. For example, "BRIX
                ' 12.5" followed by CR LF splits into "BRIX" and "12.5", giving brix 12.5.
                If answer.Contains(vbLf) Then
                    Dim parts() As String = answer.Trim.Split(" "c)
                    ' A reply such as "BRIX 0" is out of range. "BRIX  12", with two spaces,
                    ' splits into three parts. Both go to the invalid-answer message.
                    If parts.Length = 2 AndAlso parts(0) = "BRIX" AndAlso Double.TryParse(parts(1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, brix) AndAlso brix >= 0.01 AndAlso brix <= 100.0 Then
                        ' The same range as the Brix keyed in by hand (puritydata).
                        result.eqconsts(3) = brix
                        timerPoll.Enabled = False
                        DialogResult = Windows.Forms.DialogResult.OK
                    Else
                        failed(lang.dialogs(782))
                    End If
                End If
            End If
            ' The check on stage keeps a failure in this tick from being reported a second time.
            If stage <> stages.failed And Now.Subtract(started).TotalSeconds > TIMEOUTSECS Then failed(lang.dialogs(781))
        Catch ex As Exception
            ' Any exception, such as reading from a closed stream, is shown as a connection
            ' failure.
            failed(lang.dialogs(781))
        End Try
    End Sub

    ''' <summary>
    ''' The client is closed here, so Retry always starts from a new connection.
    ''' </summary>
    Private Sub failed(ByVal message As String)
        timerPoll.Enabled = False
        stage = stages.failed
        rfmtcpclient.Close()
        showmessage(message)
        updateRetry(BUTTON_UP)
        picRetry.Visible = True
    End Sub

    Private Sub showmessage(ByVal text As String)
        Dim bm As New Bitmap(picMessage.Width, picMessage.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(mainbackcolour)
        g.DrawString(text, ftmenubutton, stdbrushblack, New RectangleF(0, 0, bm.Width, bm.Height))
        g.Dispose()
        picMessage.Image = bm
    End Sub

    Private Sub updateRetry(ByVal buttonstate As Integer)
        Dim bm As New Bitmap(picRetry.Width, picRetry.Height)
        drawiconbutton(bm, buttonstate, lang.keyrefs(70), globalicons.tick, True, buttoncolouropt)
        picRetry.Image = bm
    End Sub

    Private Sub picRetry_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picRetry.MouseDown
        updateRetry(BUTTON_DOWN)
    End Sub

    Private Sub picRetry_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picRetry.MouseUp
        startrequest()
    End Sub

    Private Sub frmCollectRFMData_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        ' Enter retries only after a failure, so it cannot restart an attempt that is still
        ' running.
        If e.KeyCode = Keys.Enter And stage = stages.failed Then startrequest()
    End Sub

End Class
