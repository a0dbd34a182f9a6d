''' <summary>
''' Service tools, opened without login when the logo is held at power-up (startup menu choice 2):
''' restore defaults, instrument identity and notes, engineer settings, the service record,
''' diagnostics with its PDF, the inspection check report, polariser and pot alignment and the
''' motor exercise.
''' </summary>
Public Class frmMenuServiceToolsDefault
    Inherits frm_UIMenuTemplate

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        ' The tools open from the loader, before power-on: the devices are opened here.
        If init Then galravelstartup.opendevices()
        menus.title = lang.titles(85)
        For i As Integer = 0 To 8
            menus.item(i).setup(lang.names(800 + i), 0, "", 0)
        Next
        menus.count = 9
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case menus.curpos
            Case 0
                restoredefaults()
            Case 1
                frmMenuServiceToolsInstrument.ShowDialog()
            Case 2
                frmMenuServiceToolsSettings.ShowDialog()
            Case 3
                frmMenuServiceToolsRecord.ShowDialog()
            Case 4
                rundiagnostics()
            Case 5
                frmMenuServiceToolsInspection.ShowDialog()
            Case 6, 7, 8
                frmMenuServiceToolsMonitor.mode = menus.curpos - 6
                frmMenuServiceToolsMonitor.ShowDialog()
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the filters for the model, the linearisation and the methods "normal" and "span"
    ''' (every other method is deleted), after a confirmation.
    ''' </summary>
    Private Sub restoredefaults()
        If msgpopup.showdialog(lang.names(800), lang.dialogs(783), lang.keyrefsmuli(18, 19), globalicons.warning) <> 1 Then Exit Sub
        galravel.filters.initialise()
        linearisation.initialise()
        ' initialise also resets the selection and methods to off, with span matching normal.
        methods.initialise()
        syslog.add(classsyslog.types.LOGENTRY_CONFIG, "Default methods, filters and linearisation restored.")
        msgpopup.showdialog(lang.names(800), lang.dialogs(784), "", globalicons.info)
    End Sub

    ''' <summary>
    ''' Runs the polarimeter board's self test (galravelDiagnotic), shows the outcome and offers the
    ''' diagnostic report as a PDF in the user folder.
    ''' </summary>
    Private Sub rundiagnostics()
        If Not galravelDiagnotic.start(False) Then Exit Sub
        menus.item(menus.curpos).setup(lang.names(804), classmenu.menuflags.value, lang.dialogs(785), 0)
        RedrawMenu()
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop Until galravelDiagnotic.status >= classThreadPolDiagnostics.STATUSES.passed
        Dim message As String
        If galravelDiagnotic.status = classThreadPolDiagnostics.STATUSES.passed Then
            message = lang.dialogs(786)
        Else
            message = String.Format(lang.dialogs(787), galravelDiagnotic.result)
        End If
        syslog.add(classsyslog.types.LOGENTRY_INFO, "Diagnostics: " & galravelDiagnotic.status.ToString & " (" & galravelDiagnotic.result.ToString & ").")
        If msgpopup.showdialog(lang.names(804), message, lang.keyrefs(71), If(galravelDiagnotic.status = classThreadPolDiagnostics.STATUSES.passed, globalicons.info, globalicons.warning)) = 1 Then
            If pdfoutput.createnewpdf("", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_DiagnosticReport.pdf") Then
                ' A new result carries the instrument's serial number and software for the header (no reading needed).
                pdfoutput.outputheader(New classresult)
                pdfoutput.outputdiagnosticdata()
                pdfoutput.outputfooter()
                pdfoutput.outputfinished()
                msgpopup.showdialog(lang.names(804), lang.dialogs(788) & vbCrLf & pdfoutput.filename, "", globalicons.info)
            End If
        End If
    End Sub

    ''' <summary>Text entry for a service field; True (and text changed) when entered.</summary>
    Friend Shared Function entertext(ByVal title As String, ByRef text As String, ByVal maxlen As Integer) As Boolean
        alphain.title = title
        alphain.caption = title + ":"
        alphain.note = ""
        alphain.allowcase = True
        alphain.lcase = False
        alphain.maxtextlen = maxlen
        alphain.text = text
        If alphain.showdialog() = Windows.Forms.DialogResult.OK AndAlso alphain.text <> text Then
            text = alphain.text
            Return True
        End If
        Return False
    End Function

End Class
