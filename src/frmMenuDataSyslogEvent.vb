''' <summary>
''' Shows the details of one syslog event, which the caller supplies through the five public string
''' fields, and paints them straight onto the form in the Paint handler. Load sets the colours and
''' draws the back and home buttons in their up state. It then paints the header once and starts a
''' one-second timer that redraws it until the form closes. Escape mirrors the buttons: plain Escape
''' acts as back and Shift+Escape as home, with KeyDown drawing the pressed look and KeyUp acting.
''' Both buttons set DialogResult.OK, and home also sets menus.quittomeasurementdisplay.
''' </summary>
Public Class frmMenuDataSyslogEvent

    ''' <summary>
    ''' Paint reads these fields as given, with no parsing, so they must be set before the form is
    ''' first painted.
    ''' </summary>
    Public eventdate As String
    Public eventtime As String
    Public eventtype As String
    Public eventuser As String
    Public eventtext As String

    Private Sub frmMenuToolsSyslogEvent_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops the timer so no tick redraws the header while the form is closing.
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenuToolsSyslogOptionsEvent_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim grfx As Graphics = Me.CreateGraphics

        Me.BackColor = mainbackcolour

        picSeparator.BackColor = separatorcolor

        updateQuit(BUTTON_UP, picQuit)
        updateHome(BUTTON_UP, picHome)

        ' Calls the tick handler directly so the header appears at once rather than after the
        ' first one-second interval.
        timerUpdateHeader_Tick(sender, e)

        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

        grfx.Dispose()
    End Sub

    Private Sub frmMenuToolsSyslogOptionsEvent_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
       
        Dim rect As RectangleF
        Dim displaystring As String

        ' Rows start at y=94 and step 38 pixels, so the user row is at 132, the type row at 170
        ' and the text at 208; labels sit at x=24 and values at x1=128.
        Dim y As Integer = 94
        Dim x As Integer = 24
        Dim x1 As Integer = 128
        Dim x2 As Integer = 248
        Dim x3 As Integer = 352

        e.Graphics.DrawString(lang.names(136), ftmenuvalue, stdbrushblack, x, y)
        e.Graphics.DrawString(eventdate, ftmenuwesternvalue, stdbrushblack, x1, y)
        e.Graphics.DrawString(lang.names(89), ftmenuvalue, stdbrushblack, x2, y)
        e.Graphics.DrawString(eventtime, ftmenuwesternvalue, stdbrushblack, x3, y)
        y += 38

        e.Graphics.DrawString(lang.names(200) & ":", ftmenuvalue, stdbrushblack, x, y)
        displaystring = eventuser
        ' Passes trimstring a fixed width of 480 - 128 - 8 = 344 pixels, independent of the form's
        ' actual width.
        trimstring(e.Graphics, ftmenuwesternvalue, displaystring, "...", 480 - x1 - 8)
        e.Graphics.DrawString(displaystring, ftmenuwesternvalue, stdbrushblack, x1, y)
        y += 38

        e.Graphics.DrawString(lang.names(199) & ":", ftmenuvalue, stdbrushblack, x, y)
        e.Graphics.DrawString(eventtype, ftmenuwesternvalue, stdbrushblack, x1, y)
        y += 38

        ' The text box spans from x1 to 8 pixels short of the form's right edge and is 200 pixels
        ' tall, so long event text wraps inside it.
        rect = New RectangleF(x1, y, Me.Width - x1 - 8, 200)
        e.Graphics.DrawString(lang.names(201) & ":", ftmenuvalue, stdbrushblack, x, y)
        DrawStringLeftAlign(e.Graphics, eventtext, ftmenuwesternvalue, stdbrushblack, rect)

    End Sub

    Private Sub frmMenuToolsSyslogOptionsEvent_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape ' previous menu
                ' Handlers are called with Nothing because their bodies never read sender or e.
                If e.Shift = True Then
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
        End Select
    End Sub

    Private Sub frmMenuToolsSyslogOptionsEvent_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        Dim args As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape ' Previous menu
                ' The action happens on key release, matching the mouse-up behaviour of the
                ' buttons.
                If e.Shift = True Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
        End Select
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Each tick redraws the shared headerbitmap and reassigns it to picHeader.
        drawHeader(headerbitmap, lang.names(196), False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)

        ' A fresh bitmap sized to the picture box is drawn for each state change and handed to
        ' replaceimage.
        Dim bitmapquit As New Bitmap(picQuit.Width, picQuit.Height)
        Dim grfxquit As Graphics = Graphics.FromImage(bitmapquit)

        drawiconbutton(bitmapquit, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        grfxquit.Dispose()

        replaceimage(picQuit, bitmapquit)

    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)

        Dim bitmaphome As New Bitmap(picHome.Width, picHome.Height)
        Dim grfxhome As Graphics = Graphics.FromImage(bitmaphome)

        drawiconbutton(bitmaphome, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        grfxhome.Dispose()

        replaceimage(picHome, bitmaphome)
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(BUTTON_DOWN, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' On a form shown with ShowDialog, setting DialogResult closes it.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(BUTTON_DOWN, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' The flag is set before DialogResult, so it is already in place when the form closes.
        menus.quittomeasurementdisplay = True
        Me.DialogResult = DialogResult.OK
    End Sub


End Class
