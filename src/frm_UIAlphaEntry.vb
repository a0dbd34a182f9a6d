Public Class frm_UIAlphaEntry
    ' Bitmaps
    Dim bmquit As Bitmap
    Dim bmhome As Bitmap
    Dim bmcase As Bitmap
    Dim bmbackspace As Bitmap
    Dim bmselect As Bitmap
    ''' <summary>
    ''' This size matches picHeader, 480x78.
    ''' </summary>
    Dim headerbitmap As New Bitmap(480, 78)
    ' Timers
    Private WithEvents timerKeyHeld As New Timer
    Private WithEvents timerBackspaceHeld As New Timer
    Private WithEvents timerKeyTimeout As New Timer
    Private WithEvents timerUpdateHeader As New Timer
    Private WithEvents timerQuitHeld As New Timer
    Private WithEvents timerRFID As New Timer
    ' Text
    Dim defaulttext As Boolean  ' value text box contains default text
    ' Keys
    Dim keyindex As Integer  ' current key
    Dim lastkeyindex As Integer  ' previously entered key
    ' Variables for the case and key options.
    Dim caseopt As Integer = 1  ' current case option, 0 = upper, 1 = lower
    Dim keyopt As Integer = 0  ' current key option
    'The possible key options as referred to by index
    Dim keyopts(,) As String = {{"Q", "W", ""}, {"E", "R", "7"}, {"T", "Y", "8"}, {"U", "I", "9"}, {"O", "P", "+"}, _
                                {"A", "S", ""}, {"D", "F", "4"}, {"G", "H", "5"}, {"J", "K", "6"}, {"L", "-", ""}, _
                                {"Z", "X", ""}, {"C", "V", "1"}, {"B", "N", "2"}, {"M", "3", ""}, {".", "", ""}, _
                                {"", "", ""}, {" ", "0", ""}, {"", "", ""}}
    ''' <summary>
    ''' Each entry is what holding the key for 500 ms leaves in place of the cycled character,
    ''' indexed like the rows of keyopts. Only letters change with case, so these digits and signs
    ''' never need updating.
    ''' </summary>
    Dim keyhelds() As String = {"", "7", "8", "9", "+", "", "4", "5", "6", "-", "", "1", "2", "3", "", "", "0", ""}

    ''' <summary>
    ''' Both timers are stopped so no header redraw or RFID read runs against a closing form.
    ''' </summary>
    Private Sub frm_UIAlphaEntry_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Disable menu update timer.
        timerUpdateHeader.Enabled = False
        timerRFID.Enabled = False
    End Sub


    ' ############## Common Startup Functions ############
    ' ###################################################

    Private Sub frmAlphaEntry_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Set background colour for the screen and separators.
        BackColor = globals.mainbackcolour
        picSeparator0.BackColor = globals.separatorcolor
        picSeparator1.BackColor = globals.separatorcolor
        picSeparator2.BackColor = globals.separatorcolor
        ' Create buttons (quit, home, case, select, backspace).
        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        bmhome = New Bitmap(picHome.Width, picHome.Height)
        bmcase = New Bitmap(picCase.Width, picCase.Height)
        bmbackspace = New Bitmap(picBackspace.Width, picBackspace.Height)
        bmselect = New Bitmap(picSelect.Width, picSelect.Height)
        updateQuitButton(BUTTON_UP)
        updateHomeButton(BUTTON_UP)
        globals.drawbuttonwithimageright(bmselect, globals.lang.keyrefs(8), MENUICONS_GREENTICK, BUTTON_UP, True)  ' "Select"
        globals.drawbuttonwithimageright(bmbackspace, globals.lang.keyrefs(15), MENUICONS_BACKSPACE, BUTTON_UP, True)  ' "Back"
        updateCase(BUTTON_UP)
        picBackspace.Image = bmbackspace
        picSelect.Image = bmselect
        ' Format the value text box.
        txtValue.Text = globals.alphain.text
        txtValue.BackColor = Color.Black
        txtValue.ForeColor = Color.White
        txtValue.Font = globals.ftmenuvalue
        picValueBack.BackColor = Color.Black
        ' Check for a RFID tag if required.
        If globals.alphain.allowrfid = True Then
            timerRFID.Enabled = True
            ' This clears any earlier RFID login, so only a tag read on this screen is reported.
            globals.alphain.loggedinrfid = False
        Else
            timerRFID.Enabled = False
        End If
        ' Start to update the header.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        ' Initialise variables for alpha entry.
        lastkeyindex = -1
        keyindex = 0
        ' The loaded text is shown in black as default text and is cleared by the first key, not
        ' appended to.
        defaulttext = True
        ' An lcase of -1 (VB's True) gives 1, lower case. An lcase of 0 gives 0, upper case.
        caseopt = globals.alphain.lcase * -1
        ' Show the available options on each key.
        updatekeyopts()
        ' Display the current case (upper or lower).
        updatekeyspics()
    End Sub

    Private Sub frm_UIAlphaEntry_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        ' Dummy mouse argument for the arguments.
        Dim args As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape
                picQuit_MouseDown(sender, args)
            Case Keys.Enter
                picSelect_MouseDown(sender, args)
            Case Keys.Back
                picBackspace_MouseDown(sender, args)
            Case Else
                ' Allow numbers in when the text field is default (as the default cursor is an unstable text cursor)
                If defaulttext Then
                    ifdefault()
                    txtValue.Text = ""
                End If
        End Select
    End Sub

    Private Sub frm_UIAlphaEntry_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        ' Dummy mouse argument for the arguments.
        Dim args As New MouseEventArgs(System.Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape
                picQuit_MouseUp(sender, args)
            Case Keys.Enter
                picSelect_MouseUp(sender, args)
            Case Keys.Back
                picBackspace_MouseUp(sender, args)
        End Select
    End Sub


    ' ############## Timer Ticks ############
    ' #######################################

    Private Sub timerKeyHeld_Tick() Handles timerKeyHeld.Tick
        timerKeyHeld.Enabled = False
        timerKeyTimeout.Enabled = False
        ' Resetting this makes the next press of the same key add a new character instead of
        ' cycling the digit.
        lastkeyindex = -1
        ' Adds copy of the key up bitmap over the existing down bitmap
        returnPicAlphaXY(keyindex).Image = globals.bmcomqwertyup(keyindex, caseopt)
        ' Überschreibt das letzte Zeichen im Text-Textbox mit den "aktuell gehaltene Taste" variable
        ' Overwrites the last character in the text box text with the current "key held" variable
        txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
        txtValue.Text &= keyhelds(keyindex)
        ' Selects the end of the text
        txtValue.SelectionStart = txtValue.Text.Length
    End Sub

    Private Sub timerKeyTimeout_Tick() Handles timerKeyTimeout.Tick
        timerKeyTimeout.Enabled = False
        lastkeyindex = -1
        ' Selects the end of the text
        txtValue.SelectionStart = txtValue.Text.Length
    End Sub

    Private Sub timerBackspaceHeld_Tick() Handles timerBackspaceHeld.Tick
        timerBackspaceHeld.Enabled = False
        ' Up the delete button.
        globals.drawbuttonwithimageright(bmbackspace, globals.lang.keyrefs(15), MENUICONS_BACKSPACE, BUTTON_UP, True)
        picBackspace.Image = bmbackspace
        ' Empty the text box.
        txtValue.Text = ""
    End Sub

    Private Sub timerRFID_Tick() Handles timerRFID.Tick
        ' The timer is stopped while the device is read and restarted afterwards, so polls do not
        ' stack up behind a slow read.
        timerRFID.Enabled = False
        Dim rfidtag As String = ""
        If modpolarimeter.ftdi.ReadRFID(modpolarimeter.ftdi_rfid_handle, rfidtag) Then
            Dim id As Integer = 0
            globals.users.findtagid(rfidtag, id)
            ' id>0 if tag is a registered user.
            If id > 0 Then
                ' The id from findtagid is one above the member index, so id 1 selects member(0).
                id -= 1
                globals.users.loggedin = id
                globals.alphain.text = globals.users.member(globals.users.loggedin).name
                globals.alphain.loggedinrfid = True
                globals.alphain.action = classalphain.alphainaction.enter
                ' Setting DialogResult closes the modal form with the tag owner's name as the
                ' entered text.
                DialogResult = Windows.Forms.DialogResult.OK
            End If
        End If
        timerRFID.Enabled = True
    End Sub


    ' ############## Key Presses ############
    ' #######################################

    Sub keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAlphaE1.MouseDown, picAlphaD1.MouseDown, picAlphaC1.MouseDown, picAlphaB1.MouseDown, picAlphaA1.MouseDown, _
            picAlphaE2.MouseDown, picAlphaD2.MouseDown, picAlphaC2.MouseDown, picAlphaB2.MouseDown, picAlphaA2.MouseDown, _
            picAlphaE3.MouseDown, picAlphaD3.MouseDown, picAlphaC3.MouseDown, picAlphaB3.MouseDown, picAlphaA3.MouseDown, picAlphaB4.MouseDown
        Dim pic As PictureBox = CType(sender, PictureBox)
        Dim allowkeydown As Boolean = True
        ' The designer Tag string becomes the key index here, so tags must match both the keyopts
        ' row order and returnPicAlphaXY.
        keyindex = pic.Tag
        ' Adds copy of the key down bitmap over the existing up bitmap
        pic.Image = globals.bmcomqwertydown(keyindex, caseopt)
        ifdefault()
        ' If the user is making sequential presses of the same key then increment the key option.
        If keyindex = lastkeyindex Then
            keyopt += 1
            If keyopt > 2 Then
                keyopt = 0
            End If
            If keyopts(keyindex, keyopt) = "" Then
                keyopt = 0
            End If
            ' Remove the last character ready for the next character in the key set.
            txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
        Else
            ' Different key so reset the option and check if the text box is at capacity.
            keyopt = 0
            If txtValue.Text.Length >= globals.alphain.maxtextlen Then
                allowkeydown = False
            End If
        End If
        ' If the text box is not full then allow the new character to be added.
        If allowkeydown = True Then
            txtValue.Text &= keyopts(keyindex, keyopt)
            ' Selects the end of the text
            txtValue.SelectionStart = txtValue.Text.Length - 1
            ' Start a timer to test for a key held.
            timerKeyHeld.Interval = 500
            timerKeyHeld.Enabled = True
            lastkeyindex = keyindex
        End If
    End Sub

    Sub keyup(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAlphaE1.MouseUp, picAlphaD1.MouseUp, picAlphaC1.MouseUp, picAlphaB1.MouseUp, picAlphaA1.MouseUp, _
            picAlphaE2.MouseUp, picAlphaD2.MouseUp, picAlphaC2.MouseUp, picAlphaB2.MouseUp, picAlphaA2.MouseUp, _
            picAlphaE3.MouseUp, picAlphaD3.MouseUp, picAlphaC3.MouseUp, picAlphaB3.MouseUp, picAlphaA3.MouseUp, picAlphaB4.MouseUp
        Dim pic As PictureBox = CType(sender, PictureBox)
        ' Adds copy of the key up bitmap over the existing down bitmap.
        pic.Image = globals.bmcomqwertyup(pic.Tag, caseopt)
        ' After release, a 1000 ms window lets the same key cycle. Once it closes, the next press
        ' starts a new character.
        If keyindex >= 0 Then
            timerKeyTimeout.Interval = 1000
            timerKeyTimeout.Enabled = True
        End If
        ' Releasing within 500 ms cancels the hold, so the cycled letter stays.
        timerKeyHeld.Enabled = False
    End Sub


    ' ############## Drawing of Buttons ############
    ' ##############################################

    Private Sub updateQuitButton(ByVal buttonstate As Integer)
        ' 1 = up, 2 = down
        Dim gfx As Graphics = Graphics.FromImage(bmquit)
        globals.drawiconbutton(bmquit, buttonstate, globals.lang.keyrefs(1), globalicons.back, True, globals.buttoncolouropt)
        gfx.Dispose()
        picQuit.Image = bmquit
    End Sub

    Private Sub updateHomeButton(ByVal buttonstate As Integer)
        ' 1 = up, 2 = down
        Dim gfx As Graphics = Graphics.FromImage(bmhome)
        globals.drawiconbutton(bmhome, buttonstate, globals.lang.keyrefs(35), globalicons.home, True, globals.buttoncolouropt)
        gfx.Dispose()
        picHome.Image = bmhome
    End Sub


    ' ############## Drawing of Screen ############
    ' #############################################

    ' remove "Default Text" initiation screen
    Private Sub ifdefault()
        ' The colour change marks that the field now holds user text.
        If defaulttext Then
            txtValue.BackColor = globals.mainbackcolour
            txtValue.ForeColor = globals.sbtextonform.Color
            picValueBack.BackColor = globals.mainbackcolour
            txtValue.Text = ""
            defaulttext = False
        End If
    End Sub

    ' Used for the key array
    Private Function returnPicAlphaXY(ByVal index As Integer) As PictureBox
        Select Case index
            Case 0
                returnPicAlphaXY = picAlphaA1
            Case 1
                returnPicAlphaXY = picAlphaB1
            Case 2
                returnPicAlphaXY = picAlphaC1
            Case 3
                returnPicAlphaXY = picAlphaD1
            Case 4
                returnPicAlphaXY = picAlphaE1
            Case 5
                returnPicAlphaXY = picAlphaA2
            Case 6
                returnPicAlphaXY = picAlphaB2
            Case 7
                returnPicAlphaXY = picAlphaC2
            Case 8
                returnPicAlphaXY = picAlphaD2
            Case 9
                returnPicAlphaXY = picAlphaE2
            Case 10
                returnPicAlphaXY = picAlphaA3
            Case 11
                returnPicAlphaXY = picAlphaB3
            Case 12
                returnPicAlphaXY = picAlphaC3
            Case 13
                returnPicAlphaXY = picAlphaD3
            Case 14
                returnPicAlphaXY = picAlphaE3
            Case 15
                returnPicAlphaXY = picAlphaA4
            Case 16
                returnPicAlphaXY = picAlphaB4
            ' Index 17 and any out-of-range index both map to picAlphaC4.
            Case Else
                returnPicAlphaXY = picAlphaC4
        End Select
    End Function

    ''' <summary>
    ''' This rewrites keyopts in place. Letters follow caseopt, while digits, signs and "" pass
    ''' through unchanged.
    ''' </summary>
    Private Sub updatekeyopts()
        Dim xcount As Integer
        Dim ycount As Integer
        For xcount = 0 To 17
            For ycount = 0 To 2
                If caseopt = 0 Then
                    keyopts(xcount, ycount) = UCase(keyopts(xcount, ycount))
                Else
                    keyopts(xcount, ycount) = LCase(keyopts(xcount, ycount))
                End If
            Next
        Next
    End Sub

    Private Sub updatekeyspics()
        picAlphaA1.Image = globals.bmcomqwertyup(0, caseopt)
        picAlphaB1.Image = globals.bmcomqwertyup(1, caseopt)
        picAlphaC1.Image = globals.bmcomqwertyup(2, caseopt)
        picAlphaD1.Image = globals.bmcomqwertyup(3, caseopt)
        picAlphaE1.Image = globals.bmcomqwertyup(4, caseopt)
        picAlphaA2.Image = globals.bmcomqwertyup(5, caseopt)
        picAlphaB2.Image = globals.bmcomqwertyup(6, caseopt)
        picAlphaC2.Image = globals.bmcomqwertyup(7, caseopt)
        picAlphaD2.Image = globals.bmcomqwertyup(8, caseopt)
        picAlphaE2.Image = globals.bmcomqwertyup(9, caseopt)
        picAlphaA3.Image = globals.bmcomqwertyup(10, caseopt)
        picAlphaB3.Image = globals.bmcomqwertyup(11, caseopt)
        picAlphaC3.Image = globals.bmcomqwertyup(12, caseopt)
        picAlphaD3.Image = globals.bmcomqwertyup(13, caseopt)
        picAlphaE3.Image = globals.bmcomqwertyup(14, caseopt)
        picAlphaA4.Image = globals.bmcomqwertyup(15, caseopt)
        picAlphaB4.Image = globals.bmcomqwertyup(16, caseopt)
        picAlphaC4.Image = globals.bmcomqwertyup(17, caseopt)
    End Sub

    Private Sub frmAlphaEntry_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Caption.
        Dim caption As String = globals.alphain.caption
        Dim gfx As Graphics
        Dim captionlength As SizeF
        gfx = Me.CreateGraphics
        captionlength = gfx.MeasureString(caption, globals.ftmenuvalue)
        ' The caption is right-aligned to end at x=170, left of the value box. A caption 100 wide
        ' is drawn from x=70.
        gfx.DrawString(caption, globals.ftmenuvalue, globals.sbtextonform, 170 - captionlength.Width, 149)
        ' Note.
        If globals.alphain.note <> "" Then
            ' A note with a carriage return after its first character starts at y=205 instead of
            ' 226, leaving room for the second line.
            If globals.alphain.note.IndexOf(Chr(13)) > 0 Then
                gfx.DrawString(globals.alphain.note, globals.ftmenuvalue, globals.sbtextonform, 192, 205)
            Else
                gfx.DrawString(globals.alphain.note, globals.ftmenuvalue, globals.sbtextonform, 192, 226)
            End If
        End If
        ' Draw value border.
        Dim borderpen As New Pen(globals.sbtextonform.Color, 1)
        e.Graphics.DrawRectangle(borderpen, picValueBack.Left - 3, picValueBack.Top - 3, picValueBack.Width + 5, picValueBack.Height + 5)
        borderpen.Dispose()
        gfx.Dispose()
    End Sub


    ' ############## Screen Touches ############
    ' ##########################################

    Private Sub picCase_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCase.MouseDown
        If globals.alphain.allowcase Then
            updateCase(BUTTON_DOWN)
        End If
    End Sub

    Private Sub picCase_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picCase.MouseUp
        ' Changes between Upper and lower case (toggle).
        If globals.alphain.allowcase Then
            updateCase(BUTTON_UP)
            ' caseopt toggles 0 (upper) and 1 (lower) by wrapping 2 back to 0.
            caseopt += 1
            If caseopt = 2 Then
                caseopt = 0
            End If
            updatekeyopts()  ' ensures the first and second "keys held" are not "" in an upper/lower letter switch.
            updatekeyspics()
        End If
    End Sub

    Private Sub picSelect_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSelect.MouseDown
        globals.drawbuttonwithimageright(bmselect, globals.lang.keyrefs(8), MENUICONS_GREENTICK, BUTTON_DOWN, True)  ' "Select"
        picSelect.Image = bmselect
    End Sub

    Private Sub picSelect_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picSelect.MouseUp
        Dim allow As Boolean = True
        ' Don't allow NULL values to be entered, if text is empty and not allownull then don't allow to be selected.
        If txtValue.Text = "" Then
            If Not globals.alphain.allownull Then
                allow = False
            End If
        Else
            ' Do not allow the text value to be selected if it only contains spaces.
            Dim fulllengthspace As String = New String(" "c, txtValue.Text.Length)
            If txtValue.Text = fulllengthspace Then
                allow = False
            End If
        End If
        If allow Then
            globals.alphain.text = txtValue.Text
            globals.alphain.action = classalphain.alphainaction.enter
            Me.DialogResult = DialogResult.OK
        Else
            ' The user has not entered any text which is not allowed.
            keyindex = 0   ' no key selected
            ' Stopping the timer here keeps it from firing after a refused select.
            timerKeyTimeout.Enabled = False
            ' Up the button.
            globals.drawbuttonwithimageright(bmselect, globals.lang.keyrefs(8), MENUICONS_GREENTICK, BUTTON_UP, True)
            picSelect.Image = bmselect
        End If
    End Sub

    Private Sub picBackspace_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBackspace.MouseDown
        globals.drawbuttonwithimageright(bmbackspace, globals.lang.keyrefs(15), MENUICONS_BACKSPACE, BUTTON_DOWN, True)
        picBackspace.Image = bmbackspace
        ifdefault()
        ' The next key press starts a new character.
        lastkeyindex = -1
        If txtValue.Text <> "" Then
            txtValue.Text = txtValue.Text.Substring(0, txtValue.Text.Length - 1)
            ' Selects the end of the text
            txtValue.SelectionStart = txtValue.Text.Length
        End If
        ' Holding backspace for 1000 ms clears the whole text.
        timerBackspaceHeld.Interval = 1000
        timerBackspaceHeld.Enabled = True
    End Sub

    Private Sub picBackspace_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picBackspace.MouseUp
        globals.drawbuttonwithimageright(bmbackspace, globals.lang.keyrefs(15), MENUICONS_BACKSPACE, BUTTON_UP, True)
        picBackspace.Image = bmbackspace
        ' Releasing within 1000 ms cancels the clear, so only one character is removed.
        timerBackspaceHeld.Enabled = False
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHomeButton(BUTTON_DOWN)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' Quit to the home screens.
        globals.alphain.action = classalphain.alphainaction.quit
        ' Home always returns to the measurement display, unlike a short quit press.
        globals.menus.quittomeasurementdisplay = True
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub txtValue_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtValue.KeyPress
        ' Backspace is not in this list and is rejected here. The form's KeyDown removes a
        ' character through picBackspace_MouseDown instead.
        Dim allowedletters As String = "abcdefghijklmnopqrstuvwxyz.,#!'£$%^&*?()[]0123456789 "
        ' Capitals are only accepted when case switching is allowed.
        If globals.alphain.allowcase Then
            allowedletters &= allowedletters.ToUpper
        End If
        ' Not a valid letter.
        If allowedletters.IndexOf(e.KeyChar) = -1 Then
            e.Handled = True
        End If
        ' Maximum size of characters.
        If txtValue.Text.Length >= globals.alphain.maxtextlen Then
            e.Handled = True
        End If
    End Sub


    ' ############## Quit ############
    ' ################################

    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        ' Releasing within 1000 ms quits one level with OK. Holding reaches timerQuitHeld_Tick,
        ' which returns to the measurement display with Cancel.
        timerQuitHeld.Interval = 1000
        timerQuitHeld.Enabled = True
        updateQuitButton(BUTTON_DOWN)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        timerQuitHeld.Enabled = False
        globals.alphain.action = classalphain.alphainaction.quit
        Me.DialogResult = DialogResult.OK  ' exit
    End Sub

    Private Sub timerQuitHeld_Tick() Handles timerQuitHeld.Tick
        timerQuitHeld.Enabled = False
        ' Quit all the way back to measurement display.
        globals.menus.quittomeasurementdisplay = True
        globals.alphain.action = classalphain.alphainaction.quit
        ' Cancel lets the caller tell a held quit apart from the OK of a short press.
        Me.DialogResult = DialogResult.Cancel
    End Sub


    ' ############## Update ############
    ' ##################################

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        ' Update header.
        colourandconnect.drawHeader(headerbitmap, globals.alphain.title, False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub updateCase(ByVal buttonstate As Integer)
        drawiconbutton(bmcase, buttonstate, If(caseopt = 0, "ABC", "abc"), 0, True, buttoncolouropt)
        picCase.Image = bmcase
    End Sub

End Class
