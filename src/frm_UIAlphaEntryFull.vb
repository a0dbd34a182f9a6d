''' <summary>
''' An on-screen keyboard dialog that edits the string in alphain.text and reports the outcome
''' through alphain.action and DialogResult. Load chooses the full or restricted key tables, strips
''' restricted characters from the starting text, draws every button into its bitmap, and starts the
''' header timer and, optionally, the RFID timer. The letter and number picture boxes get their
''' captions from their control names through keycaption. Their handlers insert at the caret of
''' txtValue and share the state in shiftopt, caselock, charset and defaulttext. Hardware keys reach
''' the same handlers through KeyDown and KeyUp. Timers add hold behaviour: a held key swaps in a
''' secondary character, a held backspace clears the text, a held case key locks upper case, and the
''' RFID timer can fill in a member name and close the form.
''' </summary>
Public Class frm_UIAlphaEntryFull

    ''' <summary>
    ''' Each timer is one-shot in practice. Every Tick handler here (the header timer aside)
    ''' disables its own timer first, so a hold fires once rather than repeating.
    ''' </summary>
    Private WithEvents timerKeyHeld As New System.Windows.Forms.Timer
    Private WithEvents timerBackspaceHeld As New System.Windows.Forms.Timer
    Private WithEvents timerCaseHeld As New System.Windows.Forms.Timer
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    Private WithEvents timerRFID As New System.Windows.Forms.Timer

    Private bmquit As Bitmap
    Private bmhome As Bitmap
    Private bmcase As Bitmap
    Private bmcharset As Bitmap
    Private bmbackspace As Bitmap
    Private bmselect As Bitmap
    ''' <summary>
    ''' Off-screen canvas for the title bar, redrawn once a second by timerUpdateHeader_Tick.
    ''' </summary>
    Private headerbitmap As New Bitmap(480, 78)

    ''' <summary>
    ''' True while txtValue still shows the untouched starting text. That text has inverted colours,
    ''' and ifdefault either clears it on the first edit or keeps it when the caret is only moved.
    ''' </summary>
    Private defaulttext As Boolean
    Private keyindex As Integer
    ''' <summary>
    ''' Character to write when timerKeyHeld fires, paired with keyheldpic, the key whose image is
    ''' released afterwards.
    ''' </summary>
    Private keyheld As Char
    Private keyheldpic As PictureBox
    ''' <summary>
    ''' Used as the first index into keyopts and numopts: 0 selects the upper table row set and 1
    ''' the lower. Flipping it with Xor 1 relies on these two values.
    ''' </summary>
    Private shiftopt As Integer = SHIFTOPT_LOWER
    Const SHIFTOPT_UPPER As Byte = 0
    Const SHIFTOPT_LOWER As Byte = 1
    ''' <summary>
    ''' Three-step lock. A long press moves OFF to WAITING, the release after it moves WAITING to
    ''' LOCKED, and the next release returns to OFF. With OFF, an upper shift lasts for one key
    ''' only.
    ''' </summary>
    Private caselock As Byte
    Const CASELOCK_OFF As Byte = 0
    Const CASELOCK_WAITING As Byte = 1
    Const CASELOCK_LOCKED As Byte = 2
    Private charset As Byte
    Const CHARSET_LETTERS As Byte = 0
    Const CHARSET_NUMBERS As Byte = 1
    ''' <summary>
    ''' Characters removed from the starting text on Load when alphain.allowfilerestricted is False.
    ''' The restricted tables also have no keys that produce these characters.
    ''' </summary>
    Private restrictedcharacters As String = "\/:*?<>|"
    Private keyopt As Integer = 0
    ''' <summary>
    ''' Indexed (shift, row). Each string is one keyboard row whose characters map to key columns A,
    ''' B, C and so on. The fourth row gives key A4 "&lt;", B4 a space and C4 "&gt;".
    ''' </summary>
    Private keyoptsfull As String(,) = New String(,) {
        {"QWERTYUIOP", "ASDFGHJKL;", "ZXCVBNM,./", "< >"},
        {"qwertyuiop", "asdfghjkl;", "zxcvbnm,./", "< >"}
    }
    Private keyoptsrestricted As String(,) = New String(,) {
        {"QWERTYUIOP", "ASDFGHJKL;", "ZXCVBNM,.-", "< >"},
        {"qwertyuiop", "asdfghjkl;", "zxcvbnm,.-", "< >"}
    }
    ''' <summary>
    ''' Points at either keyoptsfull or keyoptsrestricted. It is set in Load and must be set before
    ''' any key is drawn.
    ''' </summary>
    Private keyopts As String(,)
    'keyhelds - the secondary characters associated with each key
    Private keyhelds As String() = New String() {"1234567890", "          ", "          ", "   "}
    ''' <summary>
    ''' Number pad tables, indexed (shift, row) like keyopts. Columns A to E map to the five
    ''' characters of each string.
    ''' </summary>
    Private numoptsfull As String(,) = New String(,) {
    {"<789#", ">456@", "0123*"},
    {"+789?", "-456%", "0123."}
}

    Private numoptsrestricted As String(,) = New String(,) {
    {"+789#", "-456@", "0123="},
    {"+789#", "-456%", "0123."}
}

    Private numopts As String(,)

    Private Sub frm_UIAlphaEntryFull_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
        timerRFID.Enabled = False
    End Sub

    Private Sub frm_UIAlphaEntryFull_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim myargs As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape 'esc
                If e.Shift Then
                    picHome_MouseDown(sender, myargs)
                Else
                    picQuit_MouseDown(sender, myargs)
                End If
            Case Keys.Enter  'enter
                picSelect_MouseDown(sender, myargs)
            Case Keys.Back  'backspace
                picBackspace_MouseDown(sender, myargs)
            Case Keys.Left, Keys.Right ' left/right arrow
                If defaulttext Then
                    ifdefault(False)
                    If e.KeyCode = Keys.Left Then
                        txtValue.SelectionStart = 0
                    Else
                        txtValue.SelectionStart = txtValue.Text.Length
                    End If
                End If
            Case Else
                If defaulttext Then
                    ifdefault(True)
                End If
        End Select
    End Sub

    Private Sub frm_UIAlphaEntryFull_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim myargs As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape 'esc
                If e.Shift Then
                    picHome_MouseUp(sender, myargs)
                Else
                    picQuit_MouseUp(sender, myargs)
                End If
            Case Keys.Enter  'enter
                picSelect_MouseUp(sender, myargs)
            Case Keys.Back  'backspace
                picBackspace_MouseUp(sender, myargs)
        End Select
    End Sub

    Private Sub frm_UIAlphaEntryFull_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.BackColor = mainbackcolour
        picSeparator0.BackColor = separatorcolor
        picSeparator1.BackColor = separatorcolor
        picSeparator2.BackColor = separatorcolor

        caselock = CASELOCK_OFF
        ' CInt(True) is -1 in VB, so a True lcase gives 1 (SHIFTOPT_LOWER) and False gives 0
        ' (SHIFTOPT_UPPER).
        shiftopt = -CInt(alphain.lcase)
        defaulttext = True

        charset = CHARSET_LETTERS

        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        bmhome = New Bitmap(picHome.Width, picHome.Height)
        bmcase = New Bitmap(picCase.Width, picCase.Height)
        bmcharset = New Bitmap(picCharset.Width, picCharset.Height)
        bmbackspace = New Bitmap(picBackspace.Width, picBackspace.Height)
        bmselect = New Bitmap(picSelect.Width, picSelect.Height)

        ' The full tables allow "/" on the letter pad and "<", ">" and "*" on the number pad. The
        ' restricted tables put "-", "+" and "=" in those places.
        If alphain.allowfilerestricted Then
            keyopts = keyoptsfull
            numopts = numoptsfull
        Else
            keyopts = keyoptsrestricted
            numopts = numoptsrestricted
            Dim i As Integer = 0
            ' The index moves on only when nothing was removed, so consecutive restricted
            ' characters are all caught. For example, "a:/b" becomes "ab".
            Do While i < alphain.text.Length
                If restrictedcharacters.IndexOf(alphain.text.Substring(i, 1)) >= 0 Then
                    alphain.text = alphain.text.Remove(i, 1)
                Else
                    i += 1
                End If
            Loop
        End If

        ' Visibility must be set before initialisekeyboard(True) draws both pads, so that only the
        ' letter pad shows at first.
        hideshowbuttons()

        updateQuitButton(BUTTON_UP)
        updateHomeButton(BUTTON_UP)
        updateSelectButton(BUTTON_UP)
        updateBackspaceButton(BUTTON_UP)
        updateCase(BUTTON_UP)
        updateCharsetButton(BUTTON_UP)

        initialisekeyboard(True)

        picSelect.Image = bmselect

        ' The starting text shows white on black until ifdefault switches it to the form colours.
        txtValue.Text = alphain.text

        txtValue.BackColor = Color.Black
        txtValue.ForeColor = Color.White
        txtValue.Font = ftmenuvalue
        txtValue.SelectionStart = txtValue.Text.Length

        picValueBack.BackColor = Color.Black

        If alphain.allowrfid Then
            timerRFID.Enabled = True
            alphain.loggedinrfid = False
        Else
            timerRFID.Enabled = False
        End If

        ' One call now paints the header at once, so it does not stay blank for the first 1000 ms
        ' interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Whitelist for hardware typing. Uppercase is allowed only with allowcase, and "*?&lt;&gt;/"
    ''' only when allowfilerestricted is True. Once the length reaches maxtextlen, every key is
    ''' blocked.
    ''' </summary>
    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtValue.KeyPress
        Dim allowedletters As String
        If alphain.allowfilerestricted Then
            allowedletters = "abcdefghijklmnopqrstuvwxyz.,#!'£$%^&*?()[]<>/0123456789+- "
        Else
            allowedletters = "abcdefghijklmnopqrstuvwxyz.,#!'£$%^&()[]0123456789+- "
        End If
        If alphain.allowcase Then
            allowedletters = allowedletters & allowedletters.ToUpper
        End If

        If allowedletters.IndexOf(e.KeyChar) = -1 Then
            e.Handled = True
        End If
        ' Checked after the whitelist, so even an allowed character is refused once the text is
        ' full.
        If txtValue.Text.Length >= alphain.maxtextlen Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' With full=True, redraws every key on both pads plus the bottom row A4 to C4. Without it,
    ''' only the pad chosen by charset is redrawn and the bottom row is skipped.
    ''' </summary>
    Private Sub initialisekeyboard(Optional ByVal full As Boolean = False)
        If full Or charset = CHARSET_LETTERS Then
            updatekey(picAlphaA1, 1)
            updatekey(picAlphaB1, 1)
            updatekey(picAlphaC1, 1)
            updatekey(picAlphaD1, 1)
            updatekey(picAlphaE1, 1)
            updatekey(picAlphaF1, 1)
            updatekey(picAlphaG1, 1)
            updatekey(picAlphaH1, 1)
            updatekey(picAlphaI1, 1)
            updatekey(picAlphaJ1, 1)
            updatekey(picAlphaA2, 1)
            updatekey(picAlphaB2, 1)
            updatekey(picAlphaC2, 1)
            updatekey(picAlphaD2, 1)
            updatekey(picAlphaE2, 1)
            updatekey(picAlphaF2, 1)
            updatekey(picAlphaG2, 1)
            updatekey(picAlphaH2, 1)
            updatekey(picAlphaI2, 1)
            updatekey(picAlphaJ2, 1)
            updatekey(picAlphaA3, 1)
            updatekey(picAlphaB3, 1)
            updatekey(picAlphaC3, 1)
            updatekey(picAlphaD3, 1)
            updatekey(picAlphaE3, 1)
            updatekey(picAlphaF3, 1)
            updatekey(picAlphaG3, 1)
            updatekey(picAlphaH3, 1)
            updatekey(picAlphaI3, 1)
            updatekey(picAlphaJ3, 1)
        End If

        If full Or charset = CHARSET_NUMBERS Then
            updatekey(picNumA1, 1)
            updatekey(picNumB1, 1)
            updatekey(picNumC1, 1)
            updatekey(picNumD1, 1)
            updatekey(picNumE1, 1)

            updatekey(picNumA2, 1)
            updatekey(picNumB2, 1)
            updatekey(picNumC2, 1)
            updatekey(picNumD2, 1)
            updatekey(picNumE2, 1)

            updatekey(picNumA3, 1)
            updatekey(picNumB3, 1)
            updatekey(picNumC3, 1)
            updatekey(picNumD3, 1)
            updatekey(picNumE3, 1)

        End If

        If full Then
            updatekey(picAlphaA4, 1)
            updatekey(picAlphaB4, 1)
            updatekey(picAlphaC4, 1)
        End If
    End Sub

    ''' <summary>
    ''' Returns the key's caption and, through the optional ByRef arguments, its table position. For
    ''' example, "picAlphaC2" yields "C2", row 2-1=1 and column Asc("C")-65=2, so the caption is
    ''' keyopts(shift,1) character 2, which is "D" or "d". A name of any other length yields "".
    ''' </summary>
    Private Function keycaption(ByRef picKey As PictureBox, Optional ByRef rowindex As Integer = 0, Optional ByRef colindex As Byte = 0) As String
        Dim name As String = picKey.Name
        Dim keycap As String = ""
        If name.Contains("picAlpha") Then
            If name.Length = 10 Then
                name = name.Substring(8, 2)
                rowindex = CDbl(name.Substring(1, 1)) - 1
                colindex = Asc(name.Substring(0, 1)) - 65 'ascii - uppercase A
                Dim useshift As Byte
                ' Without allowcase the letter pad always shows lower case, whatever shiftopt
                ' says. The number pad below still follows shiftopt, so the case key can switch
                ' its variants.
                If alphain.allowcase Then
                    useshift = shiftopt
                Else
                    useshift = SHIFTOPT_LOWER
                End If
                keycap = keyopts(useshift, rowindex).Substring(colindex, 1)
            End If
        Else
            ' Number key names such as "picNumB3" are 8 characters long. "B3" gives row 2 and
            ' column 1, so the caption comes from numopts(shiftopt,2) character 1.
            If name.Length = 8 Then
                name = name.Substring(6, 2)
                rowindex = CDbl(name.Substring(1, 1)) - 1
                colindex = Asc(name.Substring(0, 1)) - 65 'ascii - uppercase A
                keycap = numopts(shiftopt, rowindex).Substring(colindex, 1)
            End If
        End If
        Return keycap
    End Function

    ''' <summary>
    ''' Looks up the secondary character from keyhelds for letter keys only. Rows other than the
    ''' first hold spaces, which updatekey trims away so that nothing extra is drawn.
    ''' </summary>
    Private Function keycaptionheld(ByRef picKey As PictureBox) As String
        Dim name As String = picKey.Name
        Dim keycap As String = ""
        If name.Contains("picAlpha") Then
            If name.Length = 10 Then
                name = name.Substring(8, 2)
                Dim rowindex As Byte = CDbl(name.Substring(1, 1)) - 1
                Dim colindex As Byte = Asc(name.Substring(0, 1)) - 65 'ascii - uppercase A
                keycap = keyhelds(rowindex).Substring(colindex, 1)
            End If
        End If
        Return keycap
    End Function

    Private Sub picAlpha_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAlphaA1.MouseDown, picAlphaB1.MouseDown, picAlphaC1.MouseDown, picAlphaD1.MouseDown, picAlphaE1.MouseDown, picAlphaF1.MouseDown, picAlphaG1.MouseDown, picAlphaH1.MouseDown, picAlphaI1.MouseDown, picAlphaJ1.MouseDown, picAlphaA2.MouseDown, picAlphaB2.MouseDown, picAlphaC2.MouseDown, picAlphaD2.MouseDown, picAlphaE2.MouseDown, picAlphaH2.MouseDown, picAlphaI2.MouseDown, picAlphaJ2.MouseDown, picAlphaF2.MouseDown, picAlphaG2.MouseDown, picAlphaA3.MouseDown, picAlphaB3.MouseDown, picAlphaC3.MouseDown, picAlphaD3.MouseDown, picAlphaE3.MouseDown, picAlphaF3.MouseDown, picAlphaG3.MouseDown, picAlphaH3.MouseDown, picAlphaI3.MouseDown, picAlphaJ3.MouseDown, picAlphaA4.MouseDown, picAlphaB4.MouseDown, picAlphaC4.MouseDown
        Dim mychar As Char
        Dim rowindex As Byte = 0
        Dim colindex As Byte = 0
        ' The caption is read before updatekey redraws the key, so it reflects the shift state at
        ' the moment of the press.
        mychar = keycaption(sender, rowindex, colindex)
        ' Nothing happens unless updatekey(sender, BUTTON_DOWN) returns True.
        If updatekey(sender, BUTTON_DOWN) Then
            keyheld = mychar
            keyheldpic = sender
            ' The hold timer first starts with mychar. For "<" and ">" the tick then jumps the
            ' caret to the start or end, and for other rows it writes the same character back.
            timerKeyHeld.Interval = 1000 'how long initial delay is before autorepeat starts for held key (ms)
            timerKeyHeld.Enabled = True
            ' On first use, the arrow keys keep the default text and only move the caret, because
            ' ifdefault(False) restores normal colours without clearing.
            If mychar = "<" Then
                If defaulttext Then
                    ifdefault(False)
                    txtValue.SelectionStart = 0
                Else
                    If txtValue.SelectionStart > 0 Then
                        txtValue.SelectionStart -= 1
                    End If
                End If
            ElseIf mychar = ">" Then
                If defaulttext Then
                    ifdefault(False)
                    txtValue.SelectionStart = txtValue.Text.Length
                Else
                    If txtValue.SelectionStart < txtValue.Text.Length Then
                        txtValue.SelectionStart += 1
                    End If
                End If
            Else
                ' Any character key clears the default text first, so the new character replaces
                ' it.
                ifdefault(True)
                If txtValue.Text.Length < alphain.maxtextlen Then
                    Dim spos As Integer = txtValue.SelectionStart
                    ' Inserts at the caret by splitting the text. For example, "abc" with the
                    ' caret at 1 and "x" gives "axbc" with the caret at 2.
                    Dim strp As String = txtValue.Text.Substring(0, spos)
                    Dim strf As String = txtValue.Text.Substring(spos)
                    txtValue.Text = strp & mychar & strf
                    txtValue.SelectionStart = spos + 1
                    ' Only the top row has real secondary characters ("1234567890"). Here keyheld
                    ' is replaced, so a held Q can later become 1.
                    If rowindex = 0 Then
                        keyheld = keyhelds(rowindex).Substring(colindex, 1)
                        keyheldpic = sender
                        timerKeyHeld.Interval = 1000 'how long initial delay is before autorepeat starts for held key (ms)
                        timerKeyHeld.Enabled = True
                    End If
                Else
                    ' Nothing was inserted, so a hold has no character to replace.
                    timerKeyHeld.Enabled = False
                End If
            End If
        End If
    End Sub

    Private Sub picAlpha_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAlphaA1.MouseUp, picAlphaB1.MouseUp, picAlphaC1.MouseUp, picAlphaD1.MouseUp, picAlphaE1.MouseUp, picAlphaF1.MouseUp, picAlphaG1.MouseUp, picAlphaH1.MouseUp, picAlphaI1.MouseUp, picAlphaJ1.MouseUp, picAlphaA2.MouseUp, picAlphaB2.MouseUp, picAlphaC2.MouseUp, picAlphaD2.MouseUp, picAlphaE2.MouseUp, picAlphaH2.MouseUp, picAlphaI2.MouseUp, picAlphaJ2.MouseUp, picAlphaF2.MouseUp, picAlphaG2.MouseUp, picAlphaA3.MouseUp, picAlphaB3.MouseUp, picAlphaC3.MouseUp, picAlphaD3.MouseUp, picAlphaE3.MouseUp, picAlphaF3.MouseUp, picAlphaG3.MouseUp, picAlphaH3.MouseUp, picAlphaI3.MouseUp, picAlphaJ3.MouseUp, picAlphaA4.MouseUp, picAlphaB4.MouseUp, picAlphaC4.MouseUp
        Dim mychar As Char
        mychar = keycaption(sender)
        timerKeyHeld.Enabled = False
        ' A one-shot upper shift ends on release: the pad returns to lower case and is redrawn.
        ' Redrawing the pad also redraws this key in its up state, which is why updatekey is not
        ' needed in that branch.
        If shiftopt = SHIFTOPT_UPPER And caselock = CASELOCK_OFF Then
            shiftopt = SHIFTOPT_LOWER
            initialisekeyboard()
            updateCase(BUTTON_UP)
        Else
            updatekey(sender, BUTTON_UP)
        End If
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, alphain.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>
    ''' Replaces the character just before the caret with keyheld. For example, "ab" then Q gives
    ''' "abQ" with the caret at 3, and after one second gives "ab1" with the caret still at 3.
    ''' </summary>
    Private Sub timerKeyHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerKeyHeld.Tick
        timerKeyHeld.Enabled = False
        ' A held arrow key jumps straight to the start or end of the text instead of repeating.
        If keyheld = "<" Or keyheld = ">" Then
            If keyheld = "<" Then
                txtValue.SelectionStart = 0
            Else
                txtValue.SelectionStart = txtValue.Text.Length
            End If
            updatekey(keyheldpic, BUTTON_UP)
        Else
            Dim strp As String
            Dim strf As String
            Dim spos As Integer = txtValue.SelectionStart
            If spos > 0 Then
                strp = txtValue.Text.Substring(0, spos - 1)
            Else
                strp = ""
            End If
            strf = txtValue.Text.Substring(spos)
            txtValue.Text = strp & keyheld & strf
            txtValue.SelectionStart = spos
            If shiftopt = SHIFTOPT_UPPER And caselock = CASELOCK_OFF Then
                shiftopt = SHIFTOPT_LOWER
                initialisekeyboard(False)
                updateCase(BUTTON_UP)
            Else
                updatekey(keyheldpic, BUTTON_UP)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The timer is stopped while the reader is polled and restarted afterwards unless a login
    ''' happened, so reads never overlap. Its Interval is never set here, so it runs at the Windows
    ''' Forms default.
    ''' </summary>
    Private Sub timerRFID_Tick() Handles timerRFID.Tick
        timerRFID.Enabled = False

        Dim thistagid As String = ""

        If ftdi.ReadRFID(ftdi_rfid_handle, thistagid) Then

            Dim memberindex As Integer = 0
            ' memberindex comes back through the ByRef argument. A positive value is treated as
            ' one-based and 0 as no match.
            users.findtagid(thistagid, memberindex)
            If memberindex > 0 Then
                memberindex -= 1
                users.loggedin = memberindex
                ' The text is replaced by the member's name and the form closes with the enter
                ' action, as if Select had been pressed.
                alphain.text = users.member(users.loggedin).name

                alphain.loggedinrfid = True
                alphain.action = classalphain.alphainaction.enter
                Me.DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        If Not alphain.loggedinrfid Then
            timerRFID.Enabled = True
        End If
    End Sub

    Private Sub frmAlphaEntryFull_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Dim caption As String = alphain.caption
        ' The caption is right-aligned to x=170 by subtracting its measured width from that edge.
        Dim g As Graphics = Me.CreateGraphics
        Dim captionlength As SizeF = g.MeasureString(caption, ftmenuvalue)
        g.DrawString(caption, ftmenuvalue, sbtextonform, 170 - captionlength.Width, 152)
        If alphain.note <> "" Then
            ' A note with a carriage return after its first character is drawn 21 px higher,
            ' leaving room for the extra line.
            If alphain.note.IndexOf(Chr(13)) > 0 Then
                g.DrawString(alphain.note, ftmenuvalue, sbtextonform, 192, 195 + 10)
            Else
                g.DrawString(alphain.note, ftmenuvalue, sbtextonform, 192, 216 + 10)
            End If
        End If
        Dim borderpen As New Pen(sbtextonform.Color, 1)
        ' Draws a one-pixel frame 3 px outside picValueBack on the Paint event's own Graphics.
        e.Graphics.DrawRectangle(borderpen, picValueBack.Left - 3, picValueBack.Top - 3, picValueBack.Width + 5, picValueBack.Height + 5)
        borderpen.Dispose()
        g.Dispose()
    End Sub

    ''' <summary>
    ''' Runs only once per form, because defaulttext is then False. It switches the value box to the
    ''' form colours and clears the text unless cleartext is False.
    ''' </summary>
    Private Sub ifdefault(Optional ByVal cleartext As Boolean = True)
        If defaulttext Then
            txtValue.BackColor = mainbackcolour
            txtValue.ForeColor = sbtextonform.Color
            picValueBack.BackColor = mainbackcolour
            If cleartext Then
                txtValue.Text = ""
            End If
            defaulttext = False
        End If
    End Sub

    Private Sub picBackspace_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBackspace.MouseDown
        updateBackspaceButton(BUTTON_DOWN)
        ' The first backspace on the default text clears it entirely rather than deleting one
        ' character.
        ifdefault(True)
        If txtValue.Text <> "" Then
            Dim spos As Integer = txtValue.SelectionStart
            ' The caret at 0 means there is nothing before it to delete, so the text is left
            ' unchanged.
            If spos > 0 Then
                Dim strp As String = txtValue.Text.Substring(0, spos - 1)
                Dim strf As String = txtValue.Text.Substring(spos)
                txtValue.Text = strp & strf
                txtValue.SelectionStart = spos - 1
            End If
        End If
        ' Backspace also ends a one-shot upper shift, just as a key release does.
        If caselock = CASELOCK_OFF AndAlso shiftopt = SHIFTOPT_UPPER Then
            shiftopt = SHIFTOPT_LOWER
            updateCase(BUTTON_UP)
            initialisekeyboard()
        End If
        ' If backspace is still held after one second, timerBackspaceHeld_Tick clears the whole
        ' text.
        timerBackspaceHeld.Interval = 1000 'how long initial delay is before autorepeat starts for held key (ms)
        timerBackspaceHeld.Enabled = True
    End Sub

    Private Sub picBackspace_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBackspace.MouseUp
        updateBackspaceButton(BUTTON_UP)
        timerBackspaceHeld.Enabled = False
    End Sub

    Private Sub picCase_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCase.MouseDown
        ' The case key works on the number pad even without allowcase, because there it switches
        ' between the two numopts variants.
        If alphain.allowcase Or charset = CHARSET_NUMBERS Then
            updateCase(BUTTON_DOWN)
            ' The long-press lock timer is armed only from lower case. Pressing the key in upper
            ' case can then only drop back to lower on release.
            If shiftopt = SHIFTOPT_LOWER Then
                timerCaseHeld.Interval = 1000 'how long initial delay is before autorepeat starts for held key (ms)
                timerCaseHeld.Enabled = True
            End If
        End If
    End Sub

    Private Sub picCase_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCase.MouseUp
        If alphain.allowcase Or charset = CHARSET_NUMBERS Then
            timerCaseHeld.Enabled = False
            ' LOCKED goes back to OFF and lower case. OFF toggles a one-shot shift. WAITING,
            ' reached only through timerCaseHeld_Tick during this press, becomes LOCKED without
            ' changing the shift.
            If caselock = CASELOCK_LOCKED Then
                caselock = CASELOCK_OFF
                shiftopt = SHIFTOPT_LOWER
                updateCase(BUTTON_UP)
                initialisekeyboard(True)
            ElseIf caselock = CASELOCK_OFF Then
                shiftopt = shiftopt Xor 1
                updateCase(BUTTON_UP)
                initialisekeyboard(True)
            Else
                caselock = CASELOCK_LOCKED
            End If
        End If
    End Sub

    Private Sub timerBackspaceHeld_Tick() Handles timerBackspaceHeld.Tick
        timerBackspaceHeld.Enabled = False
        updateBackspaceButton(BUTTON_UP)
        txtValue.Text = ""
    End Sub

    ''' <summary>
    ''' Reached only when the case key has been held from lower case for one second. The keyboard
    ''' turns upper at once, and the release that follows completes the lock.
    ''' </summary>
    Private Sub timerCaseHeld_Tick() Handles timerCaseHeld.Tick
        timerCaseHeld.Enabled = False
        caselock = CASELOCK_WAITING
        shiftopt = SHIFTOPT_UPPER
        updateCase(BUTTON_UP)
        initialisekeyboard(True)
    End Sub

    ''' <summary>
    ''' Exactly one pad is visible at a time. The A4 to C4 row is never hidden, so it serves both
    ''' pads.
    ''' </summary>
    Private Sub hideshowbuttons()
        'alpha set
        picAlphaA1.Visible = charset = CHARSET_LETTERS
        picAlphaB1.Visible = charset = CHARSET_LETTERS
        picAlphaC1.Visible = charset = CHARSET_LETTERS
        picAlphaD1.Visible = charset = CHARSET_LETTERS
        picAlphaE1.Visible = charset = CHARSET_LETTERS
        picAlphaF1.Visible = charset = CHARSET_LETTERS
        picAlphaG1.Visible = charset = CHARSET_LETTERS
        picAlphaH1.Visible = charset = CHARSET_LETTERS
        picAlphaI1.Visible = charset = CHARSET_LETTERS
        picAlphaJ1.Visible = charset = CHARSET_LETTERS
        picAlphaA2.Visible = charset = CHARSET_LETTERS
        picAlphaB2.Visible = charset = CHARSET_LETTERS
        picAlphaC2.Visible = charset = CHARSET_LETTERS
        picAlphaD2.Visible = charset = CHARSET_LETTERS
        picAlphaE2.Visible = charset = CHARSET_LETTERS
        picAlphaF2.Visible = charset = CHARSET_LETTERS
        picAlphaG2.Visible = charset = CHARSET_LETTERS
        picAlphaH2.Visible = charset = CHARSET_LETTERS
        picAlphaI2.Visible = charset = CHARSET_LETTERS
        picAlphaJ2.Visible = charset = CHARSET_LETTERS
        picAlphaA3.Visible = charset = CHARSET_LETTERS
        picAlphaB3.Visible = charset = CHARSET_LETTERS
        picAlphaC3.Visible = charset = CHARSET_LETTERS
        picAlphaD3.Visible = charset = CHARSET_LETTERS
        picAlphaE3.Visible = charset = CHARSET_LETTERS
        picAlphaF3.Visible = charset = CHARSET_LETTERS
        picAlphaG3.Visible = charset = CHARSET_LETTERS
        picAlphaH3.Visible = charset = CHARSET_LETTERS
        picAlphaI3.Visible = charset = CHARSET_LETTERS
        picAlphaJ3.Visible = charset = CHARSET_LETTERS
        'numeric set
        picNumA1.Visible = charset = CHARSET_NUMBERS
        picNumB1.Visible = charset = CHARSET_NUMBERS
        picNumC1.Visible = charset = CHARSET_NUMBERS
        picNumD1.Visible = charset = CHARSET_NUMBERS
        picNumE1.Visible = charset = CHARSET_NUMBERS
        picNumA2.Visible = charset = CHARSET_NUMBERS
        picNumB2.Visible = charset = CHARSET_NUMBERS
        picNumC2.Visible = charset = CHARSET_NUMBERS
        picNumD2.Visible = charset = CHARSET_NUMBERS
        picNumE2.Visible = charset = CHARSET_NUMBERS
        picNumA3.Visible = charset = CHARSET_NUMBERS
        picNumB3.Visible = charset = CHARSET_NUMBERS
        picNumC3.Visible = charset = CHARSET_NUMBERS
        picNumD3.Visible = charset = CHARSET_NUMBERS
        picNumE3.Visible = charset = CHARSET_NUMBERS
    End Sub

    Private Sub picCharset_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCharset.MouseDown
        updateCharsetButton(BUTTON_DOWN)
    End Sub

    Private Sub picCharset_Mouseup(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCharset.MouseUp
        ' Xor 1 flips between CHARSET_LETTERS (0) and CHARSET_NUMBERS (1).
        charset = charset Xor 1
        hideshowbuttons()
        updateCharsetButton(BUTTON_UP)
        If charset = CHARSET_NUMBERS Then
            ' Moving to the number pad drops an unlocked upper shift, so the pad opens on its
            ' lower variants.
            If caselock <> CASELOCK_LOCKED Then
                If shiftopt = SHIFTOPT_UPPER Then
                    shiftopt = SHIFTOPT_LOWER
                    updateCase(BUTTON_UP)
                End If
            End If
            ' Without allowcase, the case key is usable only on the number pad, so it is drawn
            ' enabled here and disabled on the way back to letters.
            If Not alphain.allowcase Then
                updateCase(BUTTON_UP)
            End If
        Else
            If Not alphain.allowcase Then
                updateCase(BUTTON_DISABLED)
            End If
        End If
        ' A full redraw is needed because shiftopt may have changed and the newly shown pad has
        ' not been drawn with the current state.
        initialisekeyboard(True)
    End Sub

    ''' <summary>
    ''' Inserts the number pad character at the caret, with the same length limit as the letter
    ''' keys. There is no hold behaviour here.
    ''' </summary>
    Private Sub picNumA1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNumA1.MouseDown, picNumB1.MouseDown, picNumC1.MouseDown, picNumD1.MouseDown, picNumE1.MouseDown, picNumA2.MouseDown, picNumB2.MouseDown, picNumC2.MouseDown, picNumD2.MouseDown, picNumE2.MouseDown, picNumA3.MouseDown, picNumB3.MouseDown, picNumC3.MouseDown, picNumD3.MouseDown, picNumE3.MouseDown
        Dim mychar As Char
        Dim rowindex As Byte = 0
        Dim colindex As Byte = 0
        mychar = keycaption(sender, rowindex, colindex)
        If updatekey(sender, BUTTON_DOWN) Then
            ifdefault(True)
            If txtValue.Text.Length < alphain.maxtextlen Then
                Dim spos As Integer = txtValue.SelectionStart
                Dim strp As String = txtValue.Text.Substring(0, spos)
                Dim strf As String = txtValue.Text.Substring(spos)
                txtValue.Text = strp & mychar & strf
                txtValue.SelectionStart = spos + 1
            End If
        End If
    End Sub

    Private Sub picNumA1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picNumA1.MouseUp, picNumB1.MouseUp, picNumC1.MouseUp, picNumD1.MouseUp, picNumE1.MouseUp, picNumA2.MouseUp, picNumB2.MouseUp, picNumC2.MouseUp, picNumD2.MouseUp, picNumE2.MouseUp, picNumA3.MouseUp, picNumB3.MouseUp, picNumC3.MouseUp, picNumD3.MouseUp, picNumE3.MouseUp
        ' The same one-shot shift release as picAlpha_MouseUp.
        If shiftopt = SHIFTOPT_UPPER And caselock = CASELOCK_OFF Then
            shiftopt = SHIFTOPT_LOWER
            initialisekeyboard()
            updateCase(BUTTON_UP)
        Else
            updatekey(sender, BUTTON_UP)
        End If
    End Sub

    Private Sub picSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSelect.MouseDown
        updateSelectButton(BUTTON_DOWN)
    End Sub

    Private Sub picSelect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSelect.MouseUp
        Dim oktocontinue As Boolean = True
        ' Empty text is accepted only with allownull. Text made only of spaces is always refused.
        If txtValue.Text = "" Then
            If Not alphain.allownull Then
                oktocontinue = False
            End If
        Else
            Dim spaces As New String(" ", txtValue.Text.Length)
            If txtValue.Text = spaces Then
                oktocontinue = False
            End If
        End If
        If oktocontinue Then
            alphain.text = txtValue.Text
            alphain.action = classalphain.alphainaction.enter
            Me.DialogResult = Windows.Forms.DialogResult.OK
        Else
            keyindex = 0
            updateSelectButton(BUTTON_UP)
        End If
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuitButton(BUTTON_DOWN)
    End Sub

    ''' <summary>
    ''' Setting DialogResult on this form closes it when it is shown modally. The caller then reads
    ''' alphain.action.
    ''' </summary>
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        alphain.action = classalphain.alphainaction.quit
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHomeButton(BUTTON_DOWN)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        alphain.action = classalphain.alphainaction.quit
        ' Home is a quit that also sets menus.quittomeasurementdisplay for the calling code to act
        ' on.
        menus.quittomeasurementdisplay = True
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub updateQuitButton(ByVal buttonstate As Integer)
        Dim g As Graphics
        g = Graphics.FromImage(bmquit)
        drawiconbutton(bmquit, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        g.Dispose()
        picQuit.Image = bmquit
    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer)
        Dim g As Graphics
        g = Graphics.FromImage(bmhome)
        drawiconbutton(bmhome, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        g.Dispose()
        picHome.Image = bmhome
    End Sub

    Private Sub updateSelectButton(ByVal buttonstate As Integer)
        drawbuttonwithimageright(bmselect, lang.keyrefs(8), MENUICONS_GREENTICK, buttonstate, True)
        picSelect.Image = bmselect
    End Sub

    ''' <summary>
    ''' Draws a key with its caption (and its held character small); False for a key with no
    ''' caption, which then does nothing.
    ''' </summary>
    Private Function updatekey(ByVal picKey As PictureBox, ByVal buttonstate As Integer) As Boolean
        Dim caption As String = keycaption(picKey)
        ' An empty caption means the control name did not match a key pattern. Callers such as
        ' picAlpha_MouseDown then skip all input handling.
        If caption = "" Then Return False
        Dim bm As New Bitmap(picKey.Width, picKey.Height)
        ' Each call renders into a fresh bitmap and hands it to replaceimage. The held character
        ' is drawn as the secondary label.
        drawbutton(bm, bmbuttonsblank(buttoncolouropt, buttonstate), caption, sbenabledtext, ftmenubutton, keycaptionheld(picKey).Trim)
        replaceimage(picKey, bm)
        Return True
    End Function

    Private Sub updateCase(ByVal buttonstate As Integer)
        Dim caption As String
        If charset = CHARSET_NUMBERS Then
            ' On the number pad the case key shows the first characters of rows 0 and 1 of the
            ' other variant. With full tables in lower case (1), Xor 1 selects variant 0, giving
            ' "<>". In upper case the result is "+-".
            caption = numopts(shiftopt Xor 1, 0).Substring(0, 1) & numopts(shiftopt Xor 1, 1).Substring(0, 1)
        Else
            caption = If(shiftopt = SHIFTOPT_UPPER, "ABC", "abc")
        End If
        drawiconbutton(bmcase, buttonstate, caption, 0, True, buttoncolouropt)
        picCase.Image = bmcase
    End Sub

    Private Sub updateBackspaceButton(ByVal buttonstate As Integer)
        drawbuttonwithimageright(bmbackspace, lang.keyrefs(15), MENUICONS_BACKSPACE, buttonstate, True)
        picBackspace.Image = bmbackspace
    End Sub

    ''' <summary>Shows the pad the key switches to.</summary>
    Private Sub updateCharsetButton(ByVal buttonstate As Integer)
        drawiconbutton(bmcharset, buttonstate, If(charset = CHARSET_LETTERS, "123", "ABC"), 0, True, buttoncolouropt)
        picCharset.Image = bmcharset
    End Sub

End Class
