''' <summary>
''' The number keypad of numin: caption and value box, the note, digits, decimal point, sign and
''' exponent keys (greyed when not allowed), Back (held: clear) and Select. A value Select refuses
''' stays on the screen with the allowed range shown.
''' </summary>
Public Class frm_UINumericEntry
    Inherits frm_UIDialogBase

    ''' <summary>
    ''' The value box sits just right of the caption, which OnPaint right-aligns to end at x 170,
    ''' and drawvalue replaces its image on every change.
    ''' </summary>
    Protected WithEvents picValue As New PictureBox
    ''' <summary>
    ''' One PictureBox for each distinct key, in padkeys order, with blank cells and repeated cells
    ''' left out.
    ''' </summary>
    Private pad As New List(Of PictureBox)
    ''' <summary>
    ''' Runs only while Back is held down. If it ticks before the release, the whole value is
    ''' cleared instead of one character being removed.
    ''' </summary>
    Private WithEvents timerBackHeld As New Timer
    ''' <summary>
    ''' The key that took the last accepted MouseDown. A MouseUp acts only on this same box, so
    ''' pressing one key and releasing on another does nothing.
    ''' </summary>
    Private pressedkey As PictureBox
    ' The pad row by row, four columns; a key repeated spans those columns (B Back, S Select,
    ' - the sign key).
    Private Shared ReadOnly padkeys() As String = {"7", "8", "9", "E", "4", "5", "6", "-", "1", "2", "3", ".", "0", "0", "0", "", "B", "B", "S", "S"}

    Public Sub New()
        picValue.SetBounds(193, 124, 271, 56)
        Controls.Add(picValue)
        For i As Integer = 0 To padkeys.Length - 1
            ' Skips the blank cell and any cell that repeats its left neighbour in the same row (i
            ' Mod 4 > 0 keeps the check inside the row). Only the first cell of a run makes a key.
            If padkeys(i) = "" Or (i Mod 4 > 0 AndAlso padkeys(i) = padkeys(i - 1)) Then Continue For
            Dim cols As Integer = 1
            ' Counts the run to the right within the row. For example, i=12 ("0") takes cells 13
            ' and 14 and stops at 15 (""), so cols=3; i=16 ("B") gives cols=2.
            Do While i + cols < padkeys.Length AndAlso (i + cols) Mod 4 > 0 AndAlso padkeys(i + cols) = padkeys(i)
                cols += 1
            Loop
            Dim p As New PictureBox
            ' Cells are 114 pixels apart across and 84 down, with an 8 pixel gap. The 0 key at
            ' i=12 lands at x 16, y 276+84*3=528, and is 114*3-8=334 wide.
            p.SetBounds(16 + 114 * (i Mod 4), 276 + 84 * (i \ 4), 114 * cols - 8, 76)
            ' The key letter in Tag is what allowed, drawkey and press switch on.
            p.Tag = padkeys(i)
            AddHandler p.MouseDown, AddressOf key_MouseDown
            AddHandler p.MouseUp, AddressOf key_MouseUp
            pad.Add(p)
        Next
        Controls.AddRange(pad.ToArray)
        timerBackHeld.Interval = 1000
    End Sub

    Protected Overrides Function headertitle() As String
        Return numin.title
    End Function

    Protected Overrides Sub startdialog()
        ' numin.start must come before the drawing, since drawkey (through allowed) and drawvalue
        ' read numin's flags and text.
        numin.start()
        pressedkey = Nothing
        For Each p As PictureBox In pad
            ' Asking for the up state still greys keys that numin does not allow, because drawkey
            ' overrides the state.
            drawkey(p, BUTTON_UP)
        Next
        drawvalue()
    End Sub

    Protected Overrides Sub quit(ByVal home As Boolean)
        numin.quit(home)
    End Sub

    ''' <summary>
    ''' Only ".", "-" and "E" can be refused; digits, Back and Select always count as allowed.
    ''' </summary>
    Protected Overridable Function allowed(ByVal k As String) As Boolean
        Select Case k
            Case "." : Return numin.allowdecimal
            Case "-" : Return numin.allowpolarity
            Case "E" : Return numin.allowexponent
        End Select
        Return True
    End Function

    Private Sub drawkey(ByVal p As PictureBox, ByVal buttonstate As Integer)
        Dim k As String = p.Tag
        ' A refused key is drawn disabled whatever state the caller asks for.
        If Not allowed(k) Then buttonstate = BUTTON_DISABLED
        Select Case k
            Case "B" : drawiconbutton(p, buttonstate, lang.keyrefs(15), MENUICONS_BACKSPACE, False, buttoncolouropt)
            Case "S" : drawiconbutton(p, buttonstate, lang.keyrefs(8), MENUICONS_GREENTICK, False, buttoncolouropt)
            Case "-" : drawiconbutton(p, buttonstate, "+/-", 0, True, buttoncolouropt)
            Case Else : drawiconbutton(p, buttonstate, k, 0, True, buttoncolouropt)
        End Select
        p.Refresh()
    End Sub

    ''' <summary>The start value white on black until the first key, then black on the form colour.</summary>
    Protected Sub drawvalue()
        Dim bm As New Bitmap(picValue.Width, picValue.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim untouched As Boolean = valueuntouched()
        g.Clear(If(untouched, Color.Black, mainbackcolour))
        g.DrawRectangle(New Pen(sbtextonform.Color), 0, 0, bm.Width - 1, bm.Height - 1)
        ' Centres the text vertically by the height of "0", so the position does not depend on the
        ' characters shown.
        g.DrawString(valuetext(), ftmenuvalue, If(untouched, brushwhite, sbtextonform), 8, (bm.Height - g.MeasureString("0", ftmenuvalue).Height) / 2)
        g.Dispose()
        picValue.Image = bm
        ' Invalidates the form so OnPaint redraws the caption, the note and any refusal text along
        ' with the box.
        Invalidate()
    End Sub

    Protected Overridable Function valuetext() As String
        Return numin.text
    End Function

    Protected Overridable Function valueuntouched() As Boolean
        Return numin.defaulttext
    End Function

    ''' <summary>The caption left of the value box, the note under it and, in red, why Select refused.</summary>
    Protected Overridable Function texts() As String()
        ' OnPaint reads these by position: 0 caption, 1 note, 2 refusal text. Subclasses must keep
        ' all three entries.
        Return New String() {numin.caption, numin.note, If(numin.refused, numin.rangetext(), "")}
    End Function

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim t() As String = texts()
        Dim size As SizeF = e.Graphics.MeasureString(t(0), ftmenuvalue)
        e.Graphics.DrawString(t(0), ftmenuvalue, sbtextonform, 170 - size.Width, 140)
        If t(1) <> "" Then e.Graphics.DrawString(t(1), ftmenuvalue, sbtextonform, 192, 196)
        If t(2) <> "" Then e.Graphics.DrawString(t(2), ftmenuvalue, New SolidBrush(COLOUR_HEADER_DANGER), 192, 230)
    End Sub

    ''' <summary>A key of the pad or keyboard: B Back, S Select, else numin.keyin.</summary>
    Protected Overridable Sub press(ByVal k As String)
        Select Case k
            Case "B" : numin.backspace()
            Case "S"
                ' When enter accepts, DialogResult OK closes the dialog and the redraw is skipped.
                ' When it refuses, control falls through to drawvalue, and the repaint shows
                ' numin.rangetext in red.
                If numin.enter() Then
                    DialogResult = Windows.Forms.DialogResult.OK
                    Exit Sub
                End If
            Case Else : numin.keyin(k)
        End Select
        drawvalue()
    End Sub

    ''' <summary>Back held.</summary>
    Protected Overridable Sub clearvalue()
        numin.clear()
    End Sub

    Private Sub key_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim p As PictureBox = sender
        ' A refused key neither records pressedkey nor redraws, so its MouseUp also fails the
        ' pressedkey check.
        If Not allowed(p.Tag) Then Exit Sub
        pressedkey = p
        drawkey(p, BUTTON_DOWN)
        ' Setting Enabled to True starts a fresh 1000 ms countdown, and only for Back.
        timerBackHeld.Enabled = (p.Tag = "B")
    End Sub

    Private Sub key_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        ' The timer is stopped on every release, so a short Back press only removes one character.
        timerBackHeld.Enabled = False
        ' A release on a different key, or after the hold timer has already cleared pressedkey, is
        ' ignored.
        If Not pressedkey Is sender Then Exit Sub
        pressedkey = Nothing
        drawkey(sender, BUTTON_UP)
        ' press comes after the redraw, because it may close the dialog.
        press(CType(sender, PictureBox).Tag)
    End Sub

    Private Sub timerBackHeld_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerBackHeld.Tick
        timerBackHeld.Enabled = False
        If Not pressedkey Is Nothing Then drawkey(pressedkey, BUTTON_UP)
        ' Clearing pressedkey means the later release of Back does not also remove a character.
        pressedkey = Nothing
        clearvalue()
        drawvalue()
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.D0 To Keys.D9
                ' The key code offset gives the digit, for example Keys.D7 - Keys.D0 = 7.
                press(CStr(e.KeyCode - Keys.D0))
            Case Keys.NumPad0 To Keys.NumPad9
                press(CStr(e.KeyCode - Keys.NumPad0))
            Case Keys.OemPeriod, Keys.Decimal
                press(".")
            Case Keys.OemMinus, Keys.Subtract
                press("-")
            Case Keys.E
                press("E")
            Case Keys.Back
                press("B")
            Case Keys.Enter
                press("S")
        End Select
        MyBase.OnKeyUp(e)
    End Sub
End Class
