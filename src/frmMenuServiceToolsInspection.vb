''' <summary>
''' Service tools › Inspection check: nine checklist items ticked Yes or No (bit i of the status for
''' item i), the operator's initials, and the Inspection Check Report written as a PDF in the user
''' folder (pdfoutput.outputInspectionCheckReport: PASS only when all nine are Yes).
''' </summary>
Public Class frmMenuServiceToolsInspection
    Inherits frm_UIMenuTemplate

    Private status As Integer
    Private initials As String = ""

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then status = 0
        menus.title = lang.titles(89)
        For i As Integer = 0 To 8
            menus.item(i).setup(lang.names(810 + i), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(If((status And (1 << i)) <> 0, 251, 250)), 0)
        Next
        menus.item(9).setup(lang.names(819), classmenu.menuflags.value, initials, 0)
        menus.item(10).setup(lang.names(828), 0, "", 0)
        menus.count = 11
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        If menus.curpos < 9 Then
            MenuLeftRight(name)
        ElseIf menus.curpos = 9 Then
            frmMenuServiceToolsDefault.entertext(name, initials, 4)
        Else
            If initials = "" AndAlso Not frmMenuServiceToolsDefault.entertext(lang.names(819), initials, 4) Then Exit Sub
            If pdfoutput.createnewpdf("", instrument.serialno & "_" & Now.ToString("yyMMdd_HHmmss") & "_InspectionReport.pdf") Then
                ' A new result carries the instrument's serial number and software for the header (no reading needed).
                pdfoutput.outputheader(New classresult)
                pdfoutput.outputInspectionCheckReport(initials, status)
                pdfoutput.outputfinished()
                syslog.add(classsyslog.types.LOGENTRY_INFO, "Inspection check by " & initials & ": " & If(status = &H1FF, "PASS", "FAIL") & ".")
                msgpopup.showdialog(lang.names(805), lang.dialogs(788) & vbCrLf & pdfoutput.filename, "", globalicons.info)
            End If
        End If
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        status = status Xor (1 << menus.curpos)
    End Sub

End Class
