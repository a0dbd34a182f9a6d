' Shows the instrument's service and inspection record (date, report number, engineer, company,
' contact, interval and due status) and the time of the last USB backup, painted straight onto the
' form, with Back, Home and Print buttons drawn as bitmaps. Each button redraws itself pressed on
' mouse-down and does its job on mouse-up, and the key handlers reuse these same pairs. Print
' sends the record either to a PDF file or line by line to the configured printer. The caller sets
' standbymode before the form loads; it hides and blocks printing and arms a one-minute auto-exit
' that clicks on the form surface restart.
Imports System.Text
Imports Microsoft.WindowsCE.Forms
Public Class frmMenuMaintenanceService
    ''' <summary>
    ''' Redraws the header once a second so the status icons stay current; it runs only while the
    ''' form is open.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Closes the form after 60 seconds without a click, but is only enabled in standby mode.
    ''' </summary>
    Private WithEvents timerAutoExit As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Read in Load, updatePrint and the print handler, so it must be set before the form is shown;
    ''' changing it later does not re-hide the Print button or re-arm the auto-exit timer.
    ''' </summary>
    Public standbymode As Boolean

    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'Called every second to update title bar and icons (particularly battery, CF, comms status)
        drawHeader(headerbitmap, lang.names(289), False, False)
        picHeader.Image = headerbitmap
    End Sub

    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        'Set up a bitmap the same size as the picture box
        Dim bmQuit As New Bitmap(picQuit.Width, picQuit.Height)

        'Get a gfx context for the bitmap
        Dim gfxQuit As Graphics = Graphics.FromImage(bmQuit)
        'Draw the button into the bitmap, then draw that to the picture box
        drawiconbutton(bmQuit, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        gfxQuit.Dispose()
        ' The finished bitmap is handed to replaceimage rather than assigned here, so the picture
        ' box ends up showing this new image.
        replaceimage(picQuit, bmQuit)
    End Sub

    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        'Set up a bitmap the same size as the picture box
        Dim bmHome As New Bitmap(picHome.Width, picHome.Height)

        'Get a gfx context for the bitmap
        Dim gfxHome As Graphics = Graphics.FromImage(bmHome)
        'Draw the button into the bitmap, then draw that to the picture box
        drawiconbutton(bmHome, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        gfxHome.Dispose()
        replaceimage(picHome, bmHome)
    End Sub

    Private Sub updatePrint(ByVal buttonstate As Integer)
        'Only update button if not in standby mode
        If standbymode = False Then
            ' Unlike Back and Home, this draws straight onto the picture box instead of building a
            ' separate bitmap first.
            drawiconbutton(picPrint, buttonstate, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
        End If
    End Sub

    Private Sub picQuit_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(BUTTON_DOWN, picQuit)
    End Sub

    Private Sub picQuit_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult on a modal form closes it and returns OK to the caller; the
        ' auto-exit timer and the Escape key also end up here.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(BUTTON_DOWN, picHome)
    End Sub

    Private Sub picHome_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        'Quit to measurement display
        menus.quittomeasurementdisplay = True
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picPrint_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseDown
        updatePrint(BUTTON_DOWN)
    End Sub

    Private Sub picPrint_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseUp
        'Print last backup time and last calibration times
        Dim tm As DateTime = Now
        Dim sb As New StringBuilder
        Dim printresult As Boolean = True
        ' In standby, or when the datalog mode is off or cyclic, the button is just drawn back up
        ' and nothing is printed or shown.
        If standbymode Or config.record.mode = enumdatalogmode.off Or config.record.mode = enumdatalogmode.cyclic Then
            updatePrint(BUTTON_UP)
            Exit Sub
        End If
        If config.record.printer = enumprinters.pdf Then
            ' The file name joins the serial number, a yyMMdd_HHmmss stamp of the current time and
            ' a fixed suffix, so each print makes a separately named file.
            printresult = pdfoutput.outputinstrumentmaintenancereport("", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_MaintenanceReport.pdf")
        Else
            ' A failed connection skips the whole report and clears printresult, so no
            ' confirmation popup is shown.
            If openprinterconnection() Then
                sendstringtoprinter(" \r\n", config.record.printer)
                sendstringtoprinter("Maintenance Report\r\n", config.record.printer)
                sendstringtoprinter("------------------\r\n", config.record.printer)
                sb.AppendFormat("Printed {0}\r\n\r\n", tm.ToString(config.datetime.currentdateformat) & " " & tm.ToString("HH:mm"))
                sendstringtoprinter(sb.ToString, config.record.printer)
                ' Setting Length to 0 empties the builder so it can be reused for the next line.
                sb.Length = 0
                sb.AppendFormat("{0} Serial {1}\r\n", instrument.model, instrument.serialno)
                sendstringtoprinter(sb.ToString, config.record.printer)
                sb.Length = 0
                sendstringtoprinter("Last Service/Inspection\r\n", config.record.printer)
                sendstringtoprinter("-----------------------\r\n", config.record.printer)
                sendstringtoprinter(format24coldata("Date:", maintenance.serviceinspection.lastservice.timedate.ToString(config.datetime.currentdateformat), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Time:", maintenance.serviceinspection.lastservice.timedate.ToString("HH:mm:ss"), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Report No:", maintenance.serviceinspection.lastservice.reportno, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Engineer:", maintenance.serviceinspection.lastservice.engineer, 0, 10), config.record.printer)
                ' Any authorisation value other than official or authorised is printed as none.
                If maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                    sendstringtoprinter(format24coldata("Accreditation:", "official", 0, 10), config.record.printer)
                ElseIf maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                    sendstringtoprinter(format24coldata("Accreditation:", "authorised", 0, 10), config.record.printer)
                Else
                    sendstringtoprinter(format24coldata("Accreditation:", "none", 0, 10), config.record.printer)
                End If
                sendstringtoprinter(format24coldata("Company:", maintenance.serviceinspection.lastservice.engineercompany, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Contact:", maintenance.serviceinspection.lastservice.engineercontact, 0, 10), config.record.printer)
                ' The printed report passes True to these interval and due-date calls, while the
                ' on-screen layout passes False.
                sendstringtoprinter(format24coldata("Interval:", maintenance.serviceinspection.recommendedfrequencystring(99, True), 0, 10) & "\r\n", config.record.printer)
                sendstringtoprinter(format24coldata("Due:", maintenance.serviceinspection.daysuntilnextdue(True), 0, 10) & "\r\n\r\n", config.record.printer)
                sendstringtoprinter("Last USB Backup\r\n", config.record.printer)
                sendstringtoprinter(New String("-"c, 24) & "\r\n", config.record.printer)
                ' lastbackup is read as an 8-character date, one separator character and the time
                ' from index 9 on; Substring throws if the string is shorter than 9 characters.
                sendstringtoprinter(format24coldata("Date:", config.datetime.datestrformat(syslog.lastbackup.Substring(0, 8)), 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Time:", syslog.lastbackup.Substring(9), 0, 10), config.record.printer)
                sendstringtoprinter("\r\n\r\n", config.record.printer)
                If config.service.usezebraprinter Then
                    'Zebra printer choice causes return to line 1, don't print anything
                Else
                    sendstringtoprinter("\r\n\r\n", config.record.printer)
                End If
                ' Only a network printer connection is closed after the form feed; other printer
                ' types are left as they are.
                sendformfeedtoprinter(config.record.printer)
                If config.record.printer = enumprinters.net Then closenetworkprinterconnection()
            Else
                printresult = False
            End If
        End If
        ' Shown for a good PDF result as well as after a printer run.
        If printresult Then msgpopup.showdialog(lang.names(289), lang.dialogs(431), lang.keyrefs(16), 2, False, False, False)
        updatePrint(BUTTON_UP)
        ' The form also closes when the quit-to-measurement flag is already set when printing
        ' ends.
        If menus.quittomeasurementdisplay Then DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmMenuInfoMaintenance_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Both timers are stopped so neither can tick again, fire picQuit_MouseUp or redraw the
        ' header while the form is closing.
        timerAutoExit.Enabled = False
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub frmMenuInfoMaintenance_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        Dim textstr As String = ""
        Dim y As Integer = 94
        Dim marginx As Integer = 24
        Dim ldata2 As Integer = 115
        Dim ldata3 As Integer = 185
        Dim sfont As Font = CreateFont(stdwestfontface, CInt(ftmenuvalue.Size - 1), LogFontWeight.Regular, LogFontQuality.ClearType)
        Dim accreditation As Integer = 24
        Dim accreditationtilex = 0
        Dim sbtextreverse As New SolidBrush(Color.White)
        Dim blackpen As New Pen(Color.Black)
        Dim lineheight As Integer = 30
        Dim gfx As Graphics = e.Graphics

        'Draw a line across screen indicating service status
        Dim sbtextstatus As SolidBrush = sbtextonform
        ' Overdue gives the danger colour, due within 14 days gives the warning colour, and
        ' anything else keeps the success colour, which means no band is drawn.
        Dim duecolour As Color = COLOUR_HEADER_SUCCESS
        If maintenance.serviceinspection.overdue Then
            duecolour = COLOUR_HEADER_DANGER
        ElseIf maintenance.serviceinspection.soon(New TimeSpan(14, 0, 0, 0)) Then
            duecolour = COLOUR_HEADER_WARNING
        End If

        ' Draw Accreditation icon
        If (maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised) Then
            accreditationtilex = 30
        ElseIf (maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official) Then
            accreditationtilex = 60
        End If

        gfx.DrawString(lang.dialogs(428), ftmenubutton, sbtextonform, marginx, y) 'Accreditation
        Dim Txtsize As SizeF = gfx.MeasureString(lang.dialogs(428), ftmenubutton)

        Dim srcrect As New Rectangle(accreditationtilex, 90, 30, 30)
        Dim destRect As New Rectangle(CInt(marginx + Txtsize.Width + 8), y, 30, 30)

        gfx.DrawImage(My.Resources.bm_serviceauthsymbol, destRect, srcrect, GraphicsUnit.Pixel)
        ' The rule starts 8 pixels past the icon's right edge and runs to 24 pixels from the right
        ' of a 480-pixel width, at the text's vertical midpoint.
        gfx.DrawLine(blackpen, CInt(marginx + Txtsize.Width + 8 + 8 + 30), CInt(y + Txtsize.Height / 2), 480 - marginx, CInt(y + Txtsize.Height / 2))
        y += lineheight

        ' Each row moves y down by 30; from 124 after the heading, the six rows finish with y at
        ' 304, where the due-status band starts.
        drawVersionData(gfx, y, lang.names(136), maintenance.serviceinspection.lastservice.timedate.ToString(config.datetime.currentdateformat & " HH:mm:ss"), "") 'Last service
        y += lineheight
        drawVersionData(gfx, y, lang.names(292) & ":", maintenance.serviceinspection.lastservice.reportno, "") 'Report no
        y += lineheight
        drawVersionData(gfx, y, lang.names(293) & ":", maintenance.serviceinspection.lastservice.engineer, "") 'Serviced by
        y += lineheight
        drawVersionData(gfx, y, lang.names(294) & ":", maintenance.serviceinspection.lastservice.engineercompany, "") 'Company
        y += lineheight
        drawVersionData(gfx, y, lang.names(286) & ":", maintenance.serviceinspection.lastservice.engineercontact, "") 'Contact
        y += lineheight
        drawVersionData(gfx, y, lang.names(295) & ":", maintenance.serviceinspection.recommendedfrequencystring(99, False), "") 'Interval
        y += lineheight

        'Service due info, perhaps with a red background
        If duecolour.ToArgb <> COLOUR_HEADER_SUCCESS.ToArgb Then
            sbtextstatus = sbtextreverse
            Dim sbservice As New SolidBrush(duecolour)
            ' The limit of screenwidth minus 48 matches the wrap width passed to wraptext, so a
            ' due text that will wrap gets a two-line band of 60 pixels instead of 38.
            If gfx.MeasureString(maintenance.serviceinspection.daysuntilnextdue(False), ftmenubutton).Width > (screenwidth - 48) Then
                ' take 2 lines
                gfx.FillRectangle(sbservice, 0, y, screenwidth, lineheight * 2)

            Else
                ' 1 line
                gfx.FillRectangle(sbservice, 0, y, screenwidth, lineheight + 8)
            End If
            sbservice.Dispose()
        End If
        ' lineheight / 4 is 7.5; assigning the sum back to an Integer uses banker's rounding, so
        ' from 304 the text starts at 312.
        y += lineheight / 4
        ' When wraptext returns True, an extra line height is added so the backup heading clears
        ' the second text line.
        If wraptext(maintenance.serviceinspection.daysuntilnextdue(False), marginx, y, screenwidth - 48, ftmenubutton, sbtextstatus, e) Then
            y += lineheight
        End If
        y += lineheight / 2
        ' Without wrapping, y goes 312, 327 and then 357 for the USB backup heading.
        y += lineheight
        gfx.DrawString(lang.dialogs(430), ftmenubutton, sbtextonform, marginx, y) 'USB backup
        Txtsize = gfx.MeasureString(lang.dialogs(430), ftmenubutton)
        gfx.DrawLine(blackpen, CInt(marginx + Txtsize.Width + 8), CInt(y + Txtsize.Height / 2), 480 - marginx, CInt(y + Txtsize.Height / 2))

        y += lineheight
        ' The two Substring parts together rebuild the whole formatted string, and the first needs
        ' at least 8 characters or Substring throws.
        drawVersionData(gfx, y, lang.names(136), config.datetime.datestrformat(syslog.lastbackup).Substring(0, 8) & config.datetime.datestrformat(syslog.lastbackup).Substring(8), "") 'Last backup
        y += lineheight

        sfont.Dispose()
        sbtextreverse.Dispose()
        blackpen.Dispose()
    End Sub

    Private Sub frmMenuInfoMaintenance_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        ' Set before the first header draw, which runs a few lines below.
        globalheadericon = MENUICONS_TOOLS
        updateQuit(BUTTON_UP, picQuit)
        updateHome(BUTTON_UP, picHome)
        updatePrint(BUTTON_UP)
        ' The handler is called directly so the header is drawn before the one-second timer first
        ' ticks.
        Call timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        timerAutoExit.Interval = 60000
        ' Auto-exit is armed only in standby mode, and printing is hidden only in standby mode.
        timerAutoExit.Enabled = standbymode
        picPrint.Visible = Not (standbymode)
    End Sub

    Private Sub timerAutoExit_Tick() Handles timerAutoExit.Tick
        'If 1 minute has elapsed without user intervention, automatically exit
        timerAutoExit.Enabled = False
        picQuit_MouseUp(Nothing, Nothing)
    End Sub

    Private Sub frmMenuInfoMaintenance_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        'Reset the auto-exit timer
        timerAutoExit.Enabled = False
        timerAutoExit.Enabled = standbymode
    End Sub

    Private Sub frmMenuMaintenanceService_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        'Allow for use with key layouts that don't have dedicated cursor keys 
        Select Case e.KeyCode        'Which key has been pressed?
            Case Keys.Escape
                If e.Control Then
                    picHome_MouseDown(Nothing, Nothing)
                Else
                    picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Enter
                picPrint_MouseDown(Nothing, Nothing)
        End Select

    End Sub

    Private Sub frmMenuMaintenanceService_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        'Allow for use with key layouts that don't have dedicated cursor keys 
        Select Case e.KeyCode        'Which key has been pressed?
            Case Keys.Escape
                ' The Ctrl state is read again on release, so letting go of Ctrl before Escape
                ' draws Home pressed but then runs Back.
                If e.Control Then
                    picHome_MouseUp(Nothing, Nothing)
                Else
                    picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Enter
                picPrint_MouseUp(Nothing, Nothing)
        End Select

    End Sub

End Class
