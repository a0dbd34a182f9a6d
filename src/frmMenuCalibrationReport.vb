' Shows a calibration report screen listing, for each available filter wavelength, when the zero
' and span were last set, and can print the same report. Load draws the buttons and header and
' starts a one-second timer that keeps the header clock current. Paint draws the on-screen table
' from the newcalib records. Keyboard presses are routed to the same press and release handlers as
' taps on the Quit, Home and Print pictures. Releasing Print sends the report to a PDF file or
' streams it line by line to the configured printer.
Imports Microsoft.WindowsCE.Forms

Public Class frmMenuCalibrationReport
    ''' <summary>
    ''' Redraws the header every second once Load enables it, and is switched off again in Closing.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New Timer()

    Private Sub frmMenuCalibrationReport_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Stops the timer so no Tick redraws the header while the form is closing.
        timerUpdateHeader.Enabled = False
    End Sub

    ''' <summary>
    ''' Maps keys onto the tap handlers: Shift+Escape acts as Home, Escape alone as Quit, Enter as
    ''' Print. The Quit and Home handlers never read their arguments, so Nothing is passed to them.
    ''' </summary>
    Private Sub frmMenuCalibrationReport_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Dim tempargs As System.Windows.Forms.MouseEventArgs
        tempargs = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        ' Sets the shared showcursor flag on every key press, whether or not the key is handled.
        showcursor = True
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    Call picHome_MouseDown(Nothing, Nothing)
                Else
                    Call picQuit_MouseDown(Nothing, Nothing)
                End If
            Case Keys.Enter
                Call picPrint_MouseDown(sender, tempargs)
        End Select
    End Sub

    ''' <summary>
    ''' Mirrors KeyDown with the release handlers, so a key press followed by its release runs the
    ''' same sequence as a tap.
    ''' </summary>
    Private Sub frmMenuCalibrationReport_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Dim tempargs As System.Windows.Forms.MouseEventArgs
        tempargs = New MouseEventArgs(Windows.Forms.MouseButtons.Left, 0, 0, 0, 0)
        Select Case e.KeyCode
            Case Keys.Escape
                If e.Shift Then
                    Call picHome_MouseUp(Nothing, Nothing)
                Else
                    Call picQuit_MouseUp(Nothing, Nothing)
                End If
            Case Keys.Enter
                Call picPrint_MouseUp(sender, tempargs)
        End Select
    End Sub
    Private Sub frmMenu_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim g As Graphics

        g = Me.CreateGraphics()

        ' set menu colour
        Me.BackColor = mainbackcolour

        picSeparator.BackColor = separatorcolor

        ' The Quit and Home images are rendered into fresh bitmaps by their helpers, while Print
        ' is drawn directly onto its picture box.
        Call updateQuit(BUTTON_UP, picQuit)
        Call updateHome(BUTTON_UP, picHome)
        Call drawiconbutton(picPrint, BUTTON_UP, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)


        ' update and print header only once
        Call timerUpdateHeader_Tick(sender, e)

        ' The direct Tick call above shows the header at once instead of after the first
        ' one-second interval.
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True

        g.Dispose()
    End Sub
    ''' <summary>
    ''' Redraws the shared headerbitmap and reassigns it to picHeader so the displayed clock
    ''' refreshes.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        'update header time
        drawHeader(headerbitmap, lang.dialogs(110), False, False)
        picHeader.Image = headerbitmap
    End Sub
    ''' <summary>
    ''' Renders the back icon in the given state into a new bitmap sized to the picture box, then
    ''' swaps it in with replaceimage.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As Windows.Forms.PictureBox)
        Dim bmpicon As Bitmap
        Dim grphsurface As Graphics

        bmpicon = New Bitmap(picQuit.Width, picQuit.Height)
        grphsurface = Graphics.FromImage(bmpicon)

        drawiconbutton(bmpicon, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)

        grphsurface.Dispose()
        replaceimage(picQuit, bmpicon)
    End Sub
    ''' <summary>
    ''' Same approach as updateQuit, but draws the home icon.
    ''' </summary>
    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As Windows.Forms.PictureBox)
        Dim bmpicon As Bitmap
        Dim grphsurface As Graphics

        bmpicon = New Bitmap(picHome.Width, picHome.Height)
        grphsurface = Graphics.FromImage(bmpicon)

        drawiconbutton(bmpicon, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)

        grphsurface.Dispose()
        replaceimage(picHome, bmpicon)

    End Sub
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown

        Call updateQuit(BUTTON_DOWN, picQuit)

    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult closes the modal form, which runs Closing and stops the timer.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        Call updateHome(BUTTON_DOWN, picHome)
    End Sub
    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        ' Set before closing so the code that showed this form can see that the user asked to
        ' return to the measurement display.
        menus.quittomeasurementdisplay = True
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    Private Sub picPrint_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseDown
        Call drawiconbutton(picPrint, BUTTON_DOWN, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)

    End Sub

    ''' <summary>
    ''' Produces the report on release. Nothing is printed when result recording is turned off or
    ''' only saves results; the button is just redrawn. When a printer is present, the report goes
    ''' either to a PDF file or to the printer line by line, then a popup confirms. The button is
    ''' redrawn, and the form closes if quittomeasurementdisplay has been set.
    ''' </summary>
    Private Sub picPrint_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseUp

        Dim lambda As Integer
        Dim datetimeprinted As DateTime

        ' Captured once so the "Printed" line uses a single timestamp; the PDF file name reads Now
        ' separately.
        datetimeprinted = Now
        Dim line As New Text.StringBuilder

        Dim wavelenarray() As String
        ' Each entry is text that is implicitly converted to Integer below, so entries must be
        ' numeric.
        wavelenarray = galravel.filters.available

        Dim i As Integer

        If config.record.mode = classrecord.resultstoragetype.turnedoff Or config.record.mode = classrecord.resultstoragetype.saved_results Then

            Call drawiconbutton(picPrint, BUTTON_UP, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
        Else

            If printerthere() Then
                If config.record.printer = classrecord.printertype.pdf Then
                    ' The file name is the serial number followed by the current time in
                    ' yyMMdd_HHmmss form and "_CalibReport.pdf".
                    pdfoutput.outputcalibreport("", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_CalibReport.pdf")

                Else
                    ' if network printer open connection here
                    If config.record.printer = classrecord.printertype.network Then
                        ' A network printer needs its connection opened before any text is sent;
                        ' it is closed again after the form feed.
                        opennetworkprinterconnection(config.record.printeripaddress)
                    End If

                    ' display master details

                    sendstringtoprinter(" \r\n", config.record.printer)

                    ' Visual Basic string literals have no escape sequences, so each
                    ' backslash-r-backslash-n pair reaches sendstringtoprinter as literal
                    ' characters.
                    sendstringtoprinter("Calibration Report\r\n", config.record.printer)
                    sendstringtoprinter("------------------\r\n", config.record.printer)
                    ' Substring(3) drops the first three characters of the model name before "ADP"
                    ' is prefixed.
                    line.AppendFormat("ADP{0} Serial No {1}" & "\r\n\r\n", instrument.model.Substring(3), instrument.serialno)
                    sendstringtoprinter(line.ToString, config.record.printer)
                    ' Clearing the StringBuilder after each send lets it be reused without earlier
                    ' text being printed again.
                    line.Length = 0

                    line.AppendFormat("Printed {0}" & "\r\n\r\n", datetimeprinted.ToString(config.datetime.currentdateformat) & " " & datetimeprinted.ToString("HH:mm"))
                    sendstringtoprinter(line.ToString, config.record.printer)
                    line.Length = 0

                    For i = 0 To wavelenarray.Count - 1

                        lambda = wavelenarray(i)
                        sendstringtoprinter("Wavelength: " & lambda.ToString & " nm\r\n", config.record.printer)
                        sendstringtoprinter("Last Zero:\r\n", config.record.printer)

                        ' The lowercase comparison treats any casing of "factory set" in the
                        ' stored date as a factory calibration, which prints a single "Factory
                        ' set" line instead of the details.
                        If Not newcalib.returncalibwavelen(lambda).current_zero_date.ToLower = "factory set" Then
                            sendstringtoprinter(" Date:\r\n", config.record.printer)
                            line.AppendFormat("  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_zero_date_regional)
                            sendstringtoprinter(line.ToString, config.record.printer)
                            line.Length = 0

                            ' Batch and user lines are included only when the matching GLP
                            ' settings are above zero.
                            If config.glp.batch > 0 Then
                                line.AppendFormat(" Batch:\r\n  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_zero_batch)
                                sendstringtoprinter(line.ToString, config.record.printer)
                                line.Length = 0
                            End If

                            If config.glp.loguser > 0 Then
                                line.AppendFormat(" User:\r\n  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_zero_user)
                                sendstringtoprinter(line.ToString, config.record.printer)
                                line.Length = 0
                            End If
                        Else
                            sendstringtoprinter(" Factory set\r\n", config.record.printer)
                        End If
                        sendstringtoprinter("Last Span:\r\n", config.record.printer)

                        ' Span entries follow the zero pattern, but also always print the span
                        ' details when the span is not factory set.
                        If Not newcalib.returncalibwavelen(lambda).current_span_date.ToLower = "factory set" Then
                            sendstringtoprinter(" Date:\r\n", config.record.printer)
                            line.AppendFormat("  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_span_date_regional)
                            sendstringtoprinter(line.ToString, config.record.printer)
                            line.Length = 0

                            If config.glp.batch > 0 Then
                                line.AppendFormat(" Batch:\r\n  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_span_batch)
                                sendstringtoprinter(line.ToString, config.record.printer)
                                line.Length = 0
                            End If

                            sendstringtoprinter(" Details:\r\n", config.record.printer)
                            line.AppendFormat("  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_span_details)
                            sendstringtoprinter(line.ToString, config.record.printer)
                            line.Length = 0


                            If config.glp.loguser > 0 Then
                                line.AppendFormat(" User:\r\n  {0}" & "\r\n", newcalib.returncalibwavelen(lambda).current_span_user)
                                sendstringtoprinter(line.ToString, config.record.printer)
                                line.Length = 0
                            End If
                        Else
                            sendstringtoprinter(" Factory set\r\n", config.record.printer)
                        End If

                    Next

                    ' The signature and date blanks are printed once, after all wavelengths.
                    sendstringtoprinter("\r\nSigned:\r\n\r\n\r\n", config.record.printer)
                    sendstringtoprinter("   .................\r\n\r\n", config.record.printer)
                    sendstringtoprinter("Date:\r\n\r\n", config.record.printer)
                    sendstringtoprinter("   .................\r\n\r\n", config.record.printer)
                    If config.service.usezebraprinter <> 0 Then
                    Else
                        sendstringtoprinter("\r\n\r\n", config.record.printer)
                    End If

                    ' The form feed ends the page before a network connection is closed.
                    sendformfeedtoprinter(config.record.printer)

                    ' if network printer close connection 
                    If config.record.printer = classrecord.printertype.network Then
                        closenetworkprinterconnection()
                    End If
                End If

                ' Shown after both PDF and printer output, then Refresh repaints the area the
                ' popup covered.
                msgpopup.showdialog(lang.dialogs(110), lang.dialogs(431), lang.keyrefs(16), 2, False, False, False)
                Me.Refresh()

            End If
            Call drawiconbutton(picPrint, BUTTON_UP, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)

            ' Closes the form after printing only if quittomeasurementdisplay is already set;
            ' otherwise the form stays open.
            If menus.quittomeasurementdisplay Then
                Me.DialogResult = DialogResult.OK
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a header row at y = 94 and then two rows per wavelength, each 38 pixels below the
    ''' previous one. The first wavelength's zero row is at 132 and its span row at 170; the second
    ''' wavelength's rows are at 208 and 246.
    ''' </summary>
    Private Sub frmMenuCalibrationReport_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        Dim lambda As Integer
        Dim caldate As String = ""

        Dim wavelenarray() As String
        wavelenarray = galravel.filters.available

        Dim xwavelength As Integer
        Dim i As Integer
        Dim xlabel As Integer
        Dim xvalue As Integer
        Dim y As Integer

        Dim f As Font, f2 As Font
        y = 94
        xwavelength = 24
        xlabel = 115
        xvalue = 185

        ' f is used for the labels and f2 for the wavelength and date values. Both are created on
        ' every paint and disposed at the end.
        f = CreateFont(ftmenuvalue.Name, 14, LogFontWeight.Normal, LogFontQuality.ClearType)
        f2 = CreateFont(stdwestfontface, 14, LogFontWeight.Normal, LogFontQuality.ClearType)
        ' trimendofstring removes one character from the end of the column title before it is
        ' drawn.
        e.Graphics.DrawString(trimendofstring(lang.names(244), 1), f, stdbrushblack, xwavelength, y)
        e.Graphics.DrawString(lang.names(199), f, stdbrushblack, xlabel, y)
        e.Graphics.DrawString(lang.names(246), f, stdbrushblack, xvalue, y)

        For i = 0 To wavelenarray.Count - 1
            y = y + (38)
            lambda = wavelenarray(i)
            e.Graphics.DrawString(lambda.ToString & " nm", f2, stdbrushblack, xwavelength, y)

            'zero date display
            e.Graphics.DrawString(lang.names(6), f, stdbrushblack, xlabel, y)
            caldate = newcalib.returncalibwavelen(lambda).current_zero_date

            ' A factory-set zero shows the translated factory text instead of the regional date.
            If Not caldate.ToLower = "factory set" Then
                e.Graphics.DrawString(newcalib.returncalibwavelen(lambda).current_zero_date_regional, f2, stdbrushblack, xvalue, y)
            Else
                e.Graphics.DrawString(lang.names(259), f, stdbrushblack, xvalue, y)
            End If
            y = y + (38)
            'span date display
            e.Graphics.DrawString(lang.names(247), f, stdbrushblack, xlabel, y)

            caldate = newcalib.returncalibwavelen(lambda).current_span_date
            If Not caldate.ToLower = "factory set" Then
                ' The span value combines the regional date and the span details, separated by a
                ' comma.
                e.Graphics.DrawString(newcalib.returncalibwavelen(lambda).current_span_date_regional & ", " & newcalib.returncalibwavelen(lambda).current_span_details, f2, stdbrushblack, xvalue, y)
            Else
                e.Graphics.DrawString(lang.names(259), f, stdbrushblack, xvalue, y)
            End If
        Next

        f.Dispose()
        f2.Dispose()
    End Sub

End Class
