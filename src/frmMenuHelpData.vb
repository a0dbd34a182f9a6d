' Shows an instrument information screen: a main page with the hardware identity, the software
' component versions, the language, the DHCP state and the IP address, and a second page with
' additional notes. Load reads the DHCP setting from the registry, draws the buttons, then starts
' a one-second timer that redraws the header, refreshes the IP address and redraws the panel;
' Paint redraws the panel too. Key presses call the same MouseDown and MouseUp handlers as the
' picture-box buttons, so down always draws the pressed look and up performs the action. Print
' writes either a PDF or a text report, using the dhcpenabled and ipadd fields the screen already
' holds.
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.Text

Public Class frmMenuHelpData

    ''' <summary>
    ''' Fires once as soon as Load finishes its setup, then every 1000 ms, until Closing disables
    ''' it.
    ''' </summary>
    Private WithEvents timerUpdateHeader As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Refreshed by collectipaddress on every tick, and shared by drawinfo and both print paths, so
    ''' the screen and the report show the same text.
    ''' </summary>
    Dim ipadd As String
    ''' <summary>
    ''' Holds "no" or "yes", read from the registry once per load and not refreshed by the timer.
    ''' </summary>
    Dim dhcpenabled As String
    ''' <summary>
    ''' Selects what drawinfo renders: 0 is the main information page and 1 is the additional notes
    ''' page.
    ''' </summary>
    Dim page As Integer = 0

    ''' <summary>
    ''' Stopping the timer here means no more ticks redraw the header and panel once the form starts
    ''' to close.
    ''' </summary>
    Private Sub frmMenuInfoData_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        timerUpdateHeader.Enabled = False

    End Sub

    ''' <summary>
    ''' Mirrors a mouse press so the chosen button shows its pressed look while the key is held; the
    ''' action itself runs from KeyUp.
    ''' </summary>
    Private Sub frmMenuInfoData_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' None of the handlers called below reads e, so a left-button event at position 0,0 is
        ' enough to drive them.
        Dim blankargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)
        showcursor = True

        ' What has been pressed?
        Select Case e.KeyCode

            ' ESC.
            Case Keys.Escape

                ' Shift-ESC gives menu item Home.
                If e.Shift Then
                    picHome_MouseDown(sender, blankargs)
                    ' Only ESC gives menu item Quit.
                Else
                    picQuit_MouseDown(sender, blankargs)
                End If

                ' Enter gives menu item Print.
            Case Keys.Enter
                picPrint_MouseDown(sender, blankargs)


        End Select

    End Sub

    ''' <summary>
    ''' Runs the actions themselves. Shift is tested again on release, so if Shift is let go before
    ''' ESC, the Quit action runs rather than Home.
    ''' </summary>
    Private Sub frmMenuInfoData_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Dim blankargs As New MouseEventArgs(MouseButtons.Left, 0, 0, 0, 0)

        ' What has been pressed?
        Select Case e.KeyCode

            ' ESC.
            Case Keys.Escape

                ' Shift-ESC gives menu item Home.
                If e.Shift Then
                    picHome_MouseUp(sender, blankargs)
                    ' Only ESC gives menu item Quit.
                Else
                    picQuit_MouseUp(sender, blankargs)
                End If

                ' Enter gives menu item Print.
            Case Keys.Enter
                picPrint_MouseUp(sender, blankargs)


        End Select

    End Sub

    ''' <summary>
    ''' The order matters: the DHCP text and the IP address are set before the first draw, the
    ''' buttons are drawn in their up state, and then a manual tick paints the header and panel
    ''' before the timer starts.
    ''' </summary>
    Private Sub frmMenuInfoData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim grfx As Graphics = Me.CreateGraphics
        Dim dhcpname() As String = {"no", "yes"}
        Dim regkey As RegistryKey
        ' Every load starts on the main page.
        page = 0

        ' Get dhcp status
        regkey = Registry.LocalMachine.OpenSubKey("Comm\FEC1\Parms\Tcpip", True)
        ' The EnableDHCP registry value is used directly as an index into dhcpname, so 0 (or no
        ' value) shows "no" and 1 shows "yes".
        dhcpenabled = dhcpname(regkey.GetValue("EnableDHCP", 0))
        ' Fills ipadd so the first drawinfo call has a value to show.
        collectipaddress()

        'collect background colour
        Me.BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor

        ' The notes button only appears when modlist is not the literal "none"; without it, page 1
        ' can't be reached.
        picAddInfo.Visible = Not instrument.modlist = "none"

        updateQuit(ButtonState.up, picQuit)
        updateHome(ButtonState.up, picHome)
        updateAddInfo(ButtonState.up)

        drawiconbutton(picPrint, ButtonState.up, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)

        ' A direct call draws the header and the panel at once rather than leaving them blank for
        ' the first 1000 ms interval.
        timerUpdateHeader_Tick(sender, e)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
        grfx.Dispose()

    End Sub

    ''' <summary>
    ''' Re-reads the IP address on each tick, so a change in the Ethernet connection shows within
    ''' about a second.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick

        'Update the date and time in the Header.
        Call drawHeader(headerbitmap, lang.names(4), False, False)
        picHeader.Image = headerbitmap

        collectipaddress()

        'Update the various instrument information subs.
        Dim grfx As Graphics = Me.CreateGraphics
        drawinfo(grfx)
        grfx.Dispose()

    End Sub

    ''' <summary>
    ''' Draws the button into a new bitmap the size of the given picture box and makes that bitmap
    ''' its Image; buttonstate picks the up or down look.
    ''' </summary>
    Private Sub updateQuit(ByVal buttonstate As Integer, ByVal picQuit As PictureBox)
        Dim bmp As New Bitmap(picQuit.Width, picQuit.Height)
        Dim grfx As Graphics = Graphics.FromImage(bmp)

        drawiconbutton(bmp, buttonstate, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        picQuit.Image = bmp

    End Sub

    ''' <summary>
    ''' Works the same way as updateQuit, with the home icon and its own label.
    ''' </summary>
    Private Sub updateHome(ByVal buttonstate As Integer, ByVal picHome As PictureBox)
        Dim bmp As New Bitmap(picHome.Width, picHome.Height)
        Dim grfx As Graphics = Graphics.FromImage(bmp)

        drawiconbutton(bmp, buttonstate, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        picHome.Image = bmp

    End Sub

    ''' <summary>
    ''' Works the same way for picAddInfo, which it uses directly rather than taking it as a
    ''' parameter.
    ''' </summary>
    Private Sub updateAddInfo(ByVal buttonstate As Integer)
        Dim bmp As New Bitmap(picAddInfo.Width, picAddInfo.Height)
        Dim grfx As Graphics = Graphics.FromImage(bmp)

        drawiconbutton(bmp, buttonstate, lang.keyrefs(39), MENUICONS_INFO, True, buttoncolouropt)
        picAddInfo.Image = bmp

    End Sub

    ''' <summary>
    ''' Only changes how the button looks; leaving the form happens on MouseUp.
    ''' </summary>
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        updateQuit(ButtonState.down, picQuit)
    End Sub
    ''' <summary>
    ''' Setting DialogResult closes the modal form and returns OK to its caller.
    ''' </summary>
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picHome_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseDown
        updateHome(ButtonState.down, picHome)
    End Sub
    ''' <summary>
    ''' Sets the shared quittomeasurementdisplay flag before closing with OK; picPrint_MouseUp
    ''' checks the same flag.
    ''' </summary>
    Private Sub picHome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picHome.MouseUp
        menus.quittomeasurementdisplay = True
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub

    Private Sub picAddInfo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAddInfo.MouseDown
        updateAddInfo(ButtonState.down)
    End Sub
    ''' <summary>
    ''' Flips the page and redraws the panel at once, without waiting for the next tick, then
    ''' restores the button's up look.
    ''' </summary>
    Private Sub picAddInfo_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picAddInfo.MouseUp

        Dim grfx As Graphics

        page = page + 1
        ' Example: from page 1, page becomes 2, which is above 1, so it wraps to 0.
        If page > 1 Then page = 0

        grfx = Me.CreateGraphics
        drawinfo(grfx)
        grfx.Dispose()
        updateAddInfo(ButtonState.up)
    End Sub


    ''' <summary>
    ''' Redraws the panel whenever Windows repaints the form, because the panel is drawn straight
    ''' onto the form and not held in a control.
    ''' </summary>
    Private Sub frmMenuInfoData_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        drawinfo(e.Graphics)

    End Sub

    ''' <summary>
    ''' Builds the whole panel in an off-screen bitmap that is 480 px wide, clears it to the
    ''' background colour, then copies it onto the form in one call, so the old contents are fully
    ''' replaced. Each section heading sits at x=24 and has a rule running from just past the
    ''' heading text to x=448.
    ''' </summary>
    Private Sub drawinfo(ByVal g As System.Drawing.Graphics)

        Dim rowstep As Integer = 30
        Dim descy As Integer = 0
        Dim stringSize As SizeF
        Dim seperator() As String = {"70-057-03 to 05", "70-057-06+", "61-A45"}
        ' Example: a screenheight of 480 gives a bitmap 398 px high.
        Dim bmp As New Bitmap(480, screenheight - 78 - 4)
        Dim grfx As Graphics = Graphics.FromImage(bmp)



        grfx.Clear(mainbackcolour)

        If page = 0 Then

            'No Title Bar is printed for this window.

            grfx.DrawString("Hardware", ftmenubutton, sbtextonform, 24, descy)
            stringSize = grfx.MeasureString("Hardware", ftmenubutton)
            ' The rule starts 8 px past the measured heading width and sits at half the text
            ' height. Example: a width of 100 and a height of 20 with descy at 0 give a line from
            ' (132,10) to (448,10).
            grfx.DrawLine(New Pen(Color.Black), CInt(24 + stringSize.Width + 8), CInt(descy + stringSize.Height / 2), 448, CInt(descy + stringSize.Height / 2))
            ' Each row moves descy down by rowstep, which is 30 px.
            descy = descy + rowstep

            drawVersionData(grfx, descy, "Serial No:", instrument.serialno, "")
            descy = descy + rowstep

            drawVersionData(grfx, descy, "Model:", instrument.model, "")
            descy = descy + rowstep

            drawVersionData(grfx, descy, "Chassis:", instrument.chassis, "")
            descy = descy + rowstep

            ' A second step with no drawing leaves an empty row between sections.
            descy = descy + rowstep

            ''Software title
            grfx.DrawString("Software", ftmenubutton, sbtextonform, 24, descy)
            stringSize = grfx.MeasureString("Software", ftmenubutton)
            grfx.DrawLine(New Pen(Color.Black), CInt(24 + stringSize.Width + 8), CInt(descy + stringSize.Height / 2), 448, CInt(descy + stringSize.Height / 2))
            descy = descy + rowstep

            'application version
            drawVersionData(grfx, descy, "Application:", instrument.softwareinfo.application.outputcodever, "Rev. " + instrument.softwareinfo.application.outputrev(True))
            descy = descy + rowstep

            'hardware version
            drawVersionData(grfx, descy, "Hardware Driver:", instrument.softwareinfo.hardware.outputcodever, "Rev. " + instrument.softwareinfo.hardware.outputrev(True))
            descy = descy + rowstep

            ' Keypad version
            drawVersionData(grfx, descy, "Keypad Driver:", instrument.softwareinfo.keypad.outputcodever, "")
            descy = descy + rowstep

            ' detector version
            drawVersionData(grfx, descy, "Detector Driver:", instrument.softwareinfo.detector.outputcodever, "Rev. " + instrument.softwareinfo.detector.outputrev(True))
            descy = descy + rowstep

            'polarimeter version
            drawVersionData(grfx, descy, "Polarimeter Controller:", instrument.softwareinfo.polboard.outputcodever, "Rev. " + instrument.softwareinfo.polboard.outputrev(True))
            descy = descy + rowstep

            'Platform version
            drawVersionData(grfx, descy, "Software Platform:", instrument.softwareinfo.platform.outputcodever, "Rev. " + instrument.softwareinfo.platform.outputrev(True))
            descy = descy + rowstep

            'language version
            drawVersionData(grfx, descy, "Language:", lang.code + "-" + lang.version, "Rev. " + lang.revision)
            descy = descy + rowstep

            descy = descy + rowstep

            'Network Title
            grfx.DrawString("Network", ftmenubutton, sbtextonform, 24, descy)
            stringSize = grfx.MeasureString("Network", ftmenubutton)
            grfx.DrawLine(New Pen(Color.Black), CInt(24 + stringSize.Width + 8), CInt(descy + stringSize.Height / 2), 448, CInt(descy + stringSize.Height / 2))
            descy = descy + rowstep

            'DHCP status
            drawVersionData(grfx, descy, "DHCP:", dhcpenabled, "")
            descy = descy + rowstep

            ' Traced through the steps above, this last row lands at y=480 in the bitmap, after
            ' three headings, thirteen data rows and two blank rows.
            drawVersionData(grfx, descy, "IP Address:", ipadd, "")

        Else

            grfx.DrawString("Hardware", ftmenubutton, sbtextonform, 24, descy)
            stringSize = grfx.MeasureString("Hardware", ftmenubutton)
            grfx.DrawLine(New Pen(Color.Black), CInt(24 + stringSize.Width + 8), CInt(descy + stringSize.Height / 2), 448, CInt(descy + stringSize.Height / 2))
            descy = descy + rowstep

            'Adding any optional notes from the instrument information file.	
            drawVersionData(grfx, descy, "Additional Notes:", instrument.modlist.Replace(vbTab, "," & vbCrLf), "")
            descy = descy + rowstep

        End If


        ' done
        g.DrawImage(bmp, 0, 94)
        grfx.Dispose()
        bmp.Dispose()

    End Sub


    ''' <summary>
    ''' Only shows the pressed look; printing runs on MouseUp.
    ''' </summary>
    Private Sub picPrint_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPrint.MouseDown
        drawiconbutton(picPrint, ButtonState.down, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
    End Sub

    ''' <summary>
    ''' Chooses an output from the record configuration: nothing when storage is disabled, a PDF
    ''' file, or text lines sent to the configured printer. A confirmation popup appears only when
    ''' printsuccess stays True.
    ''' </summary>
    Private Sub picPrint_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
       Handles picPrint.MouseUp

        Dim timenow As System.DateTime = Now
        Dim serialmessage As New StringBuilder
        Dim printsuccess As Boolean = True
        Dim notelines() As String
        Dim loopa As Integer

        ' With all storage disabled, the button is put back in its up state and the handler
        ' returns without a popup.
        If config.record.mode = RECORDINGMODE.nostoragealldisabled Then
            drawiconbutton(picPrint, ButtonState.up, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
            Exit Sub
        End If

        ' The file name is the serial number, then the current time as yyMMdd_HHmmss, then
        ' "_InformationReport.pdf"; the returned flag decides whether the popup appears.
        If config.record.printer = classrecord.printertype.pdf Then
            printsuccess = pdfoutput.outputinstrumentinforeport("", _
                               instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_InformationReport.pdf", _
                               instrument.softwareinfo, dhcpenabled, ipadd)
        Else

            ' Is printer connected and OK?
            If openprinterconnection() Then

                sendstringtoprinter(" \r\n", config.record.printer)

                sendstringtoprinter("Instrument Information\r\n", config.record.printer)
                sendstringtoprinter("----------------------\r\n", config.record.printer)

                ' Print current Date/Time.
                serialmessage.AppendFormat("Printed {0}\r\n\r\n", timenow.ToString(config.datetime.currentdateformat) & " " & _
                            timenow.ToString("HH:mm"))

                sendstringtoprinter(serialmessage.ToString, config.record.printer)
                ' Clears the builder so it could be reused for later lines.
                serialmessage.Length = 0

                sendstringtoprinter("Hardware" + "\r\n", config.record.printer)
                sendstringtoprinter(New String("-"c, 24) & "\r\n", config.record.printer)

                ' Every label and value pair on this report is formatted by format24coldata with
                ' the same 0 and 10 arguments, so the rows line up under the 24-dash rules.
                sendstringtoprinter(format24coldata("Serial No:", instrument.serialno, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Model:", instrument.model, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Chassis:", instrument.chassis, 0, 10), config.record.printer)

                If instrument.modlist <> "none" Then
                    ' Only the first tab-separated note gets the label; the rest get an empty
                    ' label and follow as continuation rows. Example: "A<tab>B<tab>C" prints three
                    ' rows.
                    notelines = instrument.modlist.Split(vbTab)
                    sendstringtoprinter(format24coldata("Add Notes:", notelines(0), 0, 10), config.record.printer)
                    For loopa = 1 To notelines.Count - 1
                        sendstringtoprinter(format24coldata("", notelines(loopa), 0, 10), config.record.printer)
                    Next
                End If

                sendstringtoprinter(" \r\n", config.record.printer)

                sendstringtoprinter("Software" + "\r\n", config.record.printer)
                sendstringtoprinter(New String("-"c, 24) & "\r\n", config.record.printer)
                sendstringtoprinter(format24coldata("Application:", instrument.softwareinfo.application.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Hardware:", instrument.softwareinfo.hardware.output24col, 0, 10), config.record.printer)
                ' The keypad row uses outputcodever, as the screen does, while the other software
                ' rows use output24col.
                sendstringtoprinter(format24coldata("Keypad:", instrument.softwareinfo.keypad.outputcodever, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Detector:", instrument.softwareinfo.detector.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Polarimeter:", instrument.softwareinfo.polboard.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Platform:", instrument.softwareinfo.platform.output24col, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("Language:", lang.code + "-" + lang.version + " " + lang.revision, 0, 10), config.record.printer)

                sendstringtoprinter(" \r\n", config.record.printer)

                sendstringtoprinter("Network" + "\r\n", config.record.printer)
                sendstringtoprinter(New String("-"c, 24) & "\r\n", config.record.printer)
                sendstringtoprinter(format24coldata("DHCP:", dhcpenabled, 0, 10), config.record.printer)
                sendstringtoprinter(format24coldata("IP Add.:", ipadd, 0, 10), config.record.printer)

                ' Send page feed.
                sendformfeedtoprinter(config.record.printer)
                ' Close connection to printer.
                If config.record.printer = PRINTERS.ethernetprinter Then closenetworkprinterconnection()
            Else
                ' If the printer connection can't be opened, no confirmation popup is shown.
                printsuccess = False
            End If
        End If

        ' On the printer path, the flag stays True once the connection has opened, whatever the
        ' individual sends return.
        If printsuccess Then
            msgpopup.showdialog(lang.names(4), lang.dialogs(431), lang.keyrefs(16), MENUSGN.info, False, False, False)
        End If

        drawiconbutton(picPrint, ButtonState.up, lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)

        ' If the shared flag is set by the time printing ends, the form closes with OK the same
        ' way Home does.
        If menus.quittomeasurementdisplay Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Sets ipadd to the IPv4 address while Ethernet is connected, and to the fixed text "Not
    ''' connected" otherwise.
    ''' </summary>
    Private Sub collectipaddress()

        If EthernetConnected() Then
            ipadd = GetIPv4Address()
        Else
            ipadd = "Not connected"
        End If

    End Sub

    Private Sub picPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles picPrint.Click

    End Sub

End Class
