' Shows a modal message popup with a header carrying the title, an optional icon, the message
' text, up to three option buttons below the text, and quit and home buttons. Load lays out the
' buttons from the measured text height and starts the polling timers, and Paint draws the text.
' Each way out stores a code in msgpopup.result and sets DialogResult: option n gives 2^n, quit or
' home gives 32, an RFID read gives 64 and a stable digitec status gives 128. Keys mirror the
' mouse handlers, and keydownvalue pairs each key-up with its key-down so that a release acts only
' after its press reached this form.
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.WindowsCE.Forms
Public Class frm_UIPopupMessage


#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Load starts the RFID and tick timers only when msgpopup asks for them, but always starts the
    ''' header timer. Closing stops all three.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerRFIDReady As New System.Windows.Forms.Timer
    Private WithEvents timerTickReady As New System.Windows.Forms.Timer

    Dim bmquit As Bitmap
    Dim bmhome As Bitmap
    ''' <summary>
    ''' Backing bitmaps for the option buttons. Load creates them only for options that exist, so
    ''' the others stay Nothing and drawOption skips them.
    ''' </summary>
    Dim bmoption0, bmoption1, bmoption2 As Bitmap
    ''' <summary>
    ''' Number of visible options, from 0 to 3. While it is above zero, curpos indexes the
    ''' highlighted option and stays between 0 and noofoptions - 1.
    ''' </summary>
    Dim noofoptions As Integer
    Dim curpos As Integer

#End Region

    ''' <summary>
    ''' Holds the key value of the last key-down, or Keys.Escape after a quit or home press. Key-up
    ''' and button MouseUp act only when it matches, and Load resets it to 0 so that releasing a key
    ''' pressed before this form opened does nothing.
    ''' </summary>
    Dim keydownvalue As Integer = -1

#Region " Form State Functions "

    Private Sub frm_UIPopupMessage_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Stops polling so that no tick sets msgpopup.result or DialogResult once the form is
        ' closing.
        timerRFIDReady.Enabled = False
        timerTickReady.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub
    Private Sub frm_UIPopupMessage_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim emptyargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        keydownvalue = e.KeyValue
        globals.showcursor = True ' not best place for this
        ' Escape presses the quit button and Shift+Escape presses the home button, and the
        ' matching key-up releases it. Enter and the arrow keys act only on key-up.
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then

                    picHome_MouseDown(sender, emptyargs)

                Else

                    picQuit_MouseDown(sender, emptyargs)

                End If
            Case Keys.Enter
        End Select
    End Sub
    Private Sub frm_UIPopupMessage_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim emptyargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        If keydownvalue = e.KeyValue Then ' if the up key matches the down key 
            Select Case e.KeyCode
                Case Keys.Escape
                    If e.Shift Then

                        picHome_MouseUp(sender, emptyargs)

                    Else

                        picQuit_MouseUp(sender, emptyargs)

                    End If
                Case Keys.Enter
                    ' Option n yields 2^n, so options 0, 1 and 2 return 1, 2 and 4, the same codes
                    ' a mouse release on those buttons gives.
                    msgpopup.result = 2 ^ curpos
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                Case Keys.Left
                    ' Left and Right wrap around. With three options, Left from 0 goes to 2 and
                    ' Right from 2 goes back to 0.
                    curpos -= 1
                    If curpos < 0 Then curpos = noofoptions - 1
                    drawOptions()
                Case Keys.Right
                    curpos += 1
                    If curpos >= noofoptions Then curpos = 0
                    drawOptions()
            End Select
        End If

    End Sub
    Private Sub frm_UIPopupMessage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim x, y As Integer

        Me.BackColor = mainbackcolour
        Me.Size = New Size(480, 800)

        picSeparator0.BackColor = separatorcolor
        curpos = 0
        keydownvalue = 0

        ' msgpopup.icon is a 1-based index into a vertical strip of 73-pixel icons, so icon 3 is
        ' copied from source rows 146 to 218. Zero hides the icon.
        If msgpopup.icon > 0 Then
            picIcon.Visible = True
            Dim tmpbm As New Bitmap(73, 73)
            Dim tmpg As Graphics = Graphics.FromImage(tmpbm)
            tmpg.DrawImage(My.Resources.bm_msgboxicons, New Rectangle(0, 0, 73, 73), New Rectangle(0, 73 * (msgpopup.icon - 1), 73, 73), GraphicsUnit.Pixel)

            picIcon.Image = tmpbm
        Else
            picIcon.Visible = False
        End If

        ' Counts the non-empty captions in softCaptions(0) to (3), at most three.
        countnumberofotions()

        'calculate button widths
        If noofoptions > 0 Then
            ' The 448-pixel row (480 wide less 16 on each side) is shared among the buttons with
            ' 6-pixel gaps. For three buttons, (448 - 12) / 3 rounds to 145, which places them at
            ' left 16, 167 and 318.
            x = CInt((448 - (noofoptions - 1) * 6) / noofoptions)
            ' The buttons sit 64 pixels below the measured bottom of the message text, measured in
            ' the font that Paint draws it in.
            y = wrappedtextheight(msgpopup.message, 356, ftmenubutton) + picIcon.Top + 8
            picOption0.Width = x
            picOption0.Top = y + 64
            picOption0.Left = 16
            If noofoptions > 1 Then
                picOption1.Width = x
                picOption1.Top = y + 64
                picOption1.Left = 16 + x + 6
                If noofoptions > 2 Then
                    picOption2.Width = x
                    picOption2.Top = y + 64
                    picOption2.Left = 16 + x + 6 + x + 6
                End If
            End If
        End If


        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        updateQuit(BUTTON_UP, picQuit)
        updateHome(BUTTON_UP, picHome)

        If noofoptions > 0 Then bmoption0 = New Bitmap(picOption0.Width, picOption0.Height)
        If noofoptions > 1 Then bmoption1 = New Bitmap(picOption1.Width, picOption1.Height)
        If noofoptions > 2 Then bmoption2 = New Bitmap(picOption1.Width, picOption1.Height)

        ' Drawn before the boxes are made visible. If showcursor is already set, option 0 starts
        ' highlighted because curpos is 0.
        drawOptions()

        picOption0.Visible = noofoptions > 0
        picOption1.Visible = noofoptions > 1
        picOption2.Visible = noofoptions > 2

        If msgpopup.exitonrfid Then
            timerRFIDReady.Interval = 250
            timerRFIDReady.Enabled = True
        End If

        If msgpopup.exitontick Then
            timerTickReady.Interval = 250
            timerTickReady.Enabled = True
        End If

        ' Calling the tick handler directly shows the header at once instead of after the first
        ' one-second interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub
    Private Sub timerRFIDReady_Tick() Handles timerRFIDReady.Tick
        If msgpopup.exitonrfid Then
            Dim rfidstring As String = ""
            ' Any successful read ends the popup, and the tag string itself is not used here.
            If ftdi.ReadRFID(ftdi_rfid_handle, rfidstring) Then
                msgpopup.result = 64
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
    End Sub
    Private Sub timerTickReady_Tick() Handles timerTickReady.Tick
        If msgpopup.exitontick AndAlso digitec.status = classDigiTEC.statuses.stable Then
            msgpopup.result = 128
            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If
    End Sub
    Private Sub drawOptions()

        ' Only the option at curpos is drawn pressed, and only once showcursor is set, which any
        ' key-down does. Until then every option is drawn released.
        If showcursor And curpos = 0 Then
            drawOption0(BUTTON_DOWN)
        Else
            drawOption0(BUTTON_UP)
        End If
        If showcursor And curpos = 1 Then
            drawOption1(BUTTON_DOWN)
        Else
            drawOption1(BUTTON_UP)
        End If
        If showcursor And curpos = 2 Then
            drawOption2(BUTTON_DOWN)
        Else
            drawOption2(BUTTON_UP)
        End If

    End Sub
    Private Sub frm_UIPopupMessage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim tmprectf As RectangleF

        Dim tmpbitmap As New Bitmap(371, 200)
        ' The text box starts 22 pixels right of the icon and 8 below its top, and is 356 wide.
        ' wrappedtextheight measures with the same width and font, so the buttons land under the
        ' drawn text.
        tmprectf = New RectangleF(picIcon.Left + picIcon.Width + 22, picIcon.Top + 8, 356, 400)


        e.Graphics.Clear(mainbackcolour)
        DrawStringLeftAlign(e.Graphics, msgpopup.message, ftmenubutton, sbtextonform, tmprectf)

    End Sub
    ''' <summary>
    ''' Finds the text height by drawing the text in white on a bitmap cleared to mainbackcolour,
    ''' then scanning rows downward for pixels that differ from the background. The scan stops once
    ''' the gap after the last ink row exceeds one line height (measured from "ty"), or once it
    ''' passes row 400. The result is that last ink row plus one line height, or plus half a line
    ''' height when the text contains a blank line.
    ''' </summary>
    Private Function wrappedtextheight(ByVal text As String, ByVal width As Integer, ByVal _font As Font) As Integer
        Dim tmpbitmap As New Bitmap(width, 800)
        Dim tmprect As New Rectangle(0, 0, width, 800)
        Dim g As Graphics = Graphics.FromImage(tmpbitmap)
        Dim sizef As SizeF = g.MeasureString("ty", _font)
        Dim linefound, thislinefound As Boolean
        Dim backgroundargb, row, lastinkrow As Integer
        ' A blank line or a CR LF break can leave a gap taller than one line, so the allowed gap
        ' is doubled to keep the scan from stopping before the later lines.
        If text.Contains(Microsoft.VisualBasic.vbCr & Microsoft.VisualBasic.vbCr) Or text.Contains(Microsoft.VisualBasic.vbCr & Microsoft.VisualBasic.vbLf) Then
            sizef.Height += sizef.Height

        End If
        g.Clear(mainbackcolour)
        backgroundargb = tmpbitmap.GetPixel(0, 0).ToArgb ' get background color reference
        g.DrawString(text, _font, New SolidBrush(Color.White), tmprect, New StringFormat)

        linefound = False
        row = 0
        Dim x As Integer
        While Not (linefound)
            If row > 400 Then ' no trapped losed size arguments
                linefound = True
            Else
                thislinefound = False
                ' Only the left quarter of the columns is checked, which is columns 0 to 88 for
                ' width 356. A row counts as ink when any of those pixels differs from the
                ' background.
                For x = 0 To width / 4 - 1

                    If tmpbitmap.GetPixel(x, row).ToArgb <> backgroundargb Then
                        thislinefound = True
                        lastinkrow = row

                        Exit For
                    End If

                Next
            End If
            row += 1
            ' For example, with a 20-pixel line height and the last ink at row 50, the scan ends
            ' after row 70, because 71 - 50 exceeds 20.
            If row - lastinkrow > sizef.Height Then linefound = True


        End While

        If text.Contains(Microsoft.VisualBasic.vbCr & Microsoft.VisualBasic.vbCr) Then
            Return lastinkrow + sizef.Height / 2
        Else
            Return lastinkrow + sizef.Height
        End If

    End Function
    Private Sub countnumberofotions()
        noofoptions = 0
        If msgpopup.softCaptions(0) <> "" Then noofoptions += 1
        If msgpopup.softCaptions(1) <> "" Then noofoptions += 1
        If msgpopup.softCaptions(2) <> "" Then noofoptions += 1
        If msgpopup.softCaptions(3) <> "" Then noofoptions += 1
        ' Captions are counted, not located, and buttons use indices 0 to noofoptions - 1. Four
        ' captions still give three buttons.
        If noofoptions > 3 Then noofoptions = 3
    End Sub

    ''' <summary>
    ''' Each call draws a fresh bitmap for the requested state and swaps it into the box.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim tmpimage As New Bitmap(picQuit.Width, picQuit.Height)
        Dim g As Graphics = Graphics.FromImage(tmpimage)
        drawiconbutton(tmpimage, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)

        picQuit.Image = tmpimage

    End Sub
    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim tmpimage As New Bitmap(picHome.Width, picHome.Height)
        Dim g As Graphics = Graphics.FromImage(tmpimage)
        drawiconbutton(tmpimage, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)

        picHome.Image = tmpimage

    End Sub

#End Region

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        ' Keys.Escape marks that the press started on this button, so MouseUp acts only after a
        ' matching MouseDown or Escape.
        keydownvalue = Keys.Escape
        updateQuit(BUTTON_DOWN, picQuit)
    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp

        ' A MouseUp does nothing unless the matching press happened in this form and no later
        ' key-down has replaced keydownvalue.
        If keydownvalue = Keys.Escape Then
            ' Quit and home both return 32 with DialogResult.Cancel. Home is told apart only by
            ' menus.quittomeasurementdisplay.
            msgpopup.result = 32
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        ' headerbitmap is shared state, redrawn every second with this popup's title.
        drawHeader(headerbitmap, msgpopup.title, False, Not (frmBlankScreen.timerDrawInfoHeader.Enabled))
        picHeader.Image = headerbitmap
    End Sub
    Private Sub picOption_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption0.MouseDown, picOption1.MouseDown, picOption2.MouseDown
        Dim optionnumber As Integer

        ' Each option box's Tag holds its index, which selects both the button to redraw and the
        ' result code.
        optionnumber = CType(sender, PictureBox).Tag

        Select Case optionnumber
            Case 0
                drawOption0(BUTTON_DOWN)
            Case 1
                drawOption1(BUTTON_DOWN)
            Case 2
                drawOption2(BUTTON_DOWN)
        End Select


    End Sub
    Private Sub picOption_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picOption0.MouseUp, picOption1.MouseUp, picOption2.MouseUp
        Dim optionnumber As Integer

        optionnumber = CType(sender, PictureBox).Tag

        Select Case optionnumber
            Case 0
                drawOption0(BUTTON_UP)
            Case 1
                drawOption1(BUTTON_UP)
            Case 2
                drawOption2(BUTTON_UP)
        End Select

        ' Releasing on the index of a hidden option closes nothing. Otherwise the result is
        ' 2^index.
        If optionnumber < noofoptions Then
            msgpopup.result = 2 ^ optionnumber
            Me.DialogResult = Windows.Forms.DialogResult.OK

        End If

    End Sub
    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        keydownvalue = Keys.Escape
        updateHome(BUTTON_DOWN, picHome)
    End Sub
    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        If keydownvalue = Keys.Escape Then
            menus.quittomeasurementdisplay = True
            msgpopup.result = 32
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If
    End Sub

    Private Sub picQuit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picQuit.Click

    End Sub

    ''' <summary>Option n: its caption and icon (msgpopup.softIcons) on bmoptionN.</summary>
    Private Sub drawOption(ByVal n As Integer, ByVal bm As Bitmap, ByVal pic As PictureBox, ByVal buttonstate As Integer)
        ' drawOptions calls this for all three slots, so any option without a bitmap is skipped
        ' here.
        If bm Is Nothing Then Exit Sub
        drawiconbutton(bm, buttonstate, msgpopup.softCaptions(n), msgpopup.softIcons(n), True, buttoncolouropt)
        pic.Image = bm
        pic.Refresh()
    End Sub
    Private Sub drawOption0(ByVal buttonstate As Integer)
        drawOption(0, bmoption0, picOption0, buttonstate)
    End Sub
    Private Sub drawOption1(ByVal buttonstate As Integer)
        drawOption(1, bmoption1, picOption1, buttonstate)
    End Sub
    Private Sub drawOption2(ByVal buttonstate As Integer)
        drawOption(2, bmoption2, picOption2, buttonstate)
    End Sub
End Class
