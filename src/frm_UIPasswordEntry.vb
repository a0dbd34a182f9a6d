''' <summary>
''' The PIN pad: header, caption, the digits entered shown masked, keys 0-9, Back and Enter, an
''' optional Change key, Quit and Home. A tag read on the RFID reader logs its holder in when
''' allowrfid and allowoverride are set (as frm_UIAlphaEntry.timerRFID_Tick does).
''' </summary>
Public Class frm_UIPasswordEntry
    Inherits frm_UIDialogBase

    Public Enum passwordentryresult
        quit = PASSWORDENTRY_QUIT
        enter = PASSWORDENTRY_ENTER
        change = PASSWORDENTRY_CHANGE
    End Enum

    ''' <summary>
    ''' Reset to "" by startdialog and read by the caller after the pad closes.
    ''' </summary>
    Public enteredpin As String = ""
    ''' <summary>
    ''' The maximum number of digits accepted. drawvalue shows at least this many positions.
    ''' </summary>
    Public pinlen As Byte = 4
    Public title As String = ""
    Public caption As String = ""
    Public allowrfid As Boolean
    ''' <summary>
    ''' RFID polling runs only when this and allowrfid are both set.
    ''' </summary>
    Public allowoverride As Boolean = True
    Public showchange As Boolean
    ''' <summary>Set when the pad is opened by a held button; its release is not taken as a key.</summary>
    Public buttonheld As Boolean
    Public result As passwordentryresult
    ''' <summary>True when a tag closed the pad; users.loggedin then holds its member.</summary>
    Public loggedinrfid As Boolean

    ''' <summary>
    ''' These indexes continue after the digit keys 0-9 and serve both as pads indexes and as the
    ''' Tag values.
    ''' </summary>
    Private Const KEYBACK As Integer = 10
    Private Const KEYENTER As Integer = 11
    Private Const KEYCHANGE As Integer = 12
    Private picCaption As New PictureBox
    Private picValue As New PictureBox
    ''' <summary>
    ''' Holds indexes 0 to KEYCHANGE, so 13 keys.
    ''' </summary>
    Private pads(KEYCHANGE) As PictureBox
    ''' <summary>
    ''' -1 means no key on this pad is pressed.
    ''' </summary>
    Private pressed As Integer = -1
    Private WithEvents timerRFID As New Timer

    Public Sub New()
        quitheldhome = False
        picCaption.SetBounds(16, 90, 448, 44)
        picValue.SetBounds(16, 138, 448, 76)
        ' Keys 1-9 in three rows, then Back, 0 and Enter; each 144 x 76 with 8 pixel gaps.
        For i As Integer = 0 To KEYCHANGE
            pads(i) = New PictureBox
            ' The key index stored in Tag is read back by the mouse handlers.
            pads(i).Tag = i
            AddHandler pads(i).MouseDown, AddressOf key_MouseDown
            AddHandler pads(i).MouseUp, AddressOf key_MouseUp
            Controls.Add(pads(i))
        Next
        For i As Integer = 1 To 9
            ' Keys 1-9 go left to right and top to bottom; for example i=5 is column 1, row 1, at
            ' x 168, y 314.
            pads(i).SetBounds(16 + 152 * ((i - 1) Mod 3), 230 + 84 * ((i - 1) \ 3), 144, 76)
        Next
        pads(KEYBACK).SetBounds(16, 482, 144, 76)
        pads(0).SetBounds(168, 482, 144, 76)
        pads(KEYENTER).SetBounds(320, 482, 144, 76)
        ' The Change key spans the full width below the rows; startdialog hides it unless
        ' showchange is set.
        pads(KEYCHANGE).SetBounds(16, 590, 448, 76)
        Controls.AddRange(New Control() {picCaption, picValue})
        ' The reader is polled every 250 ms while the timer runs.
        timerRFID.Interval = 250
    End Sub

    Protected Overrides Function headertitle() As String
        Return title
    End Function

    Protected Overrides Sub startdialog()
        ' result starts as quit, so any close other than through finish reports quit.
        result = passwordentryresult.quit
        loggedinrfid = False
        enteredpin = ""
        pressed = -1
        pads(KEYCHANGE).Visible = showchange
        For i As Integer = 0 To KEYCHANGE
            drawkey(i, BUTTON_UP)
        Next
        Dim bm As New Bitmap(picCaption.Width, picCaption.Height)
        Using g As Graphics = Graphics.FromImage(bm)
            g.Clear(mainbackcolour)
            g.DrawString(caption, ftmenuvalue, sbtextonform, 0, 4)
        End Using
        picCaption.Image = bm
        drawvalue()
        ' Both flags must be set for the reader to be polled.
        timerRFID.Enabled = allowrfid And allowoverride
    End Sub

    ''' <summary>Quit and Home leave result quit; Home also closes every level.</summary>
    Protected Overrides Sub quit(ByVal home As Boolean)
        ' result stays quit as startdialog set it; Home only adds the flag for the levels above.
        If home Then menus.quittomeasurementdisplay = True
    End Sub

    Private Sub frm_UIPasswordEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops polling so no tick reads the reader once the pad is closing.
        timerRFID.Enabled = False
    End Sub

    Private Sub drawkey(ByVal index As Integer, ByVal state As Integer)
        Dim bm As New Bitmap(pads(index).Width, pads(index).Height)
        Select Case index
            Case 0 To 9
                ' Digit keys are drawn here from the blank face, with the digit centred on it.
                drawblankbutton(bm, bmbuttonsblank(buttoncolouropt, state))
                Using g As Graphics = Graphics.FromImage(bm), sf As New StringFormat
                    sf.Alignment = StringAlignment.Center
                    sf.LineAlignment = StringAlignment.Center
                    g.DrawString(index.ToString, ftmenubutton, If(state = BUTTON_DISABLED, sbdisabledtext, sbenabledtext), New RectangleF(0, 0, bm.Width, bm.Height), sf)
                End Using
            Case KEYBACK
                drawbuttonwithimageright(bm, lang.keyrefs(15), MENUICONS_BACKSPACE, state, True)
            Case KEYENTER
                drawbuttonwithimageright(bm, lang.keyrefs(54), MENUICONS_GREENTICK, state, True)
            Case KEYCHANGE
                drawiconbutton(bm, state, lang.keyrefs(53), globalicons.settings, True, buttoncolouropt)
        End Select
        pads(index).Image = bm
    End Sub

    ''' <summary>One mark per digit entered, then a dash for each digit still to come.</summary>
    Private Sub drawvalue()
        Dim bm As New Bitmap(picValue.Width, picValue.Height)
        Dim text As String = ""
        ' Math.Max keeps every entered digit visible. For example, pinlen 4 with 2 digits entered
        ' gives "* * - -".
        For i As Integer = 1 To Math.Max(pinlen, enteredpin.Length)
            text &= If(i <= enteredpin.Length, "*", "-") & " "
        Next
        Using g As Graphics = Graphics.FromImage(bm), sf As New StringFormat
            sf.Alignment = StringAlignment.Center
            sf.LineAlignment = StringAlignment.Center
            g.Clear(Color.Black)
            ' Trim drops the trailing space that the loop adds after the last mark.
            g.DrawString(text.Trim, ftmenuvalue, Brushes.White, New RectangleF(0, 0, bm.Width, bm.Height), sf)
        End Using
        picValue.Image = bm
    End Sub

    Private Sub key_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        pressed = CInt(CType(sender, PictureBox).Tag)
        drawkey(pressed, BUTTON_DOWN)
    End Sub

    Private Sub key_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim index As Integer = CInt(CType(sender, PictureBox).Tag)
        ' Every release redraws its key up, even when it does not count.
        drawkey(index, BUTTON_UP)
        ' Only a key pressed on this pad counts, so the release of a held button is ignored.
        If index = pressed Then keyaction(index)
        ' Reset so that a following release without a matching press on this pad is ignored.
        pressed = -1
    End Sub

    Private Sub keyaction(ByVal index As Integer)
        Select Case index
            Case 0 To 9
                ' Digits past pinlen are dropped, but the display is still redrawn.
                If enteredpin.Length < pinlen Then enteredpin &= index.ToString
                drawvalue()
            Case KEYBACK
                ' Back on an empty PIN does nothing.
                If enteredpin.Length > 0 Then enteredpin = enteredpin.Substring(0, enteredpin.Length - 1)
                drawvalue()
            Case KEYENTER, KEYCHANGE
                ' Enter and Change need at least one digit; with none, the pad stays open.
                If enteredpin <> "" Then finish(If(index = KEYENTER, passwordentryresult.enter, passwordentryresult.change))
        End Select
    End Sub

    Private Sub finish(ByVal r As passwordentryresult)
        result = r
        ' DialogResult OK closes the modal pad, and result tells the caller which key finished it.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frm_UIPasswordEntry_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        Select Case e.KeyCode
            Case Windows.Forms.Keys.D0 To Windows.Forms.Keys.D9
                ' Keyboard keys skip the pressed check and go straight to keyaction. Change has no
                ' keyboard key.
                keyaction(e.KeyCode - Windows.Forms.Keys.D0)
            Case Windows.Forms.Keys.NumPad0 To Windows.Forms.Keys.NumPad9
                keyaction(e.KeyCode - Windows.Forms.Keys.NumPad0)
            Case Windows.Forms.Keys.Back
                keyaction(KEYBACK)
            Case Windows.Forms.Keys.Enter
                keyaction(KEYENTER)
        End Select
    End Sub

    Private Sub timerRFID_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerRFID.Tick
        ' The timer is stopped during the read so ticks cannot overlap. It is restarted at the end
        ' unless a known tag closed the pad.
        timerRFID.Enabled = False
        Dim rfidtag As String = ""
        If ftdi.ReadRFID(ftdi_rfid_handle, rfidtag) Then
            Dim id As Integer = 0
            ' findtagid writes its answer into id by reference.
            users.findtagid(rfidtag, id)
            ' findtagid gives one more than the member index, 0 for an unknown tag.
            If id > 0 Then
                users.loggedin = id - 1
                loggedinrfid = True
                ' A tag finishes as enter even with no PIN typed; callers tell the two apart by
                ' loggedinrfid.
                finish(passwordentryresult.enter)
                Exit Sub
            End If
        End If
        ' Polling resumes after a failed read or an unknown tag.
        timerRFID.Enabled = True
    End Sub
End Class
