''' <summary>
''' Calibration menu: span calibration with the span method, the calibration report and the
''' span-due warning interval (config.calib.warningfreq, 0 = off).
''' </summary>
Public Class frmMenuCalibration
    Inherits frm_UIMenuTemplate
    ''' <summary>The aim value entered last, offered again at the next span.</summary>
    Private Shared spanaim As Double

    ''' <summary>The span constant that makes the measured reading read the aim value.</summary>
    Public Shared Function newspanconst(ByVal oldconst As Double, ByVal aim As Double, ByVal measured As Double) As Double
        Return oldconst * aim / measured
    End Function

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        menus.title = lang.titles(2)
        menus.item(0).setup(lang.names(694), 0, "", 0)
        menus.item(1).setup(lang.dialogs(110), 0, "", 0)
        If config.calib.warningfreq = 0 Then
            menus.item(2).setup(lang.names(690), classmenu.menuflags.value, lang.values(2), 0)
        Else
            menus.item(2).setup(lang.names(690), classmenu.menuflags.value, config.calib.warningfreq.ToString & " " & lang.names(692), 0)
        End If
        menus.count = 3
        globalheadericon = MENUICONS_CALIB
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case name
            Case lang.names(694)
                If frmMenu.allowed(classusers.enumrights.cal, name) Then span()
            Case lang.dialogs(110)
                frmMenuCalibrationReport.ShowDialog()
            Case lang.names(690)
                If frmMenu.allowed(classusers.enumrights.cal, name) Then setwarningfreq()
        End Select
    End Sub

    Private Sub setwarningfreq()
        Dim days As Integer = config.calib.warningfreq
        numin.showdialoglimitedrange(lang.names(690), lang.names(692) & ":", days, 128, "", False, False, False, 0, 365)
        If numin.action = classnumin.actionresults.entered AndAlso days <> config.calib.warningfreq Then
            config.calib.warningfreq = days
            config.calib.save()
            syslog.add(classsyslog.types.config, "Span warning interval changed. (" & days.ToString & " days)")
        End If
    End Sub

    ''' <summary>
    ''' Span with the span method: operator and batch, the aim value, then a span read. When the
    ''' operator accepts the result, the span constant of the wavelength becomes old x aim / read,
    ''' the reading is recalculated with it and the display shows it in span mode. Either way the
    ''' previous method is selected again.
    ''' </summary>
    Private Sub span()
        Dim aim As Double = spanaim
        Dim spanmethod As classmethods.classmethod = methods.items(METHOD_SPAN)
        If ftdi_pol_handle = 0 Or optics.autozero <> 0 Or Not (galravelfullread.stage = classThreadFullRead.stages.idle Or galravelfullread.stage >= classThreadFullRead.stages.finished) Then
            msgpopup.showdialog(lang.names(694), lang.dialogs(689), lang.keyrefs(16), globalicons.warning, False, False, False)
            Exit Sub
        End If
        If Not collecttraceabilitydetails(5) Then Exit Sub
        numin.showdialoglimitedrange(lang.names(694), lang.names(691) & " (" & scales.returnid(spanmethod.scale) & "):", aim, 128, "", True, False, True, -1000, 1000)
        If numin.action <> classnumin.actionresults.entered Or aim = 0 Then Exit Sub
        spanaim = aim
        If msgpopup.showdialog(lang.names(694), lang.dialogs(680), lang.keyrefs(16), 2, False, False, False) <> 1 Then Exit Sub

        methods.previousselected = methods.selected
        methods.selected = METHOD_SPAN
        methods.spanmode = True
        result.saved = 0
        galravelfullread.Start(classThreadFullRead.readtypes.span, True)
        Dim wait As New frmSpanWait
        wait.ShowDialog()

        Dim accepted As Boolean = False
        If Not wait.cancelled AndAlso galravel.errors = "" AndAlso result.saved = classresult.actions.valid AndAlso result.average.reading <> 0 Then
            If acceptspan(aim, True) Then
                accepted = True
                menus.quittomeasurementdisplay = True
            End If
        Else
            msgpopup.showdialog(lang.names(694), lang.dialogs(683), lang.keyrefs(16), globalicons.warning, False, False, False)
        End If
        methods.selected = methods.previousselected
        If Not accepted Then
            methods.spanmode = False
            result.clear()
        End If
    End Sub

    ''' <summary>
    ''' Accepts the span read in result (also for the remote command C+S): the span constant of the
    ''' span method's wavelength becomes old x aim / read, with its calibration record and log
    ''' entry, and the reading is recalculated with it. With confirm the operator is asked first;
    ''' False when the operator declines.
    ''' </summary>
    Public Shared Function acceptspan(ByVal aim As Double, ByVal confirm As Boolean) As Boolean
        Dim spanmethod As classmethods.classmethod = methods.items(METHOD_SPAN)
        Dim calib As classcalib.classcalibwavelen = optics.newcalib.returncalibwavelen(spanmethod.wavelength)
        Dim oldconst As Double = calib.current_span_const
        Dim newconst As Double = newspanconst(oldconst, aim, result.average.reading)
        Dim measured As String = formatreading(result.average.reading, result.average.numformat)
        Dim aimtext As String = formatreading(aim, result.average.numformat) & " " & scales.returnid(result.method.scale)
        If confirm AndAlso msgpopup.showdialog(lang.names(694), String.Format(lang.dialogs(682), measured, aimtext, newconst.ToString("0.000000")), lang.keyrefsmuli(18, 19), 2, False, False, False) <> 1 Then Return False
        optics.newcalib.newspan(spanmethod.wavelength, newconst, aimtext, result.user, result.batch)
        syslog.add(classsyslog.types.calibration, "Span calibration. (" & spanmethod.wavelength.ToString & " nm, aim " & aimtext & ", read " & measured & ", constant " & oldconst.ToString("0.000000") & " to " & newconst.ToString("0.000000") & ")")
        result.recalc(classresult.readtypes.span)
        Return True
    End Function

    ''' <summary>
    ''' Shown while the span read runs: its stage or progress and a Cancel button. It closes
    ''' itself when the read has finished.
    ''' </summary>
    Private Class frmSpanWait
        Inherits Form
        Public cancelled As Boolean
        Private picHeader As New PictureBox
        Private picPanel As New PictureBox
        Private picCancel As New PictureBox
        Private WithEvents timerPoll As New Timer
        Private headerbitmap As New Bitmap(480, 78)

        Public Sub New()
            FormBorderStyle = Windows.Forms.FormBorderStyle.None
            ClientSize = New Size(480, 800)
            StartPosition = FormStartPosition.Manual
            Location = New Point(0, 0)
            BackColor = mainbackcolour
            KeyPreview = True
            picHeader.SetBounds(0, 0, 480, 78)
            picPanel.SetBounds(16, 94, 448, 200)
            picCancel.SetBounds(16, 708, 448, 76)
            Controls.AddRange(New Control() {picHeader, picPanel, picCancel})
            AddHandler picCancel.MouseDown, Sub(s As Object, e As MouseEventArgs) drawcancel(BUTTON_DOWN)
            AddHandler picCancel.MouseUp, Sub(s As Object, e As MouseEventArgs) cancelread()
            AddHandler KeyUp, Sub(s As Object, e As KeyEventArgs) If e.KeyCode = Keys.Escape Then cancelread()
            AddHandler Load, Sub(s As Object, e As EventArgs)
                                 drawcancel(BUTTON_UP)
                                 timerPoll_Tick(Nothing, Nothing)
                                 timerPoll.Interval = 250
                                 timerPoll.Enabled = True
                             End Sub
        End Sub

        Private Sub drawcancel(ByVal state As Integer)
            drawiconbutton(picCancel, If(cancelled, BUTTON_DISABLED, state), lang.keyrefs(17), MENUICONS_REDCROSS, True, buttoncolouropt)
        End Sub

        Private Sub cancelread()
            If cancelled Then Exit Sub
            cancelled = True
            galravelfullread.cancel = True
            drawcancel(BUTTON_DISABLED)
        End Sub

        Private Sub timerPoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerPoll.Tick
            If galravelfullread.stage >= classThreadFullRead.stages.finished Or galravelfullread.stage = classThreadFullRead.stages.idle Then
                timerPoll.Enabled = False
                DialogResult = Windows.Forms.DialogResult.OK
                Exit Sub
            End If
            drawHeader(headerbitmap, lang.names(694), False, False)
            picHeader.Image = headerbitmap
            Dim bm As New Bitmap(picPanel.Width, picPanel.Height)
            Dim g As Graphics = Graphics.FromImage(bm)
            Dim status As String = galravelfullread.status
            If galravelfullread.stage = classThreadFullRead.stages.collectandprocess AndAlso galravelmeasure.steps > 0 Then
                status = Math.Min(100, datapointcount * 100 \ galravelmeasure.steps).ToString & " %"
            End If
            g.Clear(Color.White)
            g.DrawString(lang.dialogs(681), ftmenubutton, stdbrushblack, New RectangleF(8, 8, 432, 90))
            g.DrawString(status, ftmenuvalue, stdbrushblack, New RectangleF(8, 104, 432, 90))
            g.Dispose()
            picPanel.Image = bm
        End Sub
    End Class
End Class
