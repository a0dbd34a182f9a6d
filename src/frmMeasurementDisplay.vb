Imports System.IO

''' <summary>
''' Holds the main reading screen's state: one bitmap per button and one for the reading panel, the
''' timers that drive redraws and polling, and flags for key, expand and display state. Reads run in
''' galravelfullread; this form starts or cancels them and follows their stage from
''' timerUpdateMeasureDisplay. Every handler that opens a modal dialog brackets it with formLeaving
''' and formReturning, which stop and restart timers and redraw the screen. Most handlers stamp
''' lastkeypressdate for the inactivity logout in TimerHalfSecond_Tick.
''' </summary>
Public Class frmMeasurementDisplay

    ''' <summary>
    ''' Set by every KeyDown and cleared at the end of KeyUp. KeyUp acts only while it is set, so a
    ''' key pressed while another form had focus and released here triggers nothing.
    ''' </summary>
    Private keypresseddown As Boolean
    ''' <summary>
    ''' True while the lower area shows the picSource data panel instead of the reading-settings
    ''' buttons. Only expandreading flips it; setupModeMethodObjects and the Paint handler read it
    ''' to choose which controls to show and how tall a background band to draw.
    ''' </summary>
    Private readingexpanded As Boolean
    ''' <summary>
    ''' Time of the last button or key action. TimerHalfSecond_Tick logs a user out only when both
    ''' this time and the login time are older than users.keeploggedin seconds.
    ''' </summary>
    Private lastkeypressdate As Date

    Public sw As Stopwatch = New Stopwatch()

    Private bmRead As Bitmap
    Private bmPrint As Bitmap
    Private bmZero As Bitmap
    Private bmMenu As Bitmap
    Private bmMethod As Bitmap
    Private bmData As Bitmap
    Private bmPower As Bitmap
    Private bmConfig As Bitmap
    Private bmCaption As Bitmap
    ''' <summary>
    ''' Reading panel image shown in picMeasurePanel. drawMeasurement, drawpleasewaitanim and
    ''' drawpleasewaitautozero all draw into this same bitmap, so whichever ran last decides what is
    ''' shown. drawpleasewaitanim relies on it keeping the previous frame when it skips a redraw.
    ''' </summary>
    Private bmMeasurement As Bitmap
    Private bmExpand As Bitmap

    ''' <summary>
    ''' timerUpdateHeader redraws the header. timerHalfSecond polls the remote links, the RFID
    ''' reader, lamp idle time and login timeouts; formLeaving stops it and formReturning restarts
    ''' it. timerLogoutMessage clears the logout notice two seconds after it is shown.
    ''' </summary>
    Public WithEvents timerUpdateHeader As New Timer
    Public WithEvents timerHalfSecond As New Timer
    Public WithEvents timerLogoutMessage As New Timer
    ''' <summary>
    ''' One-shot long-press detector. Each button's MouseDown enables it and its MouseUp disables
    ''' it, so a tick means the button was still held. The tick handler disables it first and then
    ''' runs the action named by keyHeldDown.
    ''' </summary>
    Private WithEvents timerButtonHeld As New Timer

    ''' <summary>
    ''' Header image reused for every redraw; drawHeader paints into it, and it is then reassigned
    ''' to picHeader so the picture box shows the new content.
    ''' </summary>
    Private headerbitmap As Bitmap = New Bitmap(480, 78)
    Private headercolour As Color
    ''' <summary>
    ''' Passed to drawHeader to show the logout notice. It is set when a header click or an RFID tag
    ''' logs the user out, and cleared by timerLogoutMessage after its 2000 ms interval.
    ''' </summary>
    Private showuserlogoutmessage As Boolean

    ''' <summary>
    ''' Names the button whose long press timerButtonHeld_Tick acts on: READ, MENU, ZERO, RECORD,
    ''' METHOD or DATA. It is not cleared after use, so it only matters while timerButtonHeld is
    ''' running.
    ''' </summary>
    Private keyHeldDown As String

    ''' <summary>
    ''' Which please-wait panel drawpleasewaitanim drew last. The filter and searching panels are
    ''' drawn only when this differs, so they appear once per stage instead of on every tick. result
    ''' makes the next animation frame clear the panel, and blank forces a full redraw of whichever
    ''' panel comes next.
    ''' </summary>
    Private Enum ondisplayopts
        blank = 0
        filter = 1
        stabilising = 2
        searching = 3
        collecting = 4
        homing = 5
        result = 6
        lightsourceon = 7
    End Enum
    ''' <summary>
    ''' Reset to blank on Activated, in formReturning and after a remote command session, because in
    ''' each case the panel may have been covered or redrawn by other code.
    ''' </summary>
    Private ondisplay As ondisplayopts = ondisplayopts.blank

    ''' <summary>
    ''' formAway and formHome are always opposite; formLeaving and formReturning set both. They are
    ''' public, so code outside the form can read them.
    ''' </summary>
    Public formAway As Boolean = False
    Public formHome As Boolean = True
    ''' <summary>
    ''' Set by formLeaving when it had to stop a running timerUpdateMeasureDisplay. formReturning
    ''' then re-enables that timer, so a read in progress keeps being shown after a dialog closes.
    ''' </summary>
    Private formAwayRestartUpdateStatusAnim As Boolean = False

    ''' <summary>
    ''' Load is attached with AddHandler rather than a Handles clause. InitializeComponent must run
    ''' first so the designer controls exist.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler Me.Load, AddressOf frmMeasurementDisplay_Load
    End Sub

    ''' <summary>
    ''' Each time the form becomes active again the please-wait state is forgotten. The next
    ''' drawpleasewaitanim call then repaints its panel fully rather than assuming an earlier frame
    ''' is still on screen.
    ''' </summary>
    Private Sub frmMeasurementDisplay_Activated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Activated
        ondisplay = ondisplayopts.blank
    End Sub


    ''' <summary>
    ''' Maps the keyboard onto the same MouseDown handlers the picture buttons use, passing a
    ''' synthetic left click at (0,0). Each pair of keys (a function key plus a letter or navigation
    ''' key) reaches the same button. KeyUp later sends the matching MouseUp, so a key held long
    ''' enough also fires the long-press actions through timerButtonHeld.
    ''' </summary>
    Private Sub frmMeasurementDisplay_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim mea As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        keypresseddown = True
        Select Case e.KeyCode
            Case Keys.F1, Keys.Space
                picButRead_MouseDown(sender, mea)
            Case Keys.F2, Keys.Enter
                picButPrint_MouseDown(sender, mea)
            Case Keys.F3, Keys.Z
                picButZero_MouseDown(sender, mea)
            Case Keys.F4, Keys.M
                If methods.usemethods Then
                    picButMethod_MouseDown(sender, mea)
                Else
                    ' Without methods the key acts on the reading-settings panel, with a Y of 800
                    ' so the row is the last one. Floor((800 - 2) / 31) + 1 = 26, which is clamped
                    ' to 5; picButRCP_MouseUp maps row 5 to modemethodselected.
                    picButRCP_MouseDown(sender, New MouseEventArgs(MouseButtons.Left, 0, 0, 800, 0))
                End If
            Case Keys.F5, Keys.Escape
                picButMenu_MouseDown(sender, mea)
            Case Keys.F6, Keys.D
                picButData_MouseDown(sender, mea)
            ' Up and Down only show the expand button pressed here. Left and Right have no KeyDown
            ' action and are handled on release.
            Case Keys.Down, Keys.Up
                picButExpand_MouseDown(sender, mea)
        End Select
    End Sub

    ''' <summary>
    ''' Releases the button pressed in KeyDown. The key cursor timer is stopped and showcursor set
    ''' while the action runs. Afterwards the timer is restarted if showcursor is still True, so the
    ''' cursor hides again one timer interval after the last key release.
    ''' </summary>
    Private Sub frmMeasurementDisplay_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim mea As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        If keypresseddown Then
            timerDisableKeyCursor.Enabled = False
            showcursor = True
            Select Case e.KeyCode
                Case Keys.F1, Keys.Space
                    picButRead_MouseUp(sender, mea)
                Case Keys.F2, Keys.Enter
                    picButPrint_MouseUp(sender, mea)
                Case Keys.F3, Keys.Z
                    picButZero_MouseUp(sender, mea)
                Case Keys.F4, Keys.M
                    If methods.usemethods Then
                        picButMethod_MouseUp(sender, mea)
                    Else
                        picButRCP_MouseUp(sender, New MouseEventArgs(MouseButtons.Left, 0, 0, 800, 0))
                    End If
                Case Keys.F5, Keys.Escape
                    picButMenu_MouseUp(sender, mea)
                Case Keys.F6, Keys.D
                    picButData_MouseUp(sender, mea)
                ' Left and Right act like a click on the header, which logs out a logged-in user.
                Case Keys.Left, Keys.Right
                    picHeader_Click(sender, mea)
                Case Keys.Up, Keys.Down
                    picButExpand_MouseUp(sender, mea)
            End Select
            If showcursor Then
                timerDisableKeyCursor.Enabled = True
            End If
            keypresseddown = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the Read button pressed. The long press that opens the reading setup menu is armed
    ''' only when no read is running; during a read, releasing the button cancels the read instead.
    ''' </summary>
    Private Sub picButRead_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButRead.MouseDown
        If Not galravelfullread.busy Then
            keyHeldDown = "READ"
            timerButtonHeld.Enabled = True
        End If
        updateReadButton(BUTTON_DOWN)
        lastkeypressdate = Now
    End Sub

    ''' <summary>
    ''' Starts a measurement read or cancels one. When the reader is idle or finished and
    ''' ftdi_pol_handle is open, it leaves the form, gathers traceability details, may warn about
    ''' calibration age, asks for any equation constants the scale needs and then starts
    ''' galravelfullread. When a measurement read is running, the release sets cancel instead.
    ''' Nothing happens at all while optics.autozero is nonzero.
    ''' </summary>
    Private Sub picButRead_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButRead.MouseUp
        Dim proceed As Boolean = True

        timerButtonHeld.Enabled = False
        updateReadButton(BUTTON_UP)

        ' A nonzero autozero value blocks both starting and cancelling; meanwhile the panel shows
        ' drawpleasewaitautozero's message.
        If optics.autozero = 0 Then

            If (galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished) And Not ftdi_pol_handle = 0 Then

                formLeaving()
                setupuiheadercolours(COLOUR_HEADER_SUCCESS)

                ' A False return means the details were not given, so the shown result is cleared
                ' and no read starts. The buttons and form are still restored below.
                If collecttraceabilitydetails(15) Then

                    ' A warningfreq of 0 turns the calibration-age check off. Otherwise the age is
                    ' counted from the last span at the selected method's wavelength. For example,
                    ' with warningfreq 30 and a span 45 days ago the popup appears; choosing its
                    ' first option logs the override and continues, and any other choice cancels
                    ' the read.
                    If config.calib.warningfreq > 0 Then
                        Dim sincelastspan As TimeSpan = Now.Subtract(optics.newcalib.returncalibwavelen(methods.items(methods.selected).wavelength).lastspanday)
                        Dim mystringbuilder As Text.StringBuilder
                        If sincelastspan.Days >= config.calib.warningfreq Then
                            mystringbuilder = New Text.StringBuilder()
                            mystringbuilder.AppendFormat(lang.dialogsnext(211, 2), sincelastspan.Days.ToString("0"))
                            If msgpopup.showdialog(lang.dialogs(9), mystringbuilder.ToString, lang.keyrefsmuli(21)) = 1 Then
                                syslog.add(classsyslog.types.calibration, "Calibration warning ignored. (" & sincelastspan.Days.ToString & " days since last span)")
                            Else
                                proceed = False
                            End If
                        End If

                    End If

                    If proceed Then

                        ' VB's And binds tighter than Or, so this reads: ask for constants unless
                        ' recording in measurement-results mode with statistics already collected.
                        ' In that mode only the first read of a series prompts, and later reads of
                        ' the series skip the prompts.
                        If Not config.record.mode = classrecord.resultstoragetype.measurement_results Or config.record.mode = classrecord.resultstoragetype.measurement_results And optics.statresults.count = 0 Then

                            ' The equation code of the selected method's scale decides which
                            ' constants to ask for. Each prompt returns False if the user cancels,
                            ' which stops the read here. Any other code needs no input.
                            Select Case scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation
                                Case 102, 107
                                    proceed = specificrotationdata()
                                Case 103
                                    proceed = concdata()
                                Case 104
                                    proceed = puritydata()
                                Case 105
                                    proceed = perinvsucrosedata()
                                Case 106
                                    proceed = percentchangedata()
                                Case Else
                                    proceed = True
                            End Select
                        End If

                        ' Before the read starts, the display timer is enabled so each stage gets
                        ' drawn, and saved is reset so the old result is no longer treated as
                        ' recordable. Zero or span mode is left; leaving span mode also redraws
                        ' the reading-settings button.
                        If proceed Then
                            timerUpdateMeasureDisplay.Enabled = True
                            result.saved = classresult.actions.none
                            If methods.zeromode Then
                                methods.zeromode = False
                            End If
                            If methods.spanmode Then
                                methods.spanmode = False
                                drawRCPButton(BUTTON_UP, 0)
                            End If

                            ' The read runs on its own, and this handler returns straight away.
                            ' drawMeasurement then redraws the panel with saved already reset.
                            galravelfullread.Start(classThreadFullRead.readtypes.measurement, True)

                            drawMeasurement()

                        End If

                    End If

                Else
                    result.clear()
                End If

                ' Reached on every path through the idle branch, including a cancelled prompt, so
                ' the form is always restored and its timers restarted.
                updateButtons(BUTTON_UP)
                formReturning()


            Else
                ' Only measurement reads are cancelled from Read; zero and span reads are
                ' cancelled from the Zero button.
                If galravelfullread.readtype = classThreadFullRead.readtypes.measurement Then
                    galravelfullread.cancel = True
                End If
            End If
        End If

        lastkeypressdate = Now

    End Sub


    ''' <summary>
    ''' A long press of Menu leads to the power-off confirmation in timerButtonHeld_Tick.
    ''' </summary>
    Private Sub picButMenu_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButMenu.MouseDown

        keyHeldDown = "MENU"
        updateMenuButton(BUTTON_DOWN)
        timerButtonHeld.Enabled = True

        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' Shows the shared insufficient-rights dialog and records the attempt, with the area name, in
    ''' the login section of the system log.
    ''' </summary>
    Private Sub logininsuffientrights(ByVal area As String)
        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129))
        syslog.add(classsyslog.types.login, "User attempted to log into " & area & " with insufficient rights.")
    End Sub

    ''' <summary>
    ''' Opens the main menu. A logged-in user needs at least one of the data, power, cal, setup or
    ''' users rights. With nobody logged in the user is asked to log in, unless the admin PIN equals
    ''' users.disablingpin; then the menu opens as admin and that login ends when it closes.
    ''' Afterwards the logout rule is applied, a read still running gets its display timer back, and
    ''' the screen is redrawn.
    ''' </summary>
    Private Sub picButMenu_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButMenu.MouseUp

        Dim loginaction As Boolean

        timerButtonHeld.Enabled = False
        updateMenuButton(BUTTON_UP)
        formLeaving()

        setupheadercolours(COLOUR_HEADER_DANGER)

        If users.loggedin > 0 Then
            ' The rights field is a bit mask. And with the Or of several flags is nonzero, and so
            ' True, when the user holds any one of them.
            If users.member(users.loggedin).rights And _
                (classusers.enumrights.data Or _
                classusers.enumrights.power Or _
                classusers.enumrights.cal Or _
                classusers.enumrights.setup Or _
                classusers.enumrights.users) Then
                updateHeader()
                frmMenu.ShowDialog()
            Else
                logininsuffientrights("Main Menu")
            End If
        ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
            ' loginaction is False when the prompt is abandoned, and the menu is then skipped.
            loginaction = users.login(lang.titles(1))
            updateHeader()
            If loginaction And users.loggedin <> USER_NOTLOGGEDIN Then
                If users.member(users.loggedin).rights And _
                    (classusers.enumrights.data Or _
                    classusers.enumrights.power Or _
                    classusers.enumrights.cal Or _
                    classusers.enumrights.setup Or _
                    classusers.enumrights.users) Then
                    frmMenu.ShowDialog()
                Else
                    logininsuffientrights("Main Menu")
                End If
            End If
        Else
            ' With the admin PIN disabled there is no login. The menu runs as admin, and the user
            ' is set back to not logged in as soon as it closes.
            users.loggedin = USER_ADMIN
            updateHeader()
            frmMenu.ShowDialog()
            users.loggedin = USER_NOTLOGGEDIN
        End If

        'Ensure the user is logged out when cfr is off or the user is not kept logged in
        If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Then users.loggedin = USER_NOTLOGGEDIN
        ' Redrawn after the logout rule so the header never shows a user who has just been logged
        ' out.
        updateHeader()

        'If you are taking a read then reshow the buttons again as they have disappeared
        If galravelfullread.stage <> classThreadFullRead.stages.idle And galravelfullread.stage < classThreadFullRead.stages.finished Then
            ' Calling the tick handler directly draws the current stage at once instead of waiting
            ' for the next timer interval.
            timerUpdateMeasureDisplay_Tick(sender, e)
            timerUpdateMeasureDisplay.Enabled = True
            updateButtons(BUTTON_UP)
        End If

        ' These run on every path, so the header is always green again and the buttons redrawn
        ' before formReturning restarts the timers.
        setupheadercolours(COLOUR_HEADER_SUCCESS)
        updateButtons(BUTTON_UP)
        formReturning()

        timerUpdateMeasureDisplay_Tick(sender, e)

        lastkeypressdate = Now


    End Sub

    ''' <summary>
    ''' The long press that opens calibration is armed only when no read is running. During a zero
    ''' read the button is only drawn pressed, because releasing it then cancels that read.
    ''' </summary>
    Private Sub picButZero_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButZero.MouseDown
        If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished Then
            keyHeldDown = "ZERO"
            timerButtonHeld.Enabled = True
            updateZeroButton(BUTTON_DOWN)
        ElseIf galravelfullread.busy And galravelfullread.readtype = classThreadFullRead.readtypes.zero Then
            updateZeroButton(BUTTON_DOWN)
        End If
        lastkeypressdate = Now
    End Sub

    ''' <summary>
    ''' Starts a zero after rights and traceability checks, or cancels a running zero or span read.
    ''' Nothing happens while ftdi_pol_handle is 0. The temporary operator login used when PINs are
    ''' disabled lasts only for this call.
    ''' </summary>
    Private Sub picButZero_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButZero.MouseUp

        ' Re-entry guard kept across calls. It is set on entry and cleared at the end, so a second
        ' release that arrives while this call's dialogs are open does nothing.
        Static buttonheldTriggered As Boolean = False

        Dim loginok As Boolean = True
        Dim userrights As Boolean = False
        Dim loggedintemp As Boolean = False

        updateButtons(BUTTON_UP)

        If ftdi_pol_handle = 0 Then
            updateButtons(BUTTON_UP)
            Exit Sub
        End If

        If Not buttonheldTriggered Then
            buttonheldTriggered = True

            If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished And Not ftdi_pol_handle = 0 Then
                timerButtonHeld.Enabled = False

                globalheadercolour = COLOUR_HEADER_PURPLE
                globalheadericon = MENUICONS_CALIB
                updateHeader()

                formLeaving()
                setupheadercolours(COLOUR_PALETTE_XYLEMPURPLE)
                ' A logged-in user needs the zero right. With nobody logged in, a login is asked
                ' only when both the admin and calib PINs are enabled. If either equals
                ' users.disablingpin, the zero runs under a temporary operator login.
                If users.loggedin > 0 Then
                    If users.member(users.loggedin).rights And classusers.enumrights.zero Then
                        userrights = True
                    Else
                        logininsuffientrights("Zero")
                    End If
                ElseIf users.member(USER_ADMIN).pin <> users.disablingpin And users.member(USER_CALIB).pin <> users.disablingpin Then
                    loginok = users.login(lang.names(6))
                    If loginok And users.loggedin <> USER_NOTLOGGEDIN Then
                        updateHeader()
                        If users.member(users.loggedin).rights And classusers.enumrights.zero Then
                            userrights = True
                        Else
                            logininsuffientrights("Zero")
                        End If
                    End If
                Else
                    users.loggedin = USER_OPERATOR
                    loggedintemp = True
                    updateHeader()
                    userrights = True
                End If


                If userrights Then
                    setupheadercolours(COLOUR_HEADER_PURPLE)
                    ' The zero starts only after traceability details are given and the
                    ' confirmation popup returns its first option. startzero(True) is the same
                    ' routine the remote C+Z command reaches with False.
                    If collecttraceabilitydetails(5) Then
                        If msgpopup.showdialogicons(lang.names(6), lang.dialogsnext(274, 2), lang.keyrefs(16), 2, , , , 25) = 1 Then
                            startzero(True)
                        End If
                    Else
                        result.clear()
                    End If

                    setupheadercolours(COLOUR_HEADER_SUCCESS)

                    ' The temporary operator login always ends here. Any other user is logged out
                    ' too when keeploggedin is 0.
                    If loggedintemp Then users.loggedin = USER_NOTLOGGEDIN
                    If users.keeploggedin = 0 Then users.loggedin = USER_NOTLOGGEDIN
                End If

                formReturning()
            Else

                ' While a read runs, Zero cancels only zero and span reads; a measurement read is
                ' left to the Read button.
                If galravelfullread.readtype = classThreadFullRead.readtypes.zero Or galravelfullread.readtype = classThreadFullRead.readtypes.span Then
                    galravelfullread.cancel = True
                End If

            End If


            updateButtons(BUTTON_UP)


            lastkeypressdate = Now

            buttonheldTriggered = False
        End If

    End Sub

    ''' <summary>Starts a zero read in zero mode (the Zero button, and the remote command C+Z).</summary>
    Private Sub startzero(ByVal updatesource As Boolean)
        timerUpdateMeasureDisplay.Enabled = True
        result.saved = classresult.actions.none
        drawMeasurement()

        ' Zero mode stays set after the read finishes. picButRead_MouseUp, modeconfigchanged and
        ' modemethodselected are where it is cleared.
        methods.zeromode = True
        updateModeMethodButton(BUTTON_UP, 0)
        setupModeMethodObjects()
        galravelfullread.Start(classThreadFullRead.readtypes.zero, updatesource)
    End Sub

    ''' <summary>
    ''' Highlights the reading-settings row under the pointer. Rows are 31 pixels tall starting at y
    ''' 2, so Y 70 gives Floor(68 / 31) + 1 = 3, and values are clamped to 1..5. The panel is locked
    ''' while a span result is shown or the span method is selected, and highlighting happens only
    ''' when no read is running.
    ''' </summary>
    Private Sub picButRCP_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButRCP.MouseDown

        If result.saved = classresult.actions.valid Then
            If result.method.name = "span" Then
                Exit Sub
            End If
        End If

        If methods.selected = METHOD_SPAN Then
            Exit Sub 'If measuring method selected then disable this
        End If


        If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished Then

            Dim selectionitem As Integer = Math.Floor((e.Y - 2) / 31) + 1
            If selectionitem < 1 Then selectionitem = 1
            If selectionitem > 5 Then selectionitem = 5
            updateModeMethodButton(BUTTON_DOWN, selectionitem)
        End If

        lastkeypressdate = Now

    End Sub

    Private Sub picButRCP_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButRCP.MouseMove

        ' These statics keep state between move events. updatingdisplay skips a move that arrives
        ' while a redraw is still in progress, and lastitemselected skips the redraw when the
        ' pointer stays in the same row.
        Static updatingdisplay As Boolean = False
        Static lastitemselected As Integer = -1
        Dim mmitem As Integer

        If result.saved = classresult.actions.valid Then
            If result.method.name = "span" Then
                Exit Sub
            End If
        End If


        If methods.selected = METHOD_SPAN Then
            Exit Sub 'If measuring method selected then disable this
        End If

        If Not updatingdisplay Then
            updatingdisplay = True

            If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished Then
                mmitem = Math.Floor((e.Y - 2) / 31) + 1
                If mmitem < 1 Then mmitem = 1
                If mmitem > 5 Then mmitem = 5

                If mmitem <> lastitemselected Then
                    updateModeMethodButton(BUTTON_DOWN, mmitem)
                    lastitemselected = mmitem
                End If
            End If

            updatingdisplay = False
        End If

        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' Runs the setting chosen by row: 1 selectscale, 2 selecttc, 3 selectsettemp, 4 selectfilter,
    ''' 5 modemethodselected. The row is computed from Y as in MouseDown. After the rights checks
    ''' the method is edited through methodtoedit, copied back and saved, and modeconfigchanged
    ''' compares it with the snapshot taken on entry.
    ''' </summary>
    Private Sub picButRCP_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButRCP.MouseUp

        Dim mmitem As Integer = Math.Floor((e.Y - 2) / 31) + 1
        Dim allowed As Boolean

        ' Login prompt titles, one per row, indexed by row minus 1.
        Dim edittxts(4) As String
        edittxts(0) = lang.names(50)
        edittxts(1) = lang.names(51)
        edittxts(2) = lang.names(52)
        edittxts(3) = lang.names(234)
        edittxts(4) = lang.names(288)

        allowed = False

        ' Snapshot of the selected method before any edit. modeconfigchanged compares against it
        ' to decide whether to log a change and clear the result.
        Dim temp As New classmethods.classmethod()
        methods.items(methods.selected).copycontents(temp)


        If result.saved = classresult.actions.valid Then
            If result.method.name = "span" Then
                Exit Sub
            End If
        End If

        If methods.selected = METHOD_SPAN Then
            Exit Sub
        End If

        If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished Then
            formLeaving()

            If mmitem < 1 Then mmitem = 1
            If mmitem > 5 Then mmitem = 5

            ' There are two permission schemes: with methods the setup right is needed, and
            ' without them the changeprod right. A PIN equal to users.disablingpin means no login
            ' at all; the user is then set to admin, or to operator when only the operator PIN is
            ' disabled, and allowed.
            If methods.usemethods Then
                setupheadercolours(COLOUR_HEADER_DANGER)
                ' In methods mode a logged-in user is replaced by admin when the admin PIN is
                ' disabled. Otherwise a user without the setup right is told so and logged out.
                If users.loggedin > 0 Then
                    If users.member(USER_ADMIN).pin <> users.disablingpin Then
                        If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                            allowed = True
                        Else
                            logininsuffientrights("Reading Configuration Panel")
                            users.loggedin = USER_NOTLOGGEDIN
                        End If
                    Else
                        users.loggedin = USER_ADMIN
                        allowed = True
                    End If
                    'Try to log in and set something
                ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
                    ' The prompt title is the chosen row's label, so the login names the setting
                    ' being changed.
                    If users.login(edittxts(mmitem - 1)) Then
                        updateHeader()
                        If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                            allowed = True
                        Else
                            logininsuffientrights("Reading Configuration Panel")
                            users.loggedin = USER_NOTLOGGEDIN
                        End If
                    End If
                Else
                    'No user needs to log in
                    users.loggedin = USER_ADMIN
                    allowed = True
                End If
            Else
                setupheadercolours(COLOUR_HEADER_WARNING)
                If users.loggedin > 0 Then
                    ' Rights are checked only when both the admin and operator PINs are enabled;
                    ' if either is disabled no check is made.
                    If users.member(USER_ADMIN).pin <> users.disablingpin And users.member(USER_OPERATOR).pin <> users.disablingpin Then
                        If users.member(users.loggedin).rights And classusers.enumrights.changeprod Then
                            allowed = True
                        Else
                            logininsuffientrights("Reading Configuration Panel")
                            users.loggedin = USER_NOTLOGGEDIN
                        End If
                    Else
                        If users.member(USER_ADMIN).pin = users.disablingpin Then
                            users.loggedin = USER_ADMIN
                        Else
                            users.loggedin = USER_OPERATOR
                        End If
                        allowed = True
                    End If
                Else
                    If users.member(USER_ADMIN).pin <> users.disablingpin And users.member(USER_OPERATOR).pin <> users.disablingpin Then
                        If users.login(edittxts(mmitem - 1)) Then
                            updateHeader()
                            If users.member(users.loggedin).rights And classusers.enumrights.changeprod Then
                                allowed = True
                            Else
                                logininsuffientrights("Reading Configuration Panel")
                                users.loggedin = USER_NOTLOGGEDIN
                            End If
                        End If
                    Else
                        If users.member(USER_ADMIN).pin = users.disablingpin Then
                            users.loggedin = USER_ADMIN
                        Else
                            users.loggedin = USER_OPERATOR
                        End If
                        allowed = True
                    End If

                End If
            End If

            If allowed Then

                globalheadericon = MENUICONS_OPTIONONORANGE
                globalheadercolour = COLOUR_HEADER_WARNING

                ' Edits go through the shared methodtoedit. The selected method is copied in, the
                ' row's dialog changes methodtoedit, and the result is copied back and saved.
                methods.copycontents(methods.items(methods.selected), methodtoedit)
                Select Case mmitem
                    Case 1
                        selectscale()
                    Case 2
                        selecttc()
                    Case 3
                        selectsettemp()
                    Case 4
                        selectfilter()
                    Case 5
                        modemethodselected()
                End Select
                methods.copycontents(methodtoedit, methods.items(methods.selected))
                methods.items(methods.selected).save(False)

                ' A user who is not kept logged in loses the login as soon as the edit ends.
                If users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0 Then users.loggedin = USER_NOTLOGGEDIN

            End If


            setupheadercolours(COLOUR_HEADER_SUCCESS)
            ' Called whether or not the edit was allowed; when nothing changed it has no effect.
            modeconfigchanged(temp)

            formReturning()


        End If


        ' Row 0 means no row is highlighted. This also runs when a running read locked the panel.
        updateModeMethodButton(BUTTON_UP, 0)
        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' After the selected method's reading settings were edited (the panel's rows, the remote
    ''' commands S and T): when they differ from temp, the settings before, the change is logged
    ''' and zero mode left.
    ''' </summary>
    Private Sub modeconfigchanged(ByVal temp As classmethods.classmethod)
        ' Setting saved to none makes the method button and the Paint handler fall back to the
        ' selected method's settings instead of the old result's.
        If temp.different(methods.items(methods.selected), False) Then
            result.saved = classresult.actions.none
            syslog.add(classsyslog.types.settings, "Mode configuration changed. (" & methods.selectedmethod.summary & ")")

            If methods.zeromode Then
                methods.zeromode = False
                setupModeMethodObjects()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Also called directly by formReturning, with Nothing arguments, to redraw the header at once.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        drawHeader(headerbitmap, lang.titles(13), showuserlogoutmessage)
        picHeader.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' Fills the reading panel with the reason the instrument is not ready, taken from the autozero
    ''' bits. For example, with at3 and peltierrunning set the first test fails, machineoff is
    ''' clear, and the generic branch picks the at3 message. With at3 alone, the first branch draws
    ''' its own icon and two lines.
    ''' </summary>
    Private Sub drawpleasewaitautozero()

        Dim gp As Graphics = Graphics.FromImage(bmMeasurement)

        gp.Clear(Color.White)

        If (optics.autozero And classoptics.autozerobits.at3) <> 0 And Not ((optics.autozero And classoptics.autozerobits.peltierrunning) <> 0) Then
            gp.DrawImage(imagelistIcons.Images(1), 16, 43)
            gp.DrawString(lang.dialogs(265), ftmenubutton, New SolidBrush(Color.Black), 97, 53)
            gp.DrawString(lang.dialogs(266), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
        ElseIf (optics.autozero And classoptics.autozerobits.machineoff) <> 0 Then
            gp.DrawImage(imagelistIcons.Images(0), 16, 43)
            gp.DrawString(lang.dialogs(267), ftmenubutton, New SolidBrush(Color.Black), 97, 53)
            gp.DrawString(lang.dialogs(272), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
        Else
            gp.DrawImage(imagelistIcons.Images(0), 16, 43)
            gp.DrawString(lang.dialogs(267), ftmenubutton, New SolidBrush(Color.Black), 97, 53)
            If (optics.autozero And classoptics.autozerobits.at1) <> 0 Then
                gp.DrawString(lang.dialogsnext(268), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
            ElseIf (optics.autozero And classoptics.autozerobits.at3) <> 0 And (optics.autozero And classoptics.autozerobits.machineoff) <> 0 Then
                gp.DrawString(lang.dialogs(270), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
            ElseIf (optics.autozero And classoptics.autozerobits.at3) <> 0 Then
                gp.DrawString(lang.dialogs(271), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
            ElseIf (optics.autozero And classoptics.autozerobits.machineoff) <> 0 Then
                gp.DrawString(lang.dialogs(272), ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
            Else
                gp.DrawString("Unknown reason", ftmenuvalue, New SolidBrush(Color.Black), 97, 77)
            End If
        End If

        ' True forces the batch and operator lines to show result.batch and result.user even when
        ' no result is saved.
        drawMeasDispCommonItems(gp, True)

        picMeasurePanel.Image = bmMeasurement

    End Sub


    ''' <summary>
    ''' Draws one frame of the read-progress panel for the current stage of galravelfullread. A
    ''' spinner is drawn first according to the stage; then a stage-specific block usually clears
    ''' the panel and draws a spinner, a title and a status text. It is called on each display tick
    ''' while a read is between idle and finished.
    ''' </summary>
    Private Sub drawpleasewaitanim()
        ' spinnerframe cycles 0 to 17 across calls. lastspinnerprogressframe remembers the
        ' progress frame last drawn so an unchanged percentage is not redrawn; it is reset to -1
        ' when a result was on screen.
        Static spinnerframe As Integer = 0
        Static lastspinnerprogressframe As Integer = -1

        Dim gp As Graphics = Graphics.FromImage(bmMeasurement)
        Dim spinnerprogressframe As Integer
        Dim txtarea, txtnext As Rectangle
        Dim txtheight As Integer
        Dim ty As Integer = 37
        Dim statustxt As String = ""
        Dim p As Single

        spinnerprogressframe = 0
        Dim destcircle As Rectangle = New Rectangle(36, 37, 85, 85)
        Dim sourcecircle As Rectangle = New Rectangle(0, 0, 85, 85)

        If ondisplay = ondisplayopts.result Then
            gp.Clear(Color.White)
            lastspinnerprogressframe = -1
        End If

        ' These comparisons rely on the order of the stage enum. Stages after opening up to
        ' measure get the plain spinner. Later stages up to collectandprocess get the progress
        ' ring once the measure thread reports response or beyond.
        If galravelfullread.stage > classThreadFullRead.stages.opening Then
            If galravelfullread.stage <= classThreadFullRead.stages.measure Then
                gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
            ElseIf galravelfullread.stage <= classThreadFullRead.stages.collectandprocess Then
                If galravelmeasure.status < classThreadPolMeasure.STATUSES.response Then
                    gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
                Else

                    ' Percentage of points collected: 45 points of 180 steps gives 25, which
                    ' searchprogressframe turns into a frame index.
                    p = ((datapointcount / galravelmeasure.steps) * 100)
                    spinnerprogressframe = searchprogressframe(p)
                    If spinnerprogressframe <> lastspinnerprogressframe Then
                        gp.DrawImage(bmspinnerprogress(spinnerprogressframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
                        lastspinnerprogressframe = spinnerprogressframe
                    End If

                End If

            End If
        End If
        ' Advanced after drawing and wrapped from 17 back to 0, so the blank spinner has 18
        ' frames.
        spinnerframe += 1
        If spinnerframe > 17 Then spinnerframe = 0
        ' The line height is measured with a string that has both an ascender and a descender. The
        ' status box starts one line below the title box, and both are two lines tall so wrapped
        ' text fits; with ty 37 the title box starts at y 57.
        txtheight = gp.MeasureString("ty", ftmenubutton).Height
        txtarea = New Rectangle(140, ty + 20, 308, txtheight * 2)
        txtnext = New Rectangle(140, ty + 20 + txtheight, 324, txtheight * 2)

        Dim scannumber As Integer
        ' Light-source warming is redrawn on every tick because its status text changes. A first
        ' line wider than 240 pixels pushes the bracketed status onto its own line; otherwise the
        ' status follows after a space. It is left out when the status is empty.
        If galravelfullread.stage = classThreadFullRead.stages.lightsourcewarming Then
            gp.Clear(Color.White)
            gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
            gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
            gp.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))

            statustxt = lang.dialogs(592)
            If gp.MeasureString(statustxt, ftmenuvalue).Width > 240 Then
                statustxt = statustxt & vbNewLine
            Else
                statustxt = statustxt & " "
            End If
            If Not galravelfullread.status = "" Then statustxt = statustxt & "(" & galravelfullread.status & ")"
            gp.DrawString(statustxt, ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
            ondisplay = ondisplayopts.lightsourceon

        ElseIf galravelfullread.stage = classThreadFullRead.stages.changefilter Then
            ' The filter panel is drawn once on entering the stage, so its spinner does not turn
            ' while the filter changes.
            If Not ondisplay = ondisplayopts.filter Then
                gp.Clear(Color.White)
                gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
                gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
                gp.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))
                gp.DrawString(lang.dialogs(261), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                ondisplay = ondisplayopts.filter
            End If

        ElseIf galravelfullread.stage = classThreadFullRead.stages.stabilising Then
            ' Stabilising is redrawn on every tick with the live status, and the buttons are
            ' redrawn so the Read and Zero labels follow the read.
            updateButtons(BUTTON_UP)
            gp.Clear(Color.White)
            gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
            gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
            gp.DrawString(lang.dialogs(262), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))
            gp.DrawString(galravelfullread.status, ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))

        ElseIf galravelfullread.stage = classThreadFullRead.stages.measure Then
            updateButtons(BUTTON_UP)
            ' The searching panel is drawn once per entry, while the measure thread is still
            ' before response. Its second line names the read type: measurement, zero, or a third
            ' text for any other type.
            If galravelmeasure.status < classThreadPolMeasure.STATUSES.response And Not ondisplay = ondisplayopts.searching Then
                gp.Clear(Color.White)
                gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
                gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
                gp.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))
                If galravelfullread.readtype = classThreadFullRead.readtypes.measurement Then
                    gp.DrawString(lang.names(130), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                ElseIf galravelfullread.readtype = classThreadFullRead.readtypes.zero Then
                    gp.DrawString(lang.dialogs(263), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                Else
                    gp.DrawString(lang.dialogs(264), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                End If

                ondisplay = ondisplayopts.searching
            ElseIf galravelmeasure.status = classThreadPolMeasure.STATUSES.collecting Then
                gp.Clear(Color.White)
                gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
                gp.DrawImage(bmspinnerprogress(spinnerprogressframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
                gp.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))
                If galravelfullread.readtype = classThreadFullRead.readtypes.measurement Then
                    statustxt = lang.dialogs(434)
                    If galravelmeasure.scann > 1 Then
                        scannumber = galravelmeasure.scani + 1
                        If scannumber > galravelmeasure.scann Then
                            scannumber = galravelmeasure.scann
                        End If
                        statustxt = statustxt & " (" & scannumber.ToString & lang.names(88) & galravelmeasure.scann.ToString & ")"

                    End If
                    gp.DrawString(statustxt, ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                ElseIf galravelfullread.readtype = classThreadFullRead.readtypes.zero Then
                    gp.DrawString(lang.dialogs(263), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                Else
                    gp.DrawString(lang.dialogs(264), ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
                End If

                ondisplay = ondisplayopts.collecting
            End If

        ElseIf galravelfullread.stage = classThreadFullRead.stages.homing Then
            gp.Clear(Color.White)
            gp.FillRectangle(New SolidBrush(Color.White), 110, 101, 370, 26)
            gp.DrawImage(bmspinnerblank(spinnerframe), destcircle, sourcecircle, GraphicsUnit.Pixel)
            gp.DrawString(lang.names(120), ftmenubutton, New SolidBrush(Color.Black), txtarea, New StringFormat(0))
            gp.DrawString(galravelfullread.errors, ftmenuvalue, New SolidBrush(Color.Black), txtnext, New StringFormat(0))
            ondisplay = ondisplayopts.homing

        End If


        ' Forced, so the batch and operator lines fill in during the read, with dashes for date
        ' and time.
        drawMeasDispCommonItems(gp, True)

        picMeasurePanel.Image = bmMeasurement

    End Sub

    ''' <summary>
    ''' Drives the panel while a read runs. A device error with no read running shows the error
    ''' panel. While autozero is nonzero, the please-wait panel is animated during a read and
    ''' replaced by the not-ready message otherwise. In the normal case the tick animates until the
    ''' stage reaches finished, then draws the result once, stops itself and may start recording or
    ''' the next read.
    ''' </summary>
    Private Sub timerUpdateMeasureDisplay_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateMeasureDisplay.Tick

        If galravel.errors <> "" And Not galravelfullread.busy Then
            drawMeasurement()
        Else

            ' Any nonzero autozero value counts as True here.
            If optics.autozero Then
                If galravelfullread.stage > classThreadFullRead.stages.idle And galravelfullread.stage < classThreadFullRead.stages.finished Then
                    drawpleasewaitanim()
                Else
                    drawpleasewaitautozero()
                    ' While the cancel flag is set, the Zero button is redrawn in its up state on
                    ' each such tick.
                    If galravelfullread.cancel Then updateZeroButton(BUTTON_UP)
                End If

            Else

                If galravelfullread.stage > classThreadFullRead.stages.idle And galravelfullread.stage < classThreadFullRead.stages.finished Then
                    drawpleasewaitanim()
                ElseIf galravelfullread.stage >= classThreadFullRead.stages.finished Then
                    drawMeasurement()
                    updateButtons(BUTTON_UP)
                    ' The timer switches itself off after the result is drawn, so this branch runs
                    ' once per read. picButRead_MouseUp, startzero and formReturning can turn it
                    ' back on.
                    timerUpdateMeasureDisplay.Enabled = False
                    ondisplay = ondisplayopts.result

                    ' Automatic recording goes through the Record button's release handler, which
                    ' does not use its sender or event arguments, so Nothing is passed. It is
                    ' skipped when ignorerecordafterread is set or in measurement-results mode.
                    If config.record.recordafterread <> 0 And Not config.record.ignorerecordafterread And config.record.mode <> classrecord.resultstoragetype.measurement_results Then

                        picButPrint_MouseUp(Nothing, Nothing)

                    End If

                    ' With recurrence 1 the next read starts as soon as this one is drawn. It goes
                    ' through the same handler as a Read release, so autozero, traceability and
                    ' prompts are checked again for each read.
                    If config.read.recurrence = 1 Then
                        Dim mea As MouseEventArgs = New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
                        picButRead_MouseUp(sender, mea)
                    End If


                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Draws the reading panel from the current state; the first match wins. The order is a device
    ''' error in galravel.errors, then nothing while autozero is nonzero, then a result flagged
    ''' error_detected, then any other positive saved state as a result, and otherwise a dashed
    ''' placeholder. Every drawing path ends by showing the bitmap and refreshing picSource.
    ''' </summary>
    Private Sub drawMeasurement()
        Dim errortext As String = ""
        Dim gp As Graphics = Graphics.FromImage(bmMeasurement)
        Dim sbsevensegback As SolidBrush = New SolidBrush(Color.White)
        Dim sbsevensegtext As SolidBrush = New SolidBrush(Color.Black)
        Dim sevensegbackindex As Integer

        If Not galravel.errors = "" Then

            gp.Clear(sbsevensegback.Color)
            Dim txtheight As Integer = gp.MeasureString("ty", ftmenubutton).Height
            Dim txtarea As Rectangle = New Rectangle(140, 57, 308, txtheight * 2)
            Dim txtnext As Rectangle = New Rectangle(140, 57 + txtheight, 324, txtheight * 2)
            gp.DrawImage(My.Resources.bm_warningredonwhite, 36, 37)
            gp.DrawString("Device Error", ftmenubutton, stdbrushblack, txtarea)

            ' A lamp-off error gets a short message. It is logged only when syslog.text is not
            ' already that message, so repeated redraws do not add the same entry again.
            If galravel.errors.Contains("The lamp is off") Then
                errortext = "Check lamp!"
                If syslog.text <> "Device Error - The lamp is off." Then syslog.add(classsyslog.types.warning, "Device Error - The lamp is off.")
            Else
                errortext = galravel.errors & vbNewLine & "Check sample chamber and light path."
            End If
            gp.DrawString(errortext, ftmenuvalue, stdbrushblack, txtnext)

            drawMeasDispCommonItems(gp)
            picMeasurePanel.Image = bmMeasurement
            UpdateSource()
            Exit Sub
        End If

        ' While autozero is nonzero the please-wait routines own the panel, so nothing is drawn
        ' here.
        If optics.autozero Then
            Exit Sub
        End If

        If result.saved = classresult.actions.error_detected Then

            gp.Clear(sbsevensegback.Color)
            Dim txtheight As Integer = gp.MeasureString("ty", ftmenubutton).Height
            Dim txtarea As Rectangle = New Rectangle(140, 57, 308, txtheight * 2)
            Dim txtnext As Rectangle = New Rectangle(140, 57 + txtheight, 324, txtheight * 2)
            gp.DrawImage(My.Resources.bm_warningredonwhite, 36, 37)
            gp.DrawString("Device Error", ftmenubutton, stdbrushblack, txtarea)
            gp.DrawString(result.errors & vbNewLine & "Check sample chamber and light path.", ftmenuvalue, stdbrushblack, txtnext)

            drawMeasDispCommonItems(gp)

        ElseIf result.saved > 0 Then


            If result.errors = "" Then

                'no errors found

                If result.average.limitcount > 0 Then

                    ' Limits apply only when limitcount is positive. A nonzero limlo + limhi marks
                    ' the reading as out of limits: red background and digit set 3, while within
                    ' limits gives green and set 1, both with white text. Without limits, digit
                    ' set 0 is used with black text on white.
                    If (result.average.limlo + result.average.limhi) > 0 Then
                        sevensegbackindex = 3
                        sbsevensegback = New SolidBrush(COLOUR_HEADER_DANGER)
                    Else
                        sevensegbackindex = 1
                        sbsevensegback = New SolidBrush(COLOUR_HEADER_SUCCESS)
                    End If

                    sbsevensegtext = New SolidBrush(Color.White)

                Else

                    sevensegbackindex = 0
                    sbsevensegtext = New SolidBrush(Color.Black)

                End If

                gp.Clear(sbsevensegback.Color)

                ' A zero result always uses the single-value layout. Other results take a layout
                ' from the scale's equation code: 106 adds two values, 102, 103 and 105 add three,
                ' 104 and 107 add four, and any other code uses the single-value layout.
                If result.readtype = classresult.readtypes.zero Then
                    drawMeasDispStd(gp, sevensegbackindex, sbsevensegtext, sbsevensegback)
                Else
                    Select Case scales.items(scales.findindex(methods.items(methods.selected).scale, True)).equation
                        Case 106 'calcdisp_2_para
                            drawMeasDisp2Para(gp, sevensegbackindex, sbsevensegtext, sbsevensegback)
                        Case 102, 103, 105 'calcdisp_3_para
                            drawMeasDisp3Para(gp, sevensegbackindex, sbsevensegtext, sbsevensegback)
                        Case 107, 104 'calcdisp_4_para
                            drawMeasDisp4Para(gp, sevensegbackindex, sbsevensegtext, sbsevensegback)
                        Case Else 'calcdisp_std
                            drawMeasDispStd(gp, sevensegbackindex, sbsevensegtext, sbsevensegback)
                    End Select


                End If


            End If

            drawMeasDispCommonItems(gp)


        Else

            ' With no result, dashes fill the digit area and the stability and temperature fields.
            gp.Clear(Color.White)
            gp.DrawString(lang.names(118), ftmenubutton, sbsevensegtext, 16, 120)
            gp.DrawString(lang.names(91), ftmenubutton, sbsevensegtext, 248, 120)
            ' Centred on half the form width, using the plain digit set 0.
            draw7seg(gp, "------", Width / 2, 19, bm7seglarge, 0)
            gp.DrawString("-", ftmenuwesternbutton, sbtextonform, 132, 120)
            gp.DrawString("-.- °C", ftmenuwesternbutton, sbsevensegtext, 320, 120)

            ' During a read the batch and operator lines are forced on.
            If galravelfullread.stage > classThreadFullRead.stages.idle And galravelfullread.stage < classThreadFullRead.stages.finished Then
                drawMeasDispCommonItems(gp, True)
            Else
                drawMeasDispCommonItems(gp)
            End If

        End If

        picMeasurePanel.Image = bmMeasurement
        UpdateSource()

    End Sub

    ''' <summary>
    ''' Single-value layout: the reading in large digits centred across the form, stability as the
    ''' first stat's standard deviation with one extra decimal place, and the temperature with its
    ''' own deviation. An out-of-limit reading gets a white diagonal stroke through the digits.
    ''' </summary>
    Sub drawMeasDispStd(ByRef g As Graphics, ByVal sevensegbackindex As Integer, ByVal sbsevensegtext As SolidBrush, ByVal sbsevensegback As SolidBrush)

        Dim valuetext As String = ""

        variabledisplay(result.average.reading, result.average.numformat, valuetext)
        compressstringvalues(valuetext)
        draw7seg(g, valuetext, Width / 2, 19, bm7seglarge, sevensegbackindex)

        If result.average.limlo + result.average.limhi > 0 Then
            Dim pen As New Pen(Color.White, 5)
            g.DrawLine(pen, 30, 7, 449, 106)
        End If

        variabledisplay(result.stats(0).stddev, result.average.numformatextradp, valuetext)
        compressstringvalues(valuetext)
        g.DrawString("±" & valuetext, ftmenuwesternbutton, sbsevensegtext, 132, 120)
        ' The deviation uses the temperature format with one more digit appended. With
        ' resoltempstring 0.0, a temperature of 20.04 and a deviation of 0.031 print as 20.0 °C
        ' ±0.03.
        g.DrawString(result.average.temp(0).ToString(result.method.resoltempstring) & " °C ±" & result.stats(1).stddev.ToString(result.method.resoltempstring & "0"), ftmenuwesternbutton, sbsevensegtext, 320, 120)

        g.DrawString(lang.names(118), ftmenubutton, sbsevensegtext, 16, 120)
        g.DrawString(lang.names(91), ftmenubutton, sbsevensegtext, 248, 120)

    End Sub
    ''' <summary>
    ''' Shared top part of the two-, three- and four-value layouts: small digits centred on a third
    ''' of the form width, the scale name at the top left, and stability and temperature lines
    ''' below. A diagonal stroke in the text colour marks a reading out of limits.
    ''' </summary>
    Private Sub drawMeasDispParaResult(ByRef g As Graphics, ByVal sevensegbackindex As Integer, ByVal sbsevensegtext As SolidBrush, ByVal sbsevensegback As SolidBrush)

        Dim valuetext As String = ""

        variabledisplay(result.average.reading, result.average.numformat, valuetext)
        compressstringvalues(valuetext)
        draw7seg(g, valuetext, Width / 3, 37, bm7segsmall, sevensegbackindex)
        g.DrawString(lang.names(118), ftmenubutton, sbsevensegtext, 16, 103)

        variabledisplay(result.stats(0).stddev, result.average.numformatextradp, valuetext)
        compressstringvalues(valuetext)

        g.DrawString("±" & valuetext, ftmenuwesternbutton, sbsevensegtext, 125, 103)

        g.DrawString(result.method.scale, ftsmallnarrowfont, sbsevensegtext, 16, 5)


        g.DrawString(lang.names(91), ftmenubutton, sbsevensegtext, 16, 127)
        g.DrawString(result.average.temp(0).ToString(result.method.resoltempstring) & " °C ±" & result.stats(1).stddev.ToString(result.method.resoltempstring & "0"), ftmenuwesternbutton, sbsevensegtext, 125, 127)

        If result.average.limlo + result.average.limhi > 0 Then
            Dim pen As New Pen(sbsevensegtext.Color, 3)
            g.DrawLine(pen, 25, 30, 245, 97)
        End If

    End Sub

    ''' <summary>
    ''' Adds two labelled values, for equation 106 only. Each is right-aligned in a 91-pixel box at
    ''' x 370 with its label 55 pixels to the left: the angular reading from misc(0) in the first
    ''' scale's format, and eqconsts(3) to four decimals.
    ''' </summary>
    Sub drawMeasDisp2Para(ByRef g As Graphics, ByVal sevensegbackindex As Integer, ByVal sbsevensegtext As SolidBrush, ByVal sbsevensegback As SolidBrush)

        Dim rectA, rectB As RectangleF

        rectA = New RectangleF(370, 53, 91, 30)
        rectB = New RectangleF(370, 85, 91, 30)


        drawMeasDispParaResult(g, sevensegbackindex, sbsevensegtext, sbsevensegback)

        Select Case result.method.scaleequation()
            Case 106
                g.DrawString("°a:", ftmenuvalue, sbsevensegtext, rectA.X - 55, rectA.Y)
                DrawStringRightAlign(g, result.average.misc(0).ToString(dformToStringFormat(scales.items(0).dform)), ftmenuwesternvalue, sbsevensegtext, rectA)
                g.DrawString(lang.names(191), ftmenuvalue, sbsevensegtext, rectB.X - 55, rectB.Y)
                DrawStringRightAlign(g, result.eqconsts(3).ToString("0.0000"), ftmenuwesternvalue, sbsevensegtext, rectB)
        End Select

    End Sub

    ''' <summary>
    ''' Three labelled rows, 32 pixels apart. First the angular reading; then eqconsts(3) to four
    ''' decimals for equations 102 and 105, or eqconsts(2) to two decimals otherwise; last the tube
    ''' length to three decimals in dm.
    ''' </summary>
    Sub drawMeasDisp3Para(ByRef g As Graphics, ByVal sevensegbackindex As Integer, ByVal sbsevensegtext As SolidBrush, ByVal sbsevensegback As SolidBrush)

        Dim rectA, rectB, rectc As RectangleF

        rectA = New RectangleF(370, 37, 91, 30)
        rectB = New RectangleF(370, 69, 91, 30)
        rectc = New RectangleF(370, 101, 91, 30)


        drawMeasDispParaResult(g, sevensegbackindex, sbsevensegtext, sbsevensegback)

        g.DrawString("°a:", ftmenuvalue, sbsevensegtext, rectA.X - 55, rectA.Y)
        DrawStringRightAlign(g, result.average.misc(0).ToString(dformToStringFormat(scales.items(0).dform)), ftmenuwesternvalue, sbsevensegtext, rectA)

        Select Case methods.items(methods.selected).scaleequation()
            Case 102
                g.DrawString(lang.names(191), ftmenuvalue, sbsevensegtext, rectB.X - 55, rectB.Y)
                DrawStringRightAlign(g, result.eqconsts(3).ToString("0.0000"), ftmenuwesternvalue, sbsevensegtext, rectB)
            Case 105
                g.DrawString(lang.names(191), ftmenuvalue, sbsevensegtext, rectB.X - 55, rectB.Y)
                DrawStringRightAlign(g, result.eqconsts(3).ToString("0.0000"), ftmenuwesternvalue, sbsevensegtext, rectB)
            Case Else
                g.DrawString(lang.names(193), ftmenuvalue, sbsevensegtext, rectB.X - 55, rectB.Y)
                DrawStringRightAlign(g, result.eqconsts(2).ToString("0.00"), ftmenuwesternvalue, sbsevensegtext, rectB)
        End Select

        g.DrawString(lang.names(189), ftmenuvalue, sbsevensegtext, rectc.X - 55, rectc.Y)
        DrawStringRightAlign(g, result.method.tubelength.ToString("0.000") & " dm", ftmenuwesternvalue, sbsevensegtext, rectc)

    End Sub

    ''' <summary>
    ''' Four rows, 31 pixels apart. Equation 107 shows the angular reading and eqconsts(3) and (4)
    ''' to four decimals. Equation 104 shows misc(0) and misc(1) in the reading's format and
    ''' eqconsts(3) to two decimals. The tube length always fills the last row.
    ''' </summary>
    Sub drawMeasDisp4Para(ByRef g As Graphics, ByVal sevensegbackindex As Integer, ByVal sbsevensegtext As SolidBrush, ByVal sbsevensegback As SolidBrush)

        Dim rectdis1, rectdis2, rectdis3, rectdis4 As RectangleF
        Dim valuetext As String = ""

        rectdis1 = New RectangleF(370, 33, 91, 30)
        rectdis2 = New RectangleF(370, 64, 91, 30)
        rectdis3 = New RectangleF(370, 95, 91, 30)
        rectdis4 = New RectangleF(370, 126, 91, 30)

        drawMeasDispParaResult(g, sevensegbackindex, sbsevensegtext, sbsevensegback)


        Select Case methods.items(methods.selected).scaleequation()
            Case 107 'calcdisp_4_para
                g.DrawString("°a:", ftmenuvalue, sbsevensegtext, rectdis1.X - 55, rectdis1.Y)
                variabledisplay(result.average.misc(0), result.average.numformat, valuetext)
                DrawStringRightAlign(g, valuetext, ftmenuwesternvalue, sbsevensegtext, rectdis1)

                g.DrawString(lang.names(191), ftmenuvalue, sbsevensegtext, rectdis2.X - 55, rectdis2.Y)
                DrawStringRightAlign(g, result.eqconsts(3).ToString("0.0000"), ftmenuwesternvalue, sbsevensegtext, rectdis2)
                g.DrawString(lang.names(309), ftmenuvalue, sbsevensegtext, rectdis3.X - 55, rectdis3.Y)
                DrawStringRightAlign(g, result.eqconsts(4).ToString("0.0000"), ftmenuwesternvalue, sbsevensegtext, rectdis3)
            Case 104 'calcdisp_4_para
                variabledisplay(result.average.misc(0), result.average.numformat, valuetext)
                g.DrawString("°z:", ftmenuvalue, sbsevensegtext, rectdis1.X - 55, rectdis1.Y)

                DrawStringRightAlign(g, valuetext, ftmenuwesternvalue, sbsevensegtext, rectdis1)
                variabledisplay(result.average.misc(1), result.average.numformat, valuetext)

                g.DrawString("POL:", ftmenuvalue, sbsevensegtext, rectdis2.X - 55, rectdis2.Y)
                DrawStringRightAlign(g, valuetext, ftmenuwesternvalue, sbsevensegtext, rectdis2)
                g.DrawString(lang.names(188), ftmenuvalue, sbsevensegtext, rectdis3.X - 55, rectdis3.Y)
                DrawStringRightAlign(g, result.eqconsts(3).ToString("0.00"), ftmenuwesternvalue, sbsevensegtext, rectdis3)

        End Select

        g.DrawString(lang.names(189), ftmenuvalue, sbsevensegtext, rectdis4.X - 55, rectdis4.Y)
        DrawStringRightAlign(g, result.method.tubelength.ToString("0.000") & " dm", ftmenuwesternvalue, sbsevensegtext, rectdis4)

    End Sub

    ''' <summary>
    ''' Draws a string with seven-segment bitmaps, centred on x. bm is indexed by character and then
    ''' by colour set: rows 0-9 are digits, 10 is minus, 11 is any other character and 12 is the
    ''' decimal point. Dots take no cell of their own; a second pass draws them at the lower right
    ''' of the preceding digit.
    ''' </summary>
    Sub draw7seg(ByRef g As Graphics, ByVal s As String, ByVal x As Integer, ByVal y As Integer, ByRef bm As Bitmap(,), Optional ByVal bmoption As Integer = 0)

        Dim bmtodraw As Image
        Dim digitstr As String = ""
        Dim n As Integer = 0
        Dim i, bmwidth, digitcount, startx, bmdotheight, bmdotwidth As Integer

        ' The pitch and dot offsets scale with the glyph size, and Integer assignment rounds them.
        ' A 40-pixel glyph gives a pitch of 45 (from 45.2) and a dot offset of 34 (from 33.96).
        bmwidth = bm(0, bmoption).Width * 1.13
        bmdotheight = bm(0, bmoption).Height * 0.88
        bmdotwidth = bm(0, bmoption).Width * 0.849
        digitcount = 0
        For i = 1 To s.Length
            If Not s.Substring(i - 1, 1) = "." Then digitcount += 1
        Next
        ' Example: "12.5" at x 240 with pitch 45 has 3 cells, so startx = 240 - 67.5, rounded to
        ' 172. The digits go at 172, 217 and 262, and the dot after the 2 goes at 172 + 45 + 34 =
        ' 251. A leading dot would land one pitch left of startx.
        startx = x - ((digitcount * bmwidth) / 2)

        'Draw the number

        For i = 0 To s.Length - 1
            If Not s.Substring(i, 1) = "." Then
                Select Case s.Substring(i, 1)
                    Case "0"
                        bmtodraw = bm(0, bmoption)
                    Case "1"
                        bmtodraw = bm(1, bmoption)
                    Case "2"
                        bmtodraw = bm(2, bmoption)
                    Case "3"
                        bmtodraw = bm(3, bmoption)
                    Case "4"
                        bmtodraw = bm(4, bmoption)
                    Case "5"
                        bmtodraw = bm(5, bmoption)
                    Case "6"
                        bmtodraw = bm(6, bmoption)
                    Case "7"
                        bmtodraw = bm(7, bmoption)
                    Case "8"
                        bmtodraw = bm(8, bmoption)
                    Case "9"
                        bmtodraw = bm(9, bmoption)
                    Case "-"
                        bmtodraw = bm(10, bmoption)
                    Case Else
                        bmtodraw = bm(11, bmoption)
                End Select

                g.DrawImage(bmtodraw, startx + (bmwidth * n), y)
                n = n + 1
            End If
        Next

        'Draw the dots
        n = 0

        For i = 0 To s.Length - 1
            If s.Substring(i, 1) = "." Then
                g.DrawImage(bm(12, bmoption), startx + ((bmwidth * (n - 1)) + bmdotwidth), y + bmdotheight)
            Else
                n = n + 1
            End If
        Next

    End Sub


    ''' <summary>
    ''' Width in pixels of a string's digits with the same 1.13 pitch as draw7seg, but skipping
    ''' spaces as well as dots. "12.5" with a 40-pixel glyph gives 3 × 45 = 135. Unlike draw7seg, it
    ''' takes a one-dimensional bitmap array.
    ''' </summary>
    Function measure7seg(ByVal s As String, ByRef bm() As Bitmap) As Integer
        Dim digitstr As String = ""
        Dim i, bmwidth As Integer
        Dim digitcount As Integer = 0
        bmwidth = bm(0).Width * 1.13
        For i = 0 To s.Length - 1
            If (Not s.Substring(i, 1) = ".") And (Not s.Substring(i, 1) = " ") Then digitcount += 1
        Next

        Return digitcount * bmwidth

    End Function

    ''' <summary>
    ''' Redraws every button in one state; the reading-settings panel gets row 0, meaning no row
    ''' highlighted.
    ''' </summary>
    Private Sub updateButtons(ByVal buttonstate As Integer)

        updateReadButton(buttonstate)
        updateRecordButton(buttonstate)
        updateZeroButton(buttonstate)
        updateRecordButton(buttonstate)
        updateMenuButton(buttonstate)
        updateDataButton(buttonstate)
        updateRCPButton(buttonstate, 0)
        updateMethodButton(buttonstate)
        updateExpandButton(buttonstate)

    End Sub

    ''' <summary>
    ''' The Record button is disabled when recording is off, or when the mode is not saved_results
    ''' and neither a printer nor CSV output is set. With recordafterread it shows one label, after
    ''' a save another, and otherwise the default label with the disabled icon but the requested
    ''' state.
    ''' </summary>
    Private Sub updateRecordButton(ByVal buttonstate As Integer)
        If config.record.mode = classrecord.resultstoragetype.turnedoff Then
            drawiconbutton(bmPrint, BUTTON_DISABLED, lang.keyrefs(33), MENUICONS_RECORDDISABLED, True, BUTTONCOLOUR_BLUE)
        ElseIf config.record.mode <> classrecord.resultstoragetype.saved_results And config.record.printer = classrecord.printertype.none And config.record.csv = 0 Then
            drawiconbutton(bmPrint, BUTTON_DISABLED, lang.keyrefs(33), MENUICONS_RECORDDISABLED, True, BUTTONCOLOUR_BLUE)
        ElseIf config.record.recordafterread Then
            drawiconbutton(bmPrint, buttonstate, lang.keyrefs(37), MENUICONS_RECORDENABLED, True, BUTTONCOLOUR_BLUE)
        ElseIf result.saved = classresult.actions.saved_to_db Then
            drawiconbutton(bmPrint, buttonstate, lang.keyrefs(36), MENUICONS_RECORDENABLED, True, BUTTONCOLOUR_BLUE)
        Else
            drawiconbutton(bmPrint, buttonstate, lang.keyrefs(33), MENUICONS_RECORDDISABLED, True, BUTTONCOLOUR_BLUE)
        End If

        picButPrint.Image = bmPrint
    End Sub

    ''' <summary>
    ''' During a measurement read the label gets keyrefs(17) in front, matching the cancel that
    ''' releasing Read performs, and turns grey once cancel is set. Other read types leave the
    ''' button up with its plain label, whatever state is asked for.
    ''' </summary>
    Private Sub updateReadButton(ByVal buttonstate As Integer)

        If galravelfullread.busy Then
            If galravelfullread.readtype = classThreadFullRead.readtypes.measurement Then
                If Not galravelfullread.cancel Then
                    drawiconbutton(bmRead, buttonstate, lang.keyrefs(17) & " " & lang.keyrefs(4), MENUICONS_GREENREAD, True, BUTTONCOLOUR_GREEN)
                Else
                    drawiconbutton(bmRead, BUTTON_DISABLED, lang.keyrefs(17) & " " & lang.keyrefs(4), MENUICONS_GREENREAD, True, BUTTONCOLOUR_GREEN)
                End If
            Else
                drawiconbutton(bmRead, BUTTON_UP, lang.keyrefs(4), MENUICONS_GREENREAD, True, BUTTONCOLOUR_GREEN)
            End If
        Else
            drawiconbutton(bmRead, buttonstate, lang.keyrefs(4), MENUICONS_GREENREAD, True, BUTTONCOLOUR_GREEN)
        End If

        picButRead.Image = bmRead
    End Sub

    ''' <summary>
    ''' The standby icon resource holds two 12 × 13 frames side by side. The pressed state copies
    ''' the second frame, at x 12, onto the button at (6, 57).
    ''' </summary>
    Private Sub updateMenuButton(ByVal buttonstate As Integer)

        Dim g As Graphics = Graphics.FromImage(bmMenu)

        drawiconbutton(bmMenu, buttonstate, lang.keyrefs(2), MENUICONS_MAIN, True, BUTTONCOLOUR_RED)

        Dim sourcecircle As Rectangle
        Dim destcircle As Rectangle
        Dim pressedvalue As Integer = 0

        If buttonstate = BUTTON_DOWN Then
            pressedvalue = 1
        End If
        sourcecircle = New Rectangle(pressedvalue * 12, 0, 12, 13)
        destcircle = New Rectangle(6, 57, 12, 13)
        g.DrawImage(My.Resources.bm_standbyicon, destcircle, sourcecircle, GraphicsUnit.Pixel)

        picButMenu.Image = bmMenu
    End Sub

    ''' <summary>
    ''' Shows the selected method while no valid result is shown, and otherwise the method the
    ''' result was read with. Its icon is looked up by name and stays Nothing when no method of that
    ''' name exists. The caption is lang.names(138) trimmed and with its last character removed, so
    ''' "Abc:" becomes "Abc".
    ''' </summary>
    Private Sub updateMethodButton(ByVal buttonstate As Integer)

        Dim g As Graphics = Graphics.FromImage(bmMethod)
        Dim myicon As Bitmap = Nothing
        Dim methodname, methodtype As String

        If result.saved = classresult.actions.none Or result.saved = classresult.actions.error_detected Then
            methodname = methods.items(methods.selected).name
            myicon = methods.items(methods.selected).idbitmap
        Else
            methodname = result.method.name
            Dim methodindex As Integer = methods.findindex(result.method.name)
            If methodindex > -1 Then
                myicon = methods.items(methodindex).idbitmap
            End If
        End If

        methodtype = lang.names(138)
        methodtype = methodtype.Trim
        methodtype = methodtype.Substring(0, methodtype.Length - 1)

        drawMethodButton(bmMethod, BUTTONCOLOUR_ORANGE, buttonstate, methodtype, methodname, myicon)

        picButMethod.Image = bmMethod
    End Sub

    Private Sub updateDataButton(ByVal buttonstate As Integer)

        Dim g As Graphics = Graphics.FromImage(bmData)

        drawiconbutton(bmData, buttonstate, lang.names(278), MENUICONS_DATA, True, BUTTONCOLOUR_BROWN)

        picButData.Image = bmData
    End Sub

    ''' <summary>
    ''' Both branches disable the panel, so it is disabled whenever a read is running, whatever the
    ''' recurrence setting.
    ''' </summary>
    Private Sub updateRCPButton(ByVal buttonstate As Integer, ByVal selecteditem As Integer)
        If Not (config.read.recurrence = 1) And galravelfullread.busy Then
            buttonstate = BUTTON_DISABLED
        ElseIf galravelfullread.busy Then
            buttonstate = BUTTON_DISABLED
        End If

        drawRCPButton(buttonstate, selecteditem)

        picButRCP.Image = bmConfig

    End Sub

    ''' <summary>
    ''' Between the opening and measure stages of a zero or span read, the button shows keyrefs(17)
    ''' before its name (a span shows no name) and is greyed once cancel is set. Otherwise it shows
    ''' its plain name.
    ''' </summary>
    Private Sub updateZeroButton(ByVal buttonstate As Integer)

        If galravelfullread.stage > classThreadFullRead.stages.opening And galravelfullread.stage <= classThreadFullRead.stages.measure _
        And (galravelfullread.readtype = classThreadFullRead.readtypes.zero Or galravelfullread.readtype = classThreadFullRead.readtypes.span) Then

            Dim calname As String = lang.names(6)

            If galravelfullread.readtype = classThreadFullRead.readtypes.span Then calname = ""


            If Not galravelfullread.cancel Then
                drawiconbutton(bmZero, buttonstate, lang.keyrefs(17) & " " & calname, MENUICONS_CALIB, True, BUTTONCOLOUR_PURPLE)
            Else
                drawiconbutton(bmZero, BUTTON_DISABLED, lang.keyrefs(17) & " " & calname, MENUICONS_CALIB, True, BUTTONCOLOUR_PURPLE)
            End If

        Else

            drawiconbutton(bmZero, buttonstate, lang.names(6), MENUICONS_CALIB, True, BUTTONCOLOUR_PURPLE)

        End If

        picButZero.Image = bmZero

    End Sub

    Private Sub updateModeMethodButton(ByVal buttonstate As Integer, ByVal selecteditem As Integer)
        updateRCPButton(buttonstate, selecteditem)
        picButRCP.Image = bmConfig
    End Sub

    ''' <summary>
    ''' Drawn pressed only once a read has finished. The long press that opens the recording setup
    ''' is armed in every state.
    ''' </summary>
    Private Sub picButPrint_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButPrint.MouseDown
        If galravelfullread.stage = classThreadFullRead.stages.finished Then
            updateRecordButton(BUTTON_DOWN)
        End If

        keyHeldDown = "RECORD"
        timerButtonHeld.Enabled = True
        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' Records the shown result. A valid result is saved, printed or exported. A result already
    ''' saved in measurement-results mode with statistics collected reopens the statistics dialog,
    ''' which can start the next read. When the admin PIN is disabled, any login ends afterwards.
    ''' The display tick also calls this with Nothing arguments for recordafterread.
    ''' </summary>
    Private Sub picButPrint_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButPrint.MouseUp

        timerButtonHeld.Enabled = False

        ' In measurement-results mode, a release after a zero or span read only redraws the
        ' button.
        If Not (galravelfullread.readtype = classThreadFullRead.readtypes.measurement) And config.record.mode = classrecord.resultstoragetype.measurement_results Then
            updateRecordButton(BUTTON_UP)
            Exit Sub
        End If

        If result.saved = classresult.actions.valid Then

            formLeaving()
            setupuiheadercolours(COLOUR_BUTTON_BLUE)
            saveorprintresult()
            formReturning()

        ElseIf config.record.mode = classrecord.resultstoragetype.measurement_results And result.saved = classresult.actions.saved_to_db _
            AndAlso optics.statresults.count > 0 Then

            formLeaving()
            setupuiheadercolours(COLOUR_BUTTON_BLUE)
            frmPrintStatistics.newresult = False
            frmPrintStatistics.ShowDialog()
            formReturning()
            ' When the dialog sets nextresult, the next read starts straight away.
            If frmPrintStatistics.nextresult Then picButRead_MouseUp(Nothing, Nothing)

        End If

        If users.member(USER_ADMIN).pin = users.disablingpin Then
            users.loggedin = USER_NOTLOGGEDIN
        End If

        updateRecordButton(BUTTON_UP)

        lastkeypressdate = Now

    End Sub


    ''' <summary>
    ''' One-shot: hides the key cursor after the interval that KeyUp restarted.
    ''' </summary>
    Private Sub timerDisableKeyCursor_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerDisableKeyCursor.Tick
        timerDisableKeyCursor.Enabled = False
        showcursor = False
    End Sub

    ''' <summary>
    ''' Shows the method button when methods are in use, and the reading-settings panel otherwise.
    ''' This is skipped while the reading is expanded, when both stay hidden. The separator and the
    ''' source panel always follow the expanded flag.
    ''' </summary>
    Private Sub setupModeMethodObjects()
        If Not readingexpanded Then
            If methods.usemethods Then
                updateMethodButton(BUTTON_UP)
                picButMethod.Visible = True
                picButRCP.Visible = False
            Else
                updateRCPButton(BUTTON_UP, 0)
                picButMethod.Visible = False
                picButRCP.Visible = True
            End If
        End If

        picSeparator0.Visible = Not readingexpanded
        picSource.Visible = readingexpanded
    End Sub

    ''' <summary>
    ''' Toggles the expanded state. Visibility is set from the old value before it flips: expanding
    ''' hides both buttons and the separator, then shows and refreshes picSource. Collapsing shows
    ''' both buttons, so setupModeMethodObjects must run afterwards to hide the one not in use.
    ''' </summary>
    Private Sub expandreading()

        Dim expand As Boolean

        expand = readingexpanded

        picButRCP.Visible = expand
        picButMethod.Visible = expand
        picSeparator0.Visible = expand
        picSource.Visible = Not expand

        If expand Then
            readingexpanded = False
        Else
            readingexpanded = True
            UpdateSource()
        End If

    End Sub

    ''' <summary>
    ''' Background for the settings area: grey, or red or green when a valid or saved result with
    ''' limits is shown (red when out of limits). The colour is always blended with mainbackcolour.
    ''' </summary>
    Private Function settingsareabackcolour() As Color

        Dim myreadingbackcolour As Color = Color.FromArgb(218, 216, 214)

        If result.saved = classresult.actions.valid Or result.saved = classresult.actions.saved_to_db Then
            If result.average.limitcount > 0 Then
                If (result.average.limlo + result.average.limhi) > 0 Then
                    myreadingbackcolour = COLOUR_HEADER_DANGER
                Else
                    myreadingbackcolour = COLOUR_HEADER_SUCCESS
                End If
            End If
        End If

        Return colourblend(myreadingbackcolour, mainbackcolour)

    End Function


    Private Sub picButExpand_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButExpand.MouseDown
        updateExpandButton(BUTTON_DOWN)
        lastkeypressdate = Now
    End Sub

    ''' <summary>
    ''' The order matters. expandreading flips the flag, setupModeMethodObjects fixes which button
    ''' shows, and Refresh repaints the form so Paint draws the taller or shorter background band.
    ''' </summary>
    Private Sub picButExpand_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButExpand.MouseUp
        expandreading()
        setupModeMethodObjects()
        Me.Refresh()
        updateExpandButton(BUTTON_UP)
        lastkeypressdate = Now
    End Sub

    ''' <summary>
    ''' Periodic housekeeping. It serves any remote link with waiting data, turns an idle lamp off,
    ''' handles RFID login and logout, logs users out after inactivity, redraws when autozero
    ''' changes, and on every sixth call checks galravel's vital signs. A remote session runs inside
    ''' serialinterface until the host stops sending, so this tick blocks the screen meanwhile.
    ''' </summary>
    Private Sub TimerHalfSecond_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerHalfSecond.Tick

        Dim gp As Graphics = Me.CreateGraphics()
        Dim rfidtag As String
        Dim lampidletime As TimeSpan
        Dim tagusernumber As Integer
        Dim difference As TimeSpan

        ' Serial is checked first, then TCP, then USB; each link with waiting data is served in
        ' turn on the same tick.
        If ComPort1.IsOpen AndAlso ComPort1.BytesToRead > 0 Then
            serialinterface(ComPort1)
        End If

        If TCPDataAvailable() Then serialinterface("TCP")

        If usbcomms.USBCommsDataAvailable() Then serialinterface("USB")

        ' Lamp idle time counts only while both the reader and galravel are idle. It runs from
        ' lamponwatchdog, which formReturning resets.
        If galravel.lampstatus = 1 Then
            If (galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished) And galravel.status = classGalraVel.statuses.idle Then
                lampidletime = Now.Subtract(galravel.lamponwatchdog)
                ' For example, with lampidleoffsecs 600 the lamp goes off on the first tick after
                ' ten idle minutes.
                If lampidletime.TotalSeconds > config.service.lampidleoffsecs Then
                    galravel.LampOffOn(0)
                End If
            End If
        End If

        rfidtag = ""

        ' Tags work only when keeploggedin is positive. The code treats a found number of 0 as no
        ' match and subtracts 1 from any other. The logged-in user's own tag logs them out with
        ' the notice; another user's tag logs that user in, stamps the login time and clears their
        ' failed-login count.
        If ftdi.ReadRFID(ftdi_rfid_handle, rfidtag) Then
            If users.keeploggedin > 0 Then
                tagusernumber = 0
                users.findtagid(rfidtag, tagusernumber)
                If tagusernumber > 0 Then
                    tagusernumber = tagusernumber - 1
                    If tagusernumber = users.loggedin Then
                        showuserlogoutmessage = True
                        timerLogoutMessage.Interval = 2000
                        timerLogoutMessage.Enabled = True
                        users.loggedin = USER_NOTLOGGEDIN
                    Else
                        users.loggedin = tagusernumber
                        users.timeloggedin = Now
                        users.member(users.loggedin).failedlogin = 0
                        users.lastloggedin = users.loggedin
                    End If
                End If

                updateHeader()

            End If
        End If

        If instrument.cfrenabled Then
            If users.loggedin > 0 Then
                difference = Now.Subtract(users.timeloggedin)
                ' Logout needs both the last key press and the login to be older than keeploggedin
                ' seconds. With 300, a user who logged in ten minutes ago and pressed a key two
                ' minutes ago stays logged in.
                If Now > lastkeypressdate.AddSeconds(users.keeploggedin) Then
                    If Now > users.timeloggedin.AddSeconds(users.keeploggedin) Then
                        users.loggedin = USER_NOTLOGGEDIN
                        updateHeader()
                    End If
                End If
            End If
        End If

        ' Remembers autozero between ticks, so a change redraws the panel and buttons once.
        Static lastaz As Byte = 0

        If Not lastaz = optics.autozero Then
            drawMeasurement()
            updateButtons(BUTTON_UP)
        End If

        lastaz = optics.autozero

        Static checkalive As Integer = 0

        ' checkalive counts from 0 to 5. On the call where it exceeds 4 the check runs and the
        ' counter resets, so the check comes every sixth call. It runs only when no read is
        ' running, ftdi_pol_handle is open and the lamp is on.
        If checkalive > 4 Then

            Dim statusbefore As classGalraVel.statuses = galravel.status

            If Not galravelfullread.busy And Not ftdi_pol_handle = 0 Then

                If galravel.lampstatus = 1 Then

                    ' A failed check sets the internal comms error. A later passing check clears
                    ' only that error and leaves any other in place.
                    If Not galravel.CheckVitalSigns Then
                        galravel.errors = "Internal comms error"
                        galravel.status = classGalraVel.statuses.error_internalcomms
                    ElseIf galravel.errors.Contains("Internal comms error") Then
                        galravel.status = classGalraVel.statuses.idle
                        galravel.errors = ""
                    End If

                End If

            End If

            ' The panel is redrawn only if galravel.status changed.
            If Not galravel.status = statusbefore Then drawMeasurement()


            checkalive = 0
        Else
            checkalive = checkalive + 1
        End If

    End Sub



    ''' <summary>
    ''' The user info is drawn before the header itself; call this after any change to
    ''' users.loggedin.
    ''' </summary>
    Private Sub updateHeader()

        drawHeaderUserLoggedIn(headerinfographic)
        drawHeader(headerbitmap, lang.titles(13), showuserlogoutmessage)
        picHeader.Image = headerbitmap

    End Sub

    ''' <summary>
    ''' List-based method chooser. The first hidenom * 2 methods are left out of the list, so
    ''' positions are offset: with hidenom 1, selected method 4 is position 2. A pick selects the
    ''' method and clears the result if the selection changed. A hold opens the editor after a
    ''' rights check, and the list is shown again until a pick, a quit or quittomeasurementdisplay
    ''' ends the loop. Without methods it edits the normal method.
    ''' </summary>
    Private Sub methodSelection()

        Dim allowlogin As Boolean = True
        Dim loginok As Boolean
        Dim setttemp As Single = methods.items(methods.selected).settemp
        Dim previousselected As Byte
        Dim loggedin As Boolean = False

        previousselected = methods.selected

        Dim editmethod As Boolean = False
        If methods.usemethods Then
            Do
                alist.title = lang.dialogs(79)
                ' A selected method inside the hidden range starts the list at the top.
                If methods.selected >= methods.hidenom * 2 Then
                    alist.curpos = methods.selected - (methods.hidenom * 2)
                Else
                    alist.curpos = 0
                End If
                alist.items.Clear()
                alist.action = classalist.actionresult.none

                For k As Integer = 0 + (methods.hidenom * 2) To methods.items.Count - 1
                    alist.items.Add(New classalist.classitem(methods.items(k).name, buttoncolouropt, MENUICONS_OPTOFF))
                    alist.items(alist.items.Count - 1).idbitmap = methods.items(k).idbitmap
                Next

                ' A nonzero selectmeth replaces the list with number entry; holding is only
                ' enabled for the list.
                If methods.selectmeth = 0 Then
                    alist.allowhold = 1
                    alist.showprevcurpos = True
                    frm_UIListDialog.ShowDialog()
                    alist.allowhold = 0
                Else
                    frm_UIMethodNumEntry.ShowDialog()
                End If

                If Not alist.action = classalist.actionresult.quit Then
                    If alist.action = classalist.actionresult.selected Then
                        methods.selected = alist.curpos + (methods.hidenom * 2)
                        If Not previousselected = methods.selected Then
                            result.clear()
                            printheader = 0
                        End If

                    ElseIf alist.action = classalist.actionresult.held Then

                        ' A user with the method right edits straight away. Otherwise, unless the
                        ' admin PIN is disabled, a login titled with the method name cut to 250
                        ' pixels is asked, and the login must carry the setup right.
                        If users.loggedin <> USER_NOTLOGGEDIN And users.member(users.loggedin).rights And classusers.enumrights.method Then
                            editmethod = True
                        Else

                            If users.member(USER_ADMIN).pin <> users.disablingpin Then
                                frm_UIPasswordEntry.buttonheld = True
                                Dim gps As Graphics = Me.CreateGraphics() ' pass just GCD values into routine
                                Dim mytext As String
                                mytext = lang.names(138) & alist.items(alist.curpos).ToString
                                trimstring(gps, ftmenuvalue, mytext, "...", 250)
                                gps.Dispose()
                                loginok = users.login(mytext)

                                If loginok Then
                                    If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                                        editmethod = True
                                        loggedin = True
                                    Else
                                        msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129))
                                    End If
                                End If

                            Else
                                editmethod = True
                            End If

                        End If

                        ' The method is found again by its list name, edited in methodtoedit and
                        ' written back with methods.edit only when it differs. Setting held keeps
                        ' the loop going so the list returns after editing, unless a return to the
                        ' measurement display was requested.
                        If editmethod Then
                            methods.copycontents(methods.items(methods.findindex(alist.items(alist.curpos).ToString)), methodtoedit)

                            frmMenuSetupMethodItem.titletype = 2
                            frmMenuSetupMethodItem.allowdelete = False
                            frmMenuSetupMethodItem.allowadvanced = True
                            frmMenuSetupMethodItem.buttonheld = Not loggedin

                            methods.selected = alist.curpos + (methods.hidenom * 2)
                            frmMenuSetupMethodItem.ShowDialog()
                            frmMenuSetupMethodItem.buttonheld = False

                            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then methods.edit(methodtoedit, methods.findindex(methodtoedit.name))

                            If Not menus.quittomeasurementdisplay Then alist.action = classalist.actionresult.held

                            allowlogin = False
                        End If
                    End If
                End If

                If menus.quittomeasurementdisplay Then
                    alist.action = classalist.actionresult.quit
                End If
            Loop While alist.action = classalist.actionresult.held

        Else

            methodtoedit = methods.items(METHOD_NORMAL)
            frmMenuSetupMethodItem.titletype = 0
            frmMenuSetupMethodItem.allowdelete = False
            frmMenuSetupMethodItem.allowadvanced = True
            frmMenuSetupMethodItem.ShowDialog()

        End If

    End Sub

    ''' <summary>
    ''' When the span method is selected and hidenom is set, selection goes back to the method
    ''' chosen before the span. If that one fails validateselectedmethod, initselectedmethod is used
    ''' instead, and the result is cleared.
    ''' </summary>
    Private Sub autodeselectspanmethod()
        If methods.selected = METHOD_SPAN And methods.hidenom Then
            methods.selected = methods.previousselected
            If Not validateselectedmethod() Then methods.initselectedmethod()
            result.clear()
        End If
    End Sub

    ''' <summary>
    ''' Mode or method selection behind the changeprod right, with the same login and disabled-PIN
    ''' rules as elsewhere. Any change of selection or settings afterwards clears the result, zero
    ''' mode and collected statistics, and rebuilds the buttons.
    ''' </summary>
    Private Sub modemethodselected()

        Dim allowed As Boolean = True
        Dim previousselectedmode As Integer
        Dim tempmeth As New classmethods.classmethod()
        Dim titletxt As String
        Dim g As Graphics


        ' Indexed by usemethods; index 0 gives the Mode title used in the rights message.
        Dim RCPtitle() As String = {"Mode", "Method"}
        previousselectedmode = methods.selected
        titletxt = RCPtitle(methods.usemethods)

        ' The list starts at hidenom * 2, so with hidenom 1 and two or fewer methods there would
        ' be nothing to choose.
        If methods.usemethods <> 0 And methods.hidenom <> 0 And methods.items.Count <= 2 Then
            allowed = False
        End If

        If allowed Then
            If galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished Then
                methods.items(methods.selected).copycontents(tempmeth)
                formLeaving()
                setupheadercolours(COLOUR_HEADER_WARNING)

                ' A span selection is undone before the chooser opens, so the chooser starts from
                ' an ordinary method.
                autodeselectspanmethod()

                If users.loggedin > 0 Then
                    If users.member(users.loggedin).rights And classusers.enumrights.changeprod Then

                        If methods.usemethods Then
                            methodSelection()
                        Else
                            methods.copycontents(methods.items(METHOD_NORMAL), methodtoedit)
                            frmMenuSetupMethodItem.allowdelete = False
                            frmMenuSetupMethodItem.allowadvanced = True
                            frmMenuSetupMethodItem.titletype = 0
                            frmMenuSetupMethodItem.ShowDialog()
                            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                                methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                            End If
                        End If

                    Else
                        logininsuffientrights(titletxt)
                    End If
                Else
                    If Not users.member(USER_ADMIN).pin = users.disablingpin And Not users.member(USER_OPERATOR).pin = users.disablingpin Then
                        If methods.usemethods Then
                            allowed = users.login(lang.names(169))
                        Else
                            allowed = users.login(lang.dialogs(156))
                        End If

                        If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                            updateHeader()
                            If users.member(users.loggedin).rights And _
                                classusers.enumrights.changeprod Then

                                If methods.usemethods Then
                                    methodSelection()
                                Else
                                    methods.copycontents(methods.items(METHOD_NORMAL), methodtoedit)
                                    frmMenuSetupMethodItem.allowdelete = False
                                    frmMenuSetupMethodItem.allowadvanced = True
                                    frmMenuSetupMethodItem.titletype = 0
                                    frmMenuSetupMethodItem.ShowDialog()
                                    If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                                        methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                                        syslog.add(classsyslog.types.settings, "Reading configuration altered. (" & methodtoedit.summary & ")")
                                    End If
                                End If

                            Else
                                logininsuffientrights(titletxt)
                            End If
                        End If

                    Else
                        ' With either PIN disabled the chooser runs under a temporary admin or
                        ' operator login, which ends straight afterwards.
                        If users.member(USER_ADMIN).pin = users.disablingpin Then
                            users.loggedin = USER_ADMIN
                        Else
                            users.loggedin = USER_OPERATOR
                        End If

                        updateHeader()

                        If methods.usemethods Then
                            methodSelection()
                        Else
                            methods.copycontents(methods.items(METHOD_NORMAL), methodtoedit)
                            frmMenuSetupMethodItem.allowdelete = False
                            frmMenuSetupMethodItem.allowadvanced = True
                            frmMenuSetupMethodItem.titletype = 0
                            frmMenuSetupMethodItem.ShowDialog()
                            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                                methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                                syslog.add(classsyslog.types.settings, "Reading configuration altered. (" & methodtoedit.summary & ")")
                            End If
                        End If
                        users.loggedin = USER_NOTLOGGEDIN
                        updateHeader()

                    End If
                End If

                ' Common logout rule: any login ends unless cfrenabled is set and keeploggedin is
                ' nonzero.
                If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Then users.loggedin = USER_NOTLOGGEDIN

                ' Both the index and the settings are compared with the snapshot, so a different
                ' method and an edited one both count as a change.
                If Not methods.selected = previousselectedmode OrElse tempmeth.different(methods.items(methods.selected), False) Then
                    result.clear()
                    methods.zeromode = False
                    optics.statresults.count = 0
                    ' A span selection takes over the set temperature of the method selected
                    ' before it.
                    If methods.selected = METHOD_SPAN Then
                        methods.items(METHOD_SPAN).settemp = tempmeth.settemp
                    End If
                    updateRCPButton(BUTTON_UP, 0)
                    setupModeMethodObjects()
                    setupheadercolours(COLOUR_HEADER_SUCCESS)

                    g = Graphics.FromImage(bmMeasurement)
                    drawMeasDispCommonItems(g)
                    g.Dispose()

                End If

                updateHeader()
                formReturning()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Editor entry from a long press on the method button. With allowlogin False, a logged-in user
    ''' who lacks the method right gets the rights message instead of a login prompt; with nobody
    ''' logged in a login is always offered. Edits are copied back only when they differ, and the
    ''' change is logged.
    ''' </summary>
    Private Sub methodselectedtoedit(ByVal nameofmethodselected As String, ByVal allowlogin As Boolean)

        Dim editmethod As Boolean = False
        Dim loginok As Boolean = False
        Dim loggedin As Boolean

        loggedin = False

        If users.loggedin = USER_NOTLOGGEDIN Then allowlogin = True

        If users.loggedin <> USER_NOTLOGGEDIN And users.member(users.loggedin).rights And classusers.enumrights.method Then
            editmethod = True
        Else

            If allowlogin Then
                If users.member(USER_ADMIN).pin <> users.disablingpin Then
                    frm_UIPasswordEntry.buttonheld = True

                    Dim gps As Graphics = Me.CreateGraphics() ' pass just GCD values into routine
                    Dim mytext As String

                    mytext = lang.names(138) & nameofmethodselected
                    trimstring(gps, ftmenuvalue, mytext, "...", 250)
                    gps.Dispose()
                    loginok = users.login(mytext)

                    updateHeader()
                    If loginok Then
                        If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                            editmethod = True
                            loggedin = True
                        Else
                            msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129))
                        End If
                    End If
                Else
                    editmethod = True
                End If
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(128) & lang.dialogs(129))
            End If
        End If


        If editmethod Then
            methods.copycontents(methods.items(methods.findindex(nameofmethodselected)), methodtoedit)
            frmMenuSetupMethodItem.titletype = 2
            frmMenuSetupMethodItem.allowdelete = False
            frmMenuSetupMethodItem.allowadvanced = True
            frmMenuSetupMethodItem.buttonheld = Not loggedin

            ' Selection moves to the edited method before the editor opens.
            methods.selected = methods.findindex(nameofmethodselected)
            frmMenuSetupMethodItem.ShowDialog()
            frmMenuSetupMethodItem.buttonheld = False
            If methodtoedit.different(methods.items(methods.findindex(methodtoedit.name)), False) Then
                methods.edit(methodtoedit, methods.findindex(methodtoedit.name))
                syslog.add(classsyslog.types.settings, "Method " & methodtoedit.name & " altered. (" & methodtoedit.summary & ")")
            End If

            If Not menus.quittomeasurementdisplay Then alist.action = classalist.actionresult.held

        End If

    End Sub

    ''' <summary>
    ''' Sets the header colours and picks the matching header icon. Colours are compared by ARGB
    ''' value because Color equality also compares how a colour was named, so an equal colour built
    ''' another way would not match.
    ''' </summary>
    Private Sub setupheadercolours(ByVal headercolour As Color)

        setupuiheadercolours(headercolour)

        If headercolour.ToArgb = COLOUR_HEADER_DANGER.ToArgb Then
            globalheadericon = MENUICONS_MAIN
        ElseIf headercolour.ToArgb = COLOUR_HEADER_WARNING.ToArgb Then
            globalheadericon = MENUICONS_OPTIONONORANGE
        ElseIf headercolour.ToArgb = COLOUR_HEADER_PURPLE.ToArgb Then
            globalheadericon = MENUICONS_CALIB
        ElseIf headercolour.ToArgb = COLOUR_HEADER_SUCCESS.ToArgb Then
            globalheadericon = MENUICONS_HOMEONGREEN
        ElseIf headercolour.ToArgb = COLOUR_HEADER_BROWN.ToArgb Then
            globalheadericon = MENUICONS_DATA
        Else
            globalheadericon = MENUICONS_NONE
        End If

    End Sub

    Private Sub picSource_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picSource.MouseDown
        UpdateSource()
    End Sub

    Private Sub picSource_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picSource.Paint

    End Sub

    ''' <summary>
    ''' UpdateSource can be called from another thread. InvokeRequired then re-runs it on the UI
    ''' thread through this delegate, since controls may only be touched there.
    ''' </summary>
    Delegate Sub UpdateDelegateSource()
    Sub UpdateSource()
        Dim SourceInfo As String = ""
        If Me.InvokeRequired Then
            Me.Invoke(New UpdateDelegateSource(AddressOf UpdateSource))
        Else

            Dim b As New Bitmap(picSource.Width, picSource.Height)
            Dim g As Graphics = Graphics.FromImage(b)
            Dim shownresult As classresult

            ' The source panel shows the valid or saved result. While the measure thread is
            ' between idle and finished it shows newrip instead, and otherwise an empty result
            ' built from the selected method with seven zero readings and dash texts.
            If result.saved = classresult.actions.valid Or result.saved = classresult.actions.saved_to_db Then
                shownresult = result
            Else
                If galravelmeasure.status <> classThreadPolMeasure.STATUSES.idle And galravelmeasure.status < classThreadPolMeasure.STATUSES.finished Then
                    shownresult = newrip
                Else
                    Dim emptyreadings(6) As Double
                    shownresult = New classresult(methods.items(methods.selected), emptyreadings, "-", "-")
                End If

            End If


            g.Clear(settingsareabackcolour)
            drawsourcedata(g, shownresult, 0)
            picSource.Image = b

        End If


    End Sub

    ''' <summary>
    ''' Saves, prints and exports the shown result according to config.record.mode. saved is set to
    ''' saved_to_db before anything else, so later releases treat the result as recorded even when
    ''' the database is full. A popup with the action label stays up until the end.
    ''' </summary>
    Private Sub saveorprintresult()

        Dim resultdate As Date = Now()

        Dim savebuttontext As String
        Dim savecount As Integer
        Dim g As Graphics = CreateGraphics()
        Dim recordingdisabled As Boolean = False

        If config.record.mode = classrecord.resultstoragetype.saved_results Then
            savebuttontext = lang.dialogs(24)
        ElseIf config.record.mode = classrecord.resultstoragetype.printersaved_results Then
            savebuttontext = lang.dialogs(25)
        Else
            savebuttontext = lang.dialogs(23)
        End If

        'If recording in results mode (not measurement results, but saves against a quote)
        'Check to see if saved is full
        result.saved = classresult.actions.saved_to_db

        ' In the two saving modes the label shows the number the new entry will get, so 12 saved
        ' gives (13). At MAXSAVEDRESULTS a stop message is shown and the database write is
        ' skipped, though printing still happens.
        If config.record.mode = classrecord.resultstoragetype.saved_results Or config.record.mode = classrecord.resultstoragetype.printersaved_results Then
            savecount = result.noofsavedresults()
            If savecount < MAXSAVEDRESULTS Then
                savebuttontext = savebuttontext & " (" & CStr(savecount + 1) & ")"
            Else
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(493), "", globalicons.stop)
                recordingdisabled = True
            End If
        End If

        ' No popup in system_log or measurement_results modes.
        If Not config.record.mode = classrecord.resultstoragetype.system_log Then
            If Not config.record.mode = classrecord.resultstoragetype.measurement_results Then
                drawPopupPicBox(picPopup, savebuttontext, ftmenubutton)
                picPopup.Visible = True
            End If
        End If

        'Print and record to screen
        If config.record.mode = classrecord.resultstoragetype.printer Or config.record.mode = classrecord.resultstoragetype.printersaved_results Then

            ' PDF output is named from the result's timestamp and batch; any other printer type
            ' gets printresult with the configured address.
            If config.record.printer = classrecord.printertype.pdf Then

                pdfoutput.createsingle(result, "", pdfoutput.createfilename(result.average.datenum, result.batch))

            Else
                result.printresult(config.record.printer, config.record.printeripaddress)
            End If

        End If

        'Do record stuff
        If config.record.mode = classrecord.resultstoragetype.saved_results Or config.record.mode = classrecord.resultstoragetype.printersaved_results Then
            If Not recordingdisabled Then result.savetodatabase()
        End If

        ' Measurement-results mode hands the result to the statistics dialog, which may start the
        ' next read.
        If config.record.mode = classrecord.resultstoragetype.measurement_results Then
            frmPrintStatistics.newresult = True
            frmPrintStatistics.ShowDialog()
            If frmPrintStatistics.nextresult Then picButRead_MouseUp(Nothing, Nothing)
        End If

        ' CSV output has the same mode exclusions as the popup.
        If Not config.record.mode = classrecord.resultstoragetype.system_log Then
            If Not config.record.mode = classrecord.resultstoragetype.measurement_results Then
                If config.record.csv <> 0 Then outputcsvresult()
            End If
        End If

        picPopup.Visible = False

    End Sub


    ''' <summary>
    ''' A click on the header logs the current user out and shows the logout notice for two seconds;
    ''' with nobody logged in it does nothing.
    ''' </summary>
    Private Sub picHeader_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles picHeader.Click

        If users.loggedin > 0 Then
            showuserlogoutmessage = True
            users.loggedin = USER_NOTLOGGEDIN
            updateHeader()
            timerLogoutMessage.Interval = 2000
            timerLogoutMessage.Enabled = True
        End If

    End Sub

    Private Sub timerLogoutMessage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerLogoutMessage.Tick
        timerLogoutMessage.Enabled = False
        showuserlogoutmessage = False
    End Sub

    ''' <summary>
    ''' Must run before any dialog opens from this screen. It stops the half-second poll so remote
    ''' commands and RFID are not processed behind the dialog, clears quittomeasurementdisplay, and
    ''' pauses the display timer while remembering that it ran.
    ''' </summary>
    Public Sub formLeaving()
        formAway = True
        formHome = Not formAway
        menus.quittomeasurementdisplay = False
        timerHalfSecond.Enabled = False
        If timerUpdateMeasureDisplay.Enabled Then
            timerUpdateMeasureDisplay.Enabled = False
            formAwayRestartUpdateStatusAnim = True
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of formLeaving, run after every dialog. It discards RFID reads made meanwhile,
    ''' checks again whether the autozero bits need setting, rebuilds the buttons, header and panel,
    ''' forces a full please-wait redraw and restarts the timers.
    ''' </summary>
    Public Sub formReturning()

        formAway = False
        formHome = Not formAway
        ftdi.PurgeRFID(ftdi_rfid_handle)

        If config.service.autocalib Then
            'You must have changed the methods or turned the power on since leaving the mdf so see if it needs to re-home again.
            If Not (methods.items(methods.selected).name = "span") Then

                ' Set temperatures are compared at two decimals, so 20.004 and 20.0 match. A
                ' mismatch with digitec.setpoint sets the at3 bit.
                If Math.Round(CDbl(methods.items(methods.selected).settemp), 2) <> Math.Round(CDbl(digitec.setpoint), 2) Then
                    optics.autozero = (optics.autozero And 251) Or classoptics.autozerobits.at3
                End If
                ' With homeonwavelenchange set, a wavelength that differs from
                ' galravel.lastwavelen sets machineoff. A nonzero autozero makes the following
                ' ticks show drawpleasewaitautozero instead of readings.
                If config.service.homeonwavelenchange Then
                    If methods.items(methods.selected).wavelength <> galravel.lastwavelen Then
                        optics.autozero = (optics.autozero And 251) Or classoptics.autozerobits.machineoff
                    Else
                        optics.autozero = (optics.autozero And 251)
                    End If
                End If
            End If
        End If


        menus.quittomeasurementdisplay = False
        setupModeMethodObjects()
        setupheadercolours(COLOUR_HEADER_SUCCESS)
        drawHeaderPeltierData(headerinfographic)
        timerUpdateHeader_Tick(Nothing, Nothing)
        ' The lamp idle time restarts on return, so time spent in dialogs does not count.
        If galravel.lampstatus = 1 Then galravel.lamponwatchdog = Now
        drawMeasurement()

        ' Blank forces drawpleasewaitanim to redraw every part of its panel on the next tick.
        ondisplay = ondisplayopts.blank

        timerUpdateMeasureDisplay_Tick(Nothing, Nothing)
        timerHalfSecond.Enabled = True

        If formAwayRestartUpdateStatusAnim Then
            timerUpdateMeasureDisplay.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Asks for eqconsts(3), defaulting to the method's value and limited to 0.0001..1500. For
    ''' equation 107 it also asks for eqconsts(4) in 0..99.9999. Values go into result, not the
    ''' method. Any cancel returns False, which stops the read.
    ''' </summary>
    Function specificrotationdata() As Boolean
        numin.showdialoglimitedrange(lang.names(190), lang.names(191), methods.items(methods.selected).eqconsts(3), 128, "", True, False, True, 0.0001, 1500.0)
        If numin.action = classnumin.actionresults.entered Then
            result.eqconsts(3) = numin.value

            If methods.items(methods.selected).scaleequation = 107 Then
                numin.showdialoglimitedrange(lang.names(190), lang.names(309), methods.items(methods.selected).eqconsts(4), 128, "", True, False, True, 0.0, 99.9999)
                If numin.action = classnumin.actionresults.entered Then
                    result.eqconsts(4) = numin.value
                Else
                    Return False
                End If
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Single prompt for eqconsts(3) in 0.0001..1500, defaulting to the method's value; returns
    ''' False on cancel.
    ''' </summary>
    Function perinvsucrosedata() As Boolean
        numin.showdialoglimitedrange(lang.names(185), lang.names(184) & ":", methods.items(methods.selected).eqconsts(3), 128, "", True, False, True, 0.0001, 1500.0)
        If numin.action = classnumin.actionresults.entered Then
            result.eqconsts(3) = numin.value
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same range and handling as perinvsucrosedata, under a different title.
    ''' </summary>
    Function percentchangedata() As Boolean
        numin.showdialoglimitedrange(lang.names(186), lang.names(184) & ":", methods.items(methods.selected).eqconsts(3), 128, "", True, False, True, 0.0001, 1500.0)
        If numin.action = classnumin.actionresults.entered Then
            result.eqconsts(3) = numin.value
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prompt for eqconsts(2) in -36000..36000, defaulting to the method's value; returns False on
    ''' cancel.
    ''' </summary>
    Function concdata() As Boolean
        numin.showdialoglimitedrange(lang.names(192), lang.names(193), methods.items(methods.selected).eqconsts(2), 128, "", True, False, True, -36000.0, 36000.0, True)
        If numin.action = classnumin.actionresults.entered Then
            result.eqconsts(2) = numin.value
            Return True
        Else
            Return False
        End If
    End Function

    Function puritydata() As Boolean
        ' When rfmport is set, frmCollectRFMData gathers the data, only its OK result counts, and
        ' the manual prompt is skipped. The manual range is 0.01..100.
        If config.read.rfmport > 0 Then
            Return (frmCollectRFMData.ShowDialog = Windows.Forms.DialogResult.OK)
        End If

        numin.showdialoglimitedrange(lang.names(194), lang.names(188), methods.items(methods.selected).eqconsts(3), 128, "", True, False, False, 0.01, 100.0)
        If numin.action = classnumin.actionresults.entered Then
            result.eqconsts(3) = numin.value

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds one CSV line and sends it by serial, UDP or to a USB disk, as config.record.csv
    ''' selects with 1, 2 or 3. The fields are date, time, optional quoted batch, optional user
    ''' (preceded by an Operator field at high_cfr protection), reading, temperature and the
    ''' method's basic CSV fields, ending in CRLF. Returns False only when the USB prompt is
    ''' abandoned or the file cannot be written.
    ''' </summary>
    Function outputcsvresult(Optional ByRef filename As String = "") As Boolean

        Dim resultstr As String
        Dim tempstr As String
        Dim contdialog As Boolean = True

        tempstr = formatreading(result.average.reading, result.average.numformat)

        contdialog = True
        resultstr = config.datetime.datestrformat(result.average.vdate) & "," & result.average.time & ","

        If config.glp.batch Then resultstr = resultstr & """" & result.batch & ""","
        If config.glp.loguser Then
            If users.protectionlevel = classusers.protectionlevels.high_cfr Then resultstr = resultstr & "Operator,"
            resultstr = resultstr & """" & result.user & ""","
        End If
        resultstr = resultstr & tempstr & "," & "" & result.average.temp(0).ToString(result.method.resoltempstring) & ","

        resultstr = resultstr & result.method.outputcsvbasic(methods.usemethods <> 0, False, "", True)

        resultstr = resultstr & vbCrLf

        If config.record.csv = 1 Then
            ComPort1.Write(resultstr)
        ElseIf config.record.csv = 2 Then
            Dim destination(3) As Byte
            destination(0) = 255
            destination(1) = 255
            destination(2) = 255
            destination(3) = 255
            Dim IPaddy As Net.IPAddress = csvaddress(destination)
            Dim sendbytes As Byte()
            ' UDP sends one datagram to port 11000, at the address csvaddress returns when given
            ' an all-255 address; the socket is closed straight away.
            Dim udpClient As Net.Sockets.UdpClient = New Net.Sockets.UdpClient()
            udpClient.Connect(IPaddy, 11000)
            sendbytes = System.Text.ASCIIEncoding.ASCII.GetBytes(resultstr)
            udpClient.Send(sendbytes, sendbytes.Length)
            udpClient.Close()
        ElseIf config.record.csv = 3 Then
            Dim usbdiskname As String = ""
            ' Keeps prompting while singleusbdiskname fails. The popup's first option retries; any
            ' other ends the loop with contdialog False.
            While Not usbdisk.singleusbdiskname(usbdiskname) And contdialog
                If Not msgpopup.showdialog(lang.names(214), lang.dialogsnext(514), lang.keyrefsmuli(24), globalicons.warning) = 1 Then

                    contdialog = False
                End If
            End While

            ' Files go under disk\serialno\CSV Data. A new file is named from the result time in
            ' yyyyMMddHHmmss form and handed back through filename, so a caller can pass it in
            ' again to append more lines to the same file.
            If contdialog And Not usbdiskname = "" Then
                usbdiskname = usbdiskname & "\"
                Try
                    If Not System.IO.Directory.Exists(usbdiskname & instrument.serialno) Then
                        System.IO.Directory.CreateDirectory(usbdiskname & instrument.serialno)
                    End If
                    usbdiskname = usbdiskname & instrument.serialno & "\"

                    If Not System.IO.Directory.Exists(usbdiskname & "CSV Data") Then
                        System.IO.Directory.CreateDirectory(usbdiskname & "CSV Data")
                    End If

                    If filename = "" Then
                        usbdiskname = usbdiskname & "CSV Data\" & result.average.datenum.ToString("yyyyMMddHHmmss") & ".csv"
                        filename = usbdiskname
                    Else
                        usbdiskname = filename
                    End If

                    ' True opens the file for appending.
                    Dim objWriter As New System.IO.StreamWriter(usbdiskname, True)
                    objWriter.Write(resultstr)
                    objWriter.Close()
                    objWriter.Dispose()

                Catch ex As Exception
                    ' Any folder or file error ends with False.
                    contdialog = False
                End Try

            End If
        End If


        Return contdialog


    End Function


    ''' <summary>
    ''' port is either a SerialPort or a string: "TCP" for the network link and any other string for
    ''' USB. On serial it spins until a byte arrives, which blocks the UI thread.
    ''' </summary>
    Public Function serialinterface_readbyte(ByRef port As Object) As Byte

        If TypeOf port Is System.IO.Ports.SerialPort Then
            Dim ports As System.IO.Ports.SerialPort = CType(port, System.IO.Ports.SerialPort)
            Do
            Loop While ports.BytesToRead = 0
            Return ports.ReadByte
        Else
            If CType(port, String) = "TCP" Then
                Return TCPReadByte()
            Else
                Return USBCommsReadByte()
            End If

        End If

    End Function

    Public Sub serialinterface_write(ByRef port As Object, ByVal outstring As String)

        If TypeOf port Is System.IO.Ports.SerialPort Then
            Dim ports As System.IO.Ports.SerialPort = CType(port, System.IO.Ports.SerialPort)

            ports.Write(outstring)
        Else
            If CType(port, String) = "TCP" Then
                TCPWrite(outstring)
            Else
                USBCommsWrite(outstring)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Appends CRLF and sends through the same port dispatch.
    ''' </summary>
    Public Sub serialinterface_writeline(ByRef port As Object, ByVal outstring As String)
        serialinterface_write(port, outstring & vbCrLf)
    End Sub


    ''' <summary>
    ''' Byte and short inputs are read exactly as integers.
    ''' </summary>
    Public Sub serialinterface_inputbyte(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub

    Public Sub serialinterface_inputshort(ByRef port As Object, ByRef inshort As Integer)
        serialinterface_inputinteger(port, inshort)
    End Sub

    ''' <summary>
    ''' Reads a CR-terminated line and converts it with Convert.ToInt16, so only -32768..32767 fit.
    ''' "12" gives 12, while "40000" or text gives 0.
    ''' </summary>
    Public Sub serialinterface_inputinteger(ByRef port As Object, ByRef ininteger As Integer)
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            ininteger = System.Convert.ToInt16(instring)
        Catch ex As Exception
            ininteger = 0
        End Try
    End Sub

    ''' <summary>
    ''' Convert uses the current culture's number format; input it cannot parse gives 0.
    ''' </summary>
    Public Sub serialinterface_inputsingle(ByRef port As Object, ByRef insingle As Single)
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            insingle = System.Convert.ToSingle(instring)
        Catch ex As Exception
            insingle = 0
        End Try
    End Sub

    ''' <summary>
    ''' Same as the single version, with Double precision.
    ''' </summary>
    Public Sub serialinterface_inputdouble(ByRef port As Object, ByRef indouble As Double)
        Dim instring As String = ""
        serialinterface_inputstring(port, instring)
        Try
            indouble = System.Convert.ToDouble(instring)
        Catch ex As Exception
            indouble = 0
        End Try
    End Sub

    ''' <summary>
    ''' Collects bytes up to a CR, which is dropped. It then waits 100 ms and discards one more byte
    ''' if present, such as a line feed after the CR. The loops have no timeout, so the call blocks
    ''' until the CR arrives.
    ''' </summary>
    Public Sub serialinterface_inputstring(ByRef port As Object, ByRef instring As String)

        Dim stopw As Stopwatch
        Dim inbyte As Byte
        instring = ""

        If TypeOf port Is System.IO.Ports.SerialPort Then
            Dim ports As System.IO.Ports.SerialPort = CType(port, System.IO.Ports.SerialPort)
            Do
                If ports.BytesToRead Then
                    inbyte = CByte(ports.ReadByte)
                    If Not inbyte = 13 Then instring = instring & Chr(inbyte)
                    If inbyte = 13 Then Exit Do
                End If
            Loop
            stopw = New Stopwatch
            stopw.Reset()
            stopw.Start()
            Do
            Loop While stopw.ElapsedMilliseconds <= 100

            If ports.BytesToRead > 0 Then inbyte = CByte(ports.ReadByte)

        Else
            If CType(port, String) = "TCP" Then
                Do
                    If TCPDataAvailable() Then
                        inbyte = TCPReadByte()
                        If Not inbyte = 13 Then instring = instring & Chr(inbyte)
                        If inbyte = 13 Then Exit Do
                    End If
                Loop
                stopw = New Stopwatch
                stopw.Reset()
                stopw.Start()
                Do
                Loop While stopw.ElapsedMilliseconds <= 100
                If TCPDataAvailable() Then inbyte = TCPReadByte()
            Else
                Do
                    If USBCommsDataAvailable() Then
                        inbyte = USBCommsReadByte()
                        If Not inbyte = 13 Then instring = instring & Chr(inbyte)
                        If inbyte = 13 Then Exit Do
                    End If
                Loop
                stopw = New Stopwatch
                stopw.Reset()
                stopw.Start()
                Do
                Loop While stopw.ElapsedMilliseconds <= 100
                If USBCommsDataAvailable() Then inbyte = USBCommsReadByte()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Makes control characters visible: each character below 32 becomes its code in brackets, so
    ''' A, CR, LF gives A[13][10]. An empty string gives [null].
    ''' </summary>
    Public Function easyreadstring(ByVal indata As String) As String
        Dim tempstring As String
        Dim i As Integer
        easyreadstring = ""
        If Not indata = "" Then
            For i = 0 To indata.Length - 1
                tempstring = indata.Substring(i, 1)
                If Asc(tempstring) < 32 Then
                    easyreadstring = easyreadstring & "[" & Asc(tempstring).ToString & "]"
                Else
                    easyreadstring = easyreadstring & tempstring
                End If
            Next
        Else
            easyreadstring = "[null]"
        End If

    End Function

    ''' <summary>
    ''' Reports waiting input for either kind of port. A port of any other type falls through and
    ''' returns False.
    ''' </summary>
    Public Function serialinterface_dataavailable(ByRef port As Object) As Boolean
        If TypeOf port Is System.IO.Ports.SerialPort Then
            Dim ports As System.IO.Ports.SerialPort = CType(port, System.IO.Ports.SerialPort)
            Return Not (ports.BytesToRead = 0)
        ElseIf TypeOf port Is String Then
            If CType(port, String) = "TCP" Then
                Return TCPDataAvailable()
            Else
                Return USBCommsDataAvailable()
            End If
        End If

    End Function

    ''' <summary>
    ''' Remote command session, run from the half-second tick on the UI thread. Each pass reads one
    ''' command byte, acts on it, then waits up to one second for the next byte; the session ends
    ''' when that wait finds no data. A popup naming the link is shown on the first byte other than
    ''' 17. On exit the popup is hidden, queued mouse clicks are flushed and the form repainted.
    ''' </summary>
    Public Sub serialinterface(ByRef port As Object)

        Dim inbyte As Integer
        Dim out As String
        Dim clearbuffer As Boolean = False
        Dim itemcount As Long

        Dim stopw As Stopwatch = New Stopwatch()

        Dim popuppending As Boolean

        popuppending = True

        Do
            inbyte = serialinterface_readbyte(port)
            If Not inbyte = 17 Then
                If popuppending Then
                    picPopup.Visible = True
                    If TypeOf port Is System.IO.Ports.SerialPort Then
                        drawPopupPicBox(picPopup, lang.names(113), ftmenubutton)
                    Else
                        If CType(port, String) = "TCP" Then
                            drawPopupPicBox(picPopup, lang.names(223) & " " & lang.names(113), ftmenubutton)
                        Else
                            drawPopupPicBox(picPopup, lang.names(215) & " " & lang.names(113), ftmenubutton)
                        End If
                    End If
                    popuppending = False
                End If
            End If
            ' The codes follow the help text below: 13 reads and replies, R replies in CSV, C plus
            ' Z or S zeros or spans, D repeats reads, S and T set scale and TC, and 21 saves
            ' settings. The other codes are described at their cases.
            Select Case inbyte
                ' Byte 2 starts a pass-through to galravel that lasts until the host sends 2
                ' again, framed by terminal on and off lines.
                Case 2
                    serialinterface_writeline(port, ">Terminal On>")
                    polbypass(port)
                    serialinterface_writeline(port, "<Terminal Off<")
                ' Byte 4 closes the TCP connection if there is one and skips the one-second wait.
                Case 4
                    If IsNothing(mytcpclient) Then Exit Select
                    serialinterface_writeline(port, "Closing.")
                    mytcpstream.Close()
                    mytcpstream = Nothing
                    mytcpclient.Close()
                    mytcpclient = Nothing
                    clearbuffer = True

                ' A measurement read; the reply is the space-separated result, or the state text
                ' from remoteread when no read could start.
                Case 13
                    remoteread(classThreadFullRead.readtypes.measurement, out)
                    serialinterface_writeline(port, out)
                ' Byte 15 answers 1, followed by the current result as outputresulttoserial
                ' formats it.
                Case 15

                    serialinterface_writeline(port, "1")
                    serialinterface_write(port, result.outputresulttoserial)

                Case 18
                    inbyte = serialinterface_readbyte(port)
                    ' The next byte chooses the serial number's form: the character 2 sends it
                    ' whole, and anything else drops its first two characters, giving the help
                    ' text's plain and prefixed variants.
                    If Chr(inbyte) = "2" Then inbyte = 0 Else inbyte = 2
                    serialinterface_writeline(port, " " & software.appcode & " " & (instrument.model) & " No." & (instrument.serialno.Substring(inbyte)))

                ' Byte 27 starts a data command chosen by the next byte: 19 downloads saved
                ' results, 20 clears them, 21 downloads the system log and 22 clears it. N, T and
                ' W are accepted and ignored.
                Case 27
                    inbyte = serialinterface_readbyte(port)
                    If Chr(inbyte) = "N" Or Chr(inbyte) = "n" Then
                    ElseIf Chr(inbyte) = "T" Or Chr(inbyte) = "t" Then

                    ElseIf Chr(inbyte) = "W" Or Chr(inbyte) = "w" Then
                    ElseIf inbyte = 19 Then
                        itemcount = result.noofsavedresults
                        serialinterface_writeline(port, itemcount.ToString)
                        ' The count goes first, then one record per host reply. inbyte is preset
                        ' to 49 so the first record is always sent, and the transfer stops early
                        ' when the host answers anything else. Degree signs become apostrophes.
                        inbyte = 49

                        Dim inputcounter As Integer = 1
                        Do While inputcounter <= itemcount And inbyte = 49
                            result.loadfromdatabase(inputcounter - 1, True, False)
                            out = result.outputresulttoserial
                            out = out.Replace("°", "'")
                            serialinterface_write(port, out)
                            inbyte = serialinterface_readbyte(port)

                            inputcounter += 1
                        Loop

                        syslog.add(classsyslog.types.data, "Saved results downloaded.")
                    ElseIf inbyte = 20 Then
                        ' The clear commands echo 1 before and after clearing, and the action is
                        ' logged.
                        serialinterface_write(port, "1")
                        result.clearall()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.data, "Saved result cleared.")
                    ElseIf inbyte = 21 Then
                        ' Same handshake for the system log, indexed from 0. Each entry is sent as
                        ' type, date, time, user and text on separate lines.
                        itemcount = syslog.count(255, False)
                        serialinterface_writeline(port, itemcount.ToString)
                        Dim inputcounter As Integer = 0
                        inbyte = 49
                        Do While inputcounter < itemcount And inbyte = 49
                            syslog.load(inputcounter, True)
                            out = CByte(syslog.type).ToString & vbCrLf
                            out = out & syslog.datestr & vbCrLf
                            out = out & syslog.timestr & vbCrLf
                            out = out & syslog.username & vbCrLf
                            out = out & syslog.text & vbCrLf
                            out = out.Replace("°", "'")
                            serialinterface_write(port, out)
                            inbyte = serialinterface_readbyte(port)
                            inputcounter = inputcounter + 1
                        Loop

                        syslog.add(classsyslog.types.data, "System log downloaded.")

                    ElseIf inbyte = 22 Then
                        serialinterface_write(port, "1")
                        syslog.clear()
                        serialinterface_writeline(port, "1")
                        syslog.add(classsyslog.types.data, "System log cleared.")
                    End If


                Case 82, 114
                    serialinterface_writeline(port, remotecsv())

                Case 67, 99
                    inbyte = serialinterface_readbyte(port)
                    If Chr(inbyte) = "Z" Or Chr(inbyte) = "z" Then
                        remoteread(classThreadFullRead.readtypes.zero, out)
                        serialinterface_writeline(port, out)
                    ElseIf Chr(inbyte) = "S" Or Chr(inbyte) = "s" Then
                        Dim aim As Double
                        serialinterface_writeline(port, "Enter aim value.")
                        serialinterface_inputdouble(port, aim)
                        ' An aim of 0, which includes any unparsable input, aborts the span.
                        If aim = 0 Then Exit Select
                        ' The span method is selected only for this read, and the previous method
                        ' is restored afterwards. The span counts when there is no device error,
                        ' the result is valid with a nonzero reading and acceptspan accepts the
                        ' aim. Otherwise the result is cleared and the reply is what remoteread
                        ' produced.
                        methods.previousselected = methods.selected
                        methods.selected = METHOD_SPAN
                        If remoteread(classThreadFullRead.readtypes.span, out) Then
                            methods.spanmode = galravel.errors = "" AndAlso result.saved = classresult.actions.valid AndAlso result.average.reading <> 0 AndAlso frmMenuCalibration.acceptspan(aim, False)
                            If methods.spanmode Then out = remotereply() Else result.clear()
                        End If
                        methods.selected = methods.previousselected
                        serialinterface_writeline(port, out)
                    End If

                ' Drift run: the interval arrives as a line of seconds, and a zero, negative or
                ' unparsable value stops here. Timing starts before each read, so with 5 each read
                ' begins 5 s after the previous one began, or at once if the read took longer. Any
                ' incoming byte stops the run and is consumed.
                Case 68, 100
                    serialinterface_writeline(port, "Enter interval in seconds.")
                    serialinterface_inputinteger(port, inbyte)
                    If inbyte <= 0 Then Exit Select
                    Do
                        stopw.Reset()
                        stopw.Start()
                        If remoteread(classThreadFullRead.readtypes.measurement, out) Then out = remotecsv()
                        serialinterface_writeline(port, out)
                        Do Until serialinterface_dataavailable(port) Or stopw.ElapsedMilliseconds >= inbyte * 1000
                        Loop
                    Loop Until serialinterface_dataavailable(port)
                    serialinterface_readbyte(port)

                Case 72, 104
                    serialinterface_writeline(port, (instrument.model) & " Serial Command Help")
                    serialinterface_writeline(port, "Chr    ASCII  Description")
                    serialinterface_writeline(port, "-----  -----  -------------------------------------------------------------")
                    serialinterface_writeline(port, " ^M    13     Outputs a measurement string.")
                    serialinterface_writeline(port, "                Format: READING STABILITY SCALEID TCID ODod TEMP'C")
                    serialinterface_writeline(port, " ^R+1  18+49  Outputs the instruments details.")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.SERIALNO")
                    serialinterface_writeline(port, " ^R+2  18+50  Outputs the instruments details (with serial prefix).")
                    serialinterface_writeline(port, "                Format:  SOFTWAREVERSION MODELNAME No.PFSERIALNO")
                    serialinterface_writeline(port, " ^U    21     Saves settings to non-volatile memory.")
                    serialinterface_writeline(port, " C+S   67+83  Spans the instrument, enter the aim value when prompted.")
                    serialinterface_writeline(port, " C+Z   67+90  Zeros the instrument.")
                    serialinterface_writeline(port, " D     68     Selects the remote driftrun function, enter an interval when")
                    serialinterface_writeline(port, "              prompted in seconds.")
                    serialinterface_writeline(port, "                Format: READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " R     82     Outputs a measurement string in CSV format.")
                    serialinterface_writeline(port, "                Format: READING, STABILITY, SCALEID, TCID, OD, TEMP")
                    serialinterface_writeline(port, " S     83     Selects the reading scale.")
                    serialinterface_writeline(port, "                1 = degree angular ('a), and 2 = degree sugar ('z)")
                    serialinterface_writeline(port, " T     84     Selects the temperature compensation mode (TC).")
                    serialinterface_writeline(port, "                1 = none (nc), 2 = sugar (sc), and 3 = quartz (qc)")
                    serialinterface_writeline(port, "")
                ' Accepted without any action.
                Case 75, 107

                Case 83, 115
                    ' The digit after the command picks an entry. Subtracting 49 turns the help
                    ' text's 1 into index 0, so S accepts 1 or 2 and T accepts 1 to 3; other bytes
                    ' are ignored.
                    inbyte = serialinterface_readbyte(port) - 49
                    If inbyte >= 0 And inbyte <= 1 Then remotescaletc(scales.items(inbyte).name, methods.items(methods.selected).tc)

                Case 84, 116
                    inbyte = serialinterface_readbyte(port) - 49
                    If inbyte >= 0 And inbyte <= 2 Then remotescaletc(methods.items(methods.selected).scale, tcs.items(inbyte).name)

                ' Saves the configuration, every method and the method settings to the database.
                Case 21
                    config.savetodatabase()
                    For Each m As classmethods.classmethod In methods.items
                        m.save()
                    Next
                    methods.savesettingstodatabase()
                    serialinterface_writeline(port, "Settings saved.")

            End Select

            ' The one-second wait gives the host time to send its next command; if none arrives,
            ' the loop condition below ends the session.
            If Not clearbuffer Then

                stopw.Reset()
                stopw.Start()

                Do Until serialinterface_dataavailable(port) Or stopw.ElapsedMilliseconds >= 1000

                Loop
                stopw.Stop()

            End If

        Loop While serialinterface_dataavailable(port)

        picPopup.Visible = False
        ' Clicks made while the session blocked the UI are discarded instead of acting afterwards.
        mouseflush.FlushMouseMessages()
        ondisplay = ondisplayopts.blank
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' A read for the remote commands (CR, C+Z, C+S, D): when the instrument is ready and not
    ''' reading, starts a read of type rt (a zero as the Zero button starts it), waits for it and
    ''' puts the reply in out; otherwise out is "not ready" or "reading in progress" and it is False.
    ''' </summary>
    Private Function remoteread(ByVal rt As classThreadFullRead.readtypes, ByRef out As String) As Boolean
        ' A zero goes through startzero, so zero mode and the buttons update as with the Zero
        ' button; other read types clear the result first. The UI thread then spins until the
        ' stage reaches finished, so the call blocks for the whole read.
        If optics.autozero = 0 Then
            If (galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished) And Not ftdi_pol_handle = 0 Then

                If rt = classThreadFullRead.readtypes.zero Then
                    startzero(False)
                Else
                    result.clear()
                    galravelfullread.Start(rt, False)
                End If

                drawMeasurement()
                Do While Not galravelfullread.stage >= classThreadFullRead.stages.finished
                Loop

                out = remotereply()
                Return True
            Else
                out = "reading in progress"
            End If
        Else
            out = "not ready"
        End If
        Return False
    End Function

    ''' <summary>The result as CR replies it: READING STABILITY SCALEID TCID ODod TEMP'C.</summary>
    Private Function remotereply() As String
        ' Reply shape: the reading in its display format, Ok, the scale id with degree signs as
        ' apostrophes, the TC id, a fixed -.-od, and the temperature followed by 'C.
        Dim readingstr As String = ""
        variabledisplay(result.average.reading, result.average.numformat, readingstr)
        Return readingstr & " Ok " & scales.returnid(result.method.scale).Replace("°", "'") & " " & tcs.returnid(result.method.tc) & " -.-od " & result.average.temp(0).ToString(result.method.resoltempstring) & "'C"
    End Function

    ''' <summary>The result as R and D send it: READING,STABILITY,SCALEID,TCID,OD,TEMP.</summary>
    Private Function remotecsv() As String
        ' The reading is always given to two decimals, so 12.3456 becomes 12.35, whatever
        ' numformat says. The OD field is fixed at 0.0, and the scale id keeps its degree sign.
        Return result.average.reading.ToString("0.00") & ",Ok," & scales.returnid(result.method.scale) & "," & tcs.returnid(result.method.tc) & ",0.0," & result.average.temp(0).ToString(result.method.resoltempstring)
    End Function

    ''' <summary>S and T: the selected method's scale and TC set as the reading-settings panel's rows set them.</summary>
    Private Sub remotescaletc(ByVal scale As String, ByVal tc As String)
        ' Same snapshot, save and modeconfigchanged sequence as the reading-settings panel, so a
        ' remote change clears the result and zero mode the same way.
        Dim temp As New classmethods.classmethod()
        methods.items(methods.selected).copycontents(temp)
        methods.items(methods.selected).scale = scale
        methods.items(methods.selected).tc = tc
        methods.items(methods.selected).save(False)
        modeconfigchanged(temp)
        updateModeMethodButton(BUTTON_UP, 0)
        drawMeasurement()
    End Sub

    ''' <summary>
    ''' Paints the settings area below the reading panel. Collapsed, it fills a 92-pixel band and
    ''' draws labels; with methods it adds the shown method's scale, TC, set temperature, wavelength
    ''' and scan count, and without methods it adds a mode icon. Expanded, it fills a 272-pixel band
    ''' behind picSource.
    ''' </summary>
    Private Sub frmMeasurementDisplay_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim g As Graphics = e.Graphics
        Dim tempstring As String = ""
        Dim areabackcolour As Color = settingsareabackcolour()

        If Not readingexpanded Then
            g.FillRectangle(New SolidBrush(areabackcolour), 0, 238, 480, 92)

            If methods.usemethods Then
                tempstring = lang.names(102)
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(tempstring, ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 248, 352)
                tempstring = lang.names(90)
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(tempstring, ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 248, 383)
                tempstring = lang.names(243)
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(tempstring, ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 248, 414)
                tempstring = lang.names(244)
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(tempstring, ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 248, 445)
                tempstring = lang.names(235) & ":"
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(tempstring, ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 248, 476)
            Else
                tempstring = lang.names(245)
                trimstring(g, ftmenuvalue, tempstring, "...", 218 - stringwidth(lang.names(50) & ":", ftmenuvalue, g))
                g.DrawString(tempstring, ftmenuvalue, sbtextonform, 16, 349)
                DrawStringRightAlign(g, lang.names(50) & ":", ftmenuvalue, sbtextonform, New RectangleF(16, 349, 218, 30))
                DrawStringRightAlign(g, lang.names(90), ftmenuvalue, sbtextonform, New RectangleF(16, 380, 218, 30))
                DrawStringRightAlign(g, lang.names(243), ftmenuvalue, sbtextonform, New RectangleF(16, 411, 218, 30))
                DrawStringRightAlign(g, lang.names(244), ftmenuvalue, sbtextonform, New RectangleF(16, 442, 218, 30))
                g.DrawImage(My.Resources.smallmodeicon, 215, 473)
            End If

            Dim valuex As Integer
            Dim valuewidth As Integer

            If methods.usemethods Then
                Dim methodtodisplay As classmethods.classmethod
                Dim dispscale As String
                Dim disptc As String
                Dim disptemp As String
                Dim dispmeth As String
                Dim displambda As String
                Dim dispscans As String

                ' The result's method is shown whenever a result exists, so the values match the
                ' reading rather than later edits.
                If result.saved = classresult.actions.none Or result.saved = classresult.actions.error_detected Then
                    methodtodisplay = methods.selectedmethod()
                Else
                    methodtodisplay = result.method
                End If

                dispscale = methodtodisplay.scale
                disptc = methodtodisplay.tc
                disptemp = methodtodisplay.settemp.ToString("0.0")
                dispmeth = methodtodisplay.name
                displambda = methodtodisplay.wavelength.ToString
                dispscans = methodtodisplay.scans.ToString

                ' Methods named zero or span show dashes for set temperature, wavelength and
                ' scans.
                If dispmeth = "zero" Or dispmeth = "span" Then
                    disptemp = "-"
                    displambda = "-"
                    dispscans = "-"
                End If

                ' Values start at x 338 and may use up to 480 - 338 - 8 = 134 pixels; longer scale
                ' and TC names are cut with a dot.
                valuex = 338
                valuewidth = 480 - valuex - 8
                trimstring(g, ftmenuwesternvalue, dispscale, ".", valuewidth)
                g.DrawString(dispscale, ftmenuwesternvalue, sbtextonform, valuex, 352)
                trimstring(g, ftmenuwesternvalue, disptc, ".", valuewidth)
                g.DrawString(disptc, ftmenuwesternvalue, sbtextonform, valuex, 383)
                g.DrawString(disptemp, ftmenuwesternvalue, sbtextonform, valuex, 414)
                g.DrawString(displambda, ftmenuwesternvalue, sbtextonform, valuex, 445)
                g.DrawString(dispscans, ftmenuwesternvalue, sbtextonform, valuex, 476)
            End If
        Else
            g.FillRectangle(New SolidBrush(areabackcolour), 0, 238, 480, 272)
        End If


    End Sub

    ''' <summary>
    ''' Byte bridge between the host and galravel: host bytes go to galravel, and galravel's bytes
    ''' come back. The loop ends once the last host byte read was 2, and that byte is itself
    ''' forwarded before the loop ends.
    ''' </summary>
    Public Sub polbypass(ByRef port As Object)
        Dim bytesavailable As Integer = 0
        Dim outbyte(1) As Byte
        Dim inbyte As Byte
        Do
            If serialinterface_dataavailable(port) Then
                inbyte = serialinterface_readbyte(port)
                galravel.commwrite(Chr(inbyte))
            End If
            galravel.commdatatoread(bytesavailable)
            If Not bytesavailable = 0 Then
                galravel.commreadbyte(outbyte)
                serialinterface_write(port, Chr(outbyte(0)))
            End If
        Loop While Not inbyte = 2

    End Sub


    ''' <summary>
    ''' Long-press actions, run once because the timer is disabled first. MENU offers power off.
    ''' ZERO, RECORD, READ and DATA open the calibration, recording, reading and saved-results menus
    ''' behind a rights check and login, and METHOD opens the method editor. Every path ends by
    ''' applying the logout rule and redrawing.
    ''' </summary>
    Private Sub timerButtonHeld_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerButtonHeld.Tick

        timerButtonHeld.Enabled = False
        Dim allowed As Boolean
        Dim loggedintemp As Boolean

        If keyHeldDown = "MENU" Then
            formLeaving()
            globalheadercolour = COLOUR_HEADER_DANGER
            If msgpopup.showdialogicons(lang.dialogs(10), lang.dialogsnext(31), lang.keyrefsmuli(18, 19), 5, True, , , 25, 26) = 1 Then
                timerHalfSecond.Enabled = False
                timerUpdateHeader.Enabled = False
                syslog.add(classsyslog.types.system, "Instrument switched OFF.")
                ' A running read is cancelled and waited for in 100 ms steps before power is cut,
                ' so the read thread ends first.
                If galravelfullread.busy Then
                    galravelfullread.cancel = True
                    Do
                        Threading.Thread.Sleep(100)
                    Loop While galravelfullread.busy
                End If

                digitec.SetPOWERONOFF(0)
                galravel.FansOffOn(0)

                ' Setting DialogResult closes the form when it was shown with ShowDialog.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Else
                formReturning()
            End If
        ElseIf keyHeldDown = "ZERO" Then
            ' Calibration needs the zero or cal right. With the admin PIN disabled it opens under
            ' a temporary admin login that ends when the menu closes.
            allowed = False
            loggedintemp = False
            globalheadercolour = COLOUR_HEADER_PURPLE
            globalheadericon = MENUICONS_CALIB
            updateHeader()
            formLeaving()
            If users.loggedin > 0 Then
                If users.member(users.loggedin).rights And (classusers.enumrights.zero Or classusers.enumrights.cal) Then
                    allowed = True
                Else
                    logininsuffientrights(lang.titles(2))
                    allowed = False
                End If

            ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
                allowed = users.login(lang.titles(2))
                If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                    updateHeader()
                    If users.member(users.loggedin).rights And (classusers.enumrights.zero Or classusers.enumrights.cal) Then
                        allowed = True
                    Else
                        logininsuffientrights(lang.titles(2))
                        allowed = False
                    End If
                End If

            Else
                users.loggedin = USER_ADMIN
                allowed = True
                loggedintemp = True

            End If

            If allowed Then
                frmMenuCalibration.ShowDialog()

                If loggedintemp Then users.loggedin = USER_NOTLOGGEDIN
                If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Or loggedintemp Then users.loggedin = USER_NOTLOGGEDIN
            End If

            updateButtons(BUTTON_UP)
            lastkeypressdate = Now

            globalheadercolour = COLOUR_HEADER_SUCCESS
            globalheadericon = MENUICONS_HOMEONGREEN

            formReturning()

        ElseIf keyHeldDown = "METHOD" Then

            globalheadercolour = COLOUR_HEADER_DANGER
            globalheadericon = MENUICONS_OPTIONONORANGE
            updateHeader()
            formLeaving()
            ' False means a logged-in user without the method right gets the rights message rather
            ' than a login prompt.
            methodselectedtoedit(methods.items(methods.selected).name, False)

            globalheadercolour = COLOUR_HEADER_SUCCESS
            globalheadericon = MENUICONS_HOMEONGREEN

            updateButtons(BUTTON_UP)
            formReturning()
        ElseIf keyHeldDown = "RECORD" Then

            ' Recording setup needs the setup right and uses the same login pattern as ZERO.
            Dim loggedin As Boolean

            allowed = False
            loggedin = False
            globalheadercolour = COLOUR_HEADER_DANGER
            globalheadericon = globalicons.settings
            updateHeader()
            formLeaving()
            If users.loggedin > 0 Then
                If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                    allowed = True
                Else
                    logininsuffientrights("Recording Menu")
                    allowed = False
                End If
            Else
                If users.member(USER_ADMIN).pin <> users.disablingpin Then
                    allowed = users.login(lang.titles(51))
                    If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                        updateHeader()
                        If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                            allowed = True
                        Else
                            logininsuffientrights("Recording Menu")
                            allowed = False
                        End If
                    End If
                Else

                    users.loggedin = USER_ADMIN
                    allowed = True
                    loggedin = True

                End If
            End If

            If allowed Then
                frmMenuSetupRecording.ShowDialog()

                If loggedin Then users.loggedin = USER_NOTLOGGEDIN
                If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Or loggedin Then users.loggedin = USER_NOTLOGGEDIN

            End If

            updateButtons(BUTTON_UP)
            lastkeypressdate = Now

            globalheadercolour = COLOUR_HEADER_SUCCESS
            globalheadericon = MENUICONS_HOMEONGREEN

            formReturning()
        ElseIf keyHeldDown = "READ" Then

            ' Reading setup, also behind the setup right.
            Dim loggedin As Boolean

            allowed = False
            loggedin = False
            globalheadercolour = COLOUR_HEADER_DANGER
            globalheadericon = globalicons.settings
            updateHeader()
            formLeaving()
            If users.loggedin > 0 Then
                If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                    allowed = True
                Else
                    logininsuffientrights("Reading Menu")
                    allowed = False
                End If
            ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
                allowed = users.login(lang.titles(18))
                If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                    updateHeader()
                    If users.member(users.loggedin).rights And classusers.enumrights.setup Then
                        allowed = True
                    Else
                        logininsuffientrights("Reading Menu")
                        allowed = False
                    End If
                End If
            Else
                users.loggedin = USER_ADMIN
                allowed = True
                loggedin = True

            End If

            If allowed Then
                frmMenuSetupReading.ShowDialog()
                If loggedin Then users.loggedin = USER_NOTLOGGEDIN
                If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Or loggedin Then users.loggedin = USER_NOTLOGGEDIN


            End If

            updateButtons(BUTTON_UP)
            lastkeypressdate = Now

            globalheadercolour = COLOUR_HEADER_SUCCESS
            globalheadericon = MENUICONS_HOMEONGREEN

            formReturning()

        ElseIf keyHeldDown = "DATA" Then

            ' Saved results need the data right.
            Dim loggedin As Boolean

            allowed = False
            loggedin = False
            globalheadercolour = COLOUR_HEADER_BROWN
            globalheadericon = MENUICONS_DATA
            updateHeader()
            formLeaving()
            If users.loggedin > 0 Then
                If users.member(users.loggedin).rights And classusers.enumrights.data Then
                    allowed = True
                Else
                    logininsuffientrights("Saved Results")
                    allowed = False
                End If
            ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
                allowed = users.login(lang.names(13))
                If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                    updateHeader()
                    If users.member(users.loggedin).rights And classusers.enumrights.data Then
                        allowed = True
                    Else
                        logininsuffientrights("Saved Results")
                        allowed = False
                    End If
                End If
            Else
                users.loggedin = USER_ADMIN
                allowed = True
                loggedin = True

            End If

            If allowed Then
                frmMenuDataSaved.ShowDialog()
                If loggedin Then users.loggedin = USER_NOTLOGGEDIN
                If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Or loggedin Then users.loggedin = USER_NOTLOGGEDIN
            End If

            updateButtons(BUTTON_UP)
            lastkeypressdate = Now

            globalheadercolour = COLOUR_HEADER_SUCCESS
            globalheadericon = MENUICONS_HOMEONGREEN

            formReturning()

        End If

        ' Applied on every path, including a declined power-off.
        If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Then users.loggedin = USER_NOTLOGGEDIN

        updateHeader()
        updateButtons(BUTTON_UP)

    End Sub

    ''' <summary>
    ''' Draws the band under the reading, y 160 to 259, in the settings colour: four labels, then
    ''' batch and operator at x 248, trimmed to end 8 pixels before the expand button, and date and
    ''' time at x 78. Values appear for valid or saved results. forcebatchopupdate shows batch and
    ''' operator on their own, with dashes for date and time.
    ''' </summary>
    Private Sub drawMeasDispCommonItems(ByRef gb As Graphics, Optional ByVal forcebatchopupdate As Boolean = False)

        Dim leftmargin As Integer
        Dim itemmarg As Integer

        Dim xpos1, xpos2 As Integer
        Dim ypos1, ypos2 As Integer


        Dim sbtext As SolidBrush = New SolidBrush(Color.Black)
        Dim areabackcolour As Color = settingsareabackcolour()


        leftmargin = 16

        itemmarg = 78

        xpos1 = 163
        xpos2 = 248


        ypos1 = 178
        ypos2 = 209


        gb.FillRectangle(New SolidBrush(areabackcolour), 0, 160, 480, 99)

        gb.DrawString(lang.names(136), ftmenuvalue, sbtext, leftmargin, ypos1)
        gb.DrawString(lang.names(89), ftmenuvalue, sbtext, leftmargin, ypos2)

        gb.DrawString(lang.names(70), ftmenuvalue, sbtext, xpos1, ypos1)
        gb.DrawString(lang.names(242), ftmenuvalue, sbtext, xpos1, ypos2)

        Dim tempdisplay As String
        If result.saved = classresult.actions.valid Or result.saved = classresult.actions.saved_to_db Or forcebatchopupdate Then

            tempdisplay = result.batch
            trimstring(gb, ftmenuwesternvalue, tempdisplay, "...", picButExpand.Left - xpos2 - 8)
            gb.DrawString(tempdisplay, ftmenuwesternvalue, sbtext, xpos2, ypos1)

            tempdisplay = result.user
            trimstring(gb, ftmenuwesternvalue, tempdisplay, "...", picButExpand.Left - xpos2 - 8)
            gb.DrawString(tempdisplay, ftmenuwesternvalue, sbtext, xpos2, ypos2)

            If result.saved = classresult.actions.valid Or result.saved = classresult.actions.saved_to_db Then
                gb.DrawString(config.datetime.datestrformat(result.average.vdate), ftmenuwesternvalue, sbtext, itemmarg, ypos1)
                gb.DrawString(result.average.time, ftmenuwesternvalue, sbtext, itemmarg, ypos2)
            Else
                gb.DrawString("-", ftmenuwesternvalue, sbtext, itemmarg, ypos1)
                gb.DrawString("-", ftmenuwesternvalue, sbtext, itemmarg, ypos2)
            End If

        Else
            gb.DrawString("-", ftmenuwesternvalue, sbtext, itemmarg, ypos1)
            gb.DrawString("-", ftmenuwesternvalue, sbtext, itemmarg, ypos2)

            gb.DrawString("-", ftmenuwesternvalue, sbtext, xpos2, ypos1)
            gb.DrawString("-", ftmenuwesternvalue, sbtext, xpos2, ypos2)
        End If

    End Sub

    ''' <summary>
    ''' The long press for the method editor is armed only when no read is running.
    ''' </summary>
    Private Sub picButMethod_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButMethod.MouseDown

        keyHeldDown = "METHOD"
        updateMethodButton(BUTTON_DOWN)

        If Not galravelfullread.busy Then timerButtonHeld.Enabled = True

        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' A plain release opens the mode or method chooser, which does nothing itself while a read is
    ''' running.
    ''' </summary>
    Private Sub picButMethod_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButMethod.MouseUp

        timerButtonHeld.Enabled = False
        updateMethodButton(BUTTON_UP)
        modemethodselected()

        lastkeypressdate = Now

    End Sub

    Private Sub picButData_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButData.MouseDown

        keyHeldDown = "DATA"
        updateDataButton(BUTTON_DOWN)
        timerButtonHeld.Enabled = True
        lastkeypressdate = Now

    End Sub

    ''' <summary>
    ''' Opens the data menu behind the data right, with a login when nobody is logged in and a
    ''' temporary admin when the admin PIN is disabled; the temporary login always ends afterwards.
    ''' </summary>
    Private Sub picButData_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picButData.MouseUp

        Dim allowed As Boolean = False
        Dim loggedintemp As Boolean = False

        timerButtonHeld.Enabled = False
        globalheadercolour = COLOUR_HEADER_BROWN
        globalheadericon = MENUICONS_DATA
        formLeaving()

        If users.loggedin > 0 Then
            If users.member(users.loggedin).rights And classusers.enumrights.data Then
                updateHeader()
                allowed = True
            Else
                logininsuffientrights("Data Menu")
                allowed = False
            End If
        ElseIf users.member(USER_ADMIN).pin <> users.disablingpin Then
            allowed = users.login(lang.titles(55))
            updateHeader()
            If allowed And users.loggedin <> USER_NOTLOGGEDIN Then
                If users.member(users.loggedin).rights And classusers.enumrights.data Then
                    allowed = True
                Else
                    logininsuffientrights("Data Menu")
                    allowed = False
                End If
            Else
                allowed = False
            End If
        Else
            users.loggedin = USER_ADMIN
            allowed = True
            loggedintemp = True
        End If

        updateHeader()

        If allowed Then frmMenuData.ShowDialog()

        If instrument.cfrenabled = 0 Or (users.loggedin <> USER_NOTLOGGEDIN And users.keeploggedin = 0) Or loggedintemp Then users.loggedin = USER_NOTLOGGEDIN
        globalheadercolour = COLOUR_HEADER_SUCCESS
        globalheadericon = MENUICONS_HOMEONGREEN

        updateHeader()
        formReturning()
        updateDataButton(BUTTON_UP)

        lastkeypressdate = Now

    End Sub


End Class
