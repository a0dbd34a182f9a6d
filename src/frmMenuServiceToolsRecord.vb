''' <summary>
''' Service tools › Service record: the engineer enters report number, name, company, contact and
''' accreditation, sets the recommended interval, and "Record service" stores them as
''' maintenance.serviceinspection.lastservice with the current time (saved with
''' maintenance.serviceinspection.save(), which also keeps the interval).
''' </summary>
Public Class frmMenuServiceToolsRecord
    Inherits frm_UIMenuTemplate

    ''' <summary>
    ''' Local copies of report number, engineer, company and contact; edits stay here until "Record
    ''' service" writes them.
    ''' </summary>
    Private fields(3) As String
    ''' <summary>
    ''' 0 to 2, shown as lang.values(252 + authorisation).
    ''' </summary>
    Private authorisation As Integer
    ''' <summary>
    ''' The interval is written straight into maintenance.serviceinspection, so this records that it
    ''' still needs saving if no service is recorded.
    ''' </summary>
    Private intervalchanged As Boolean

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        With maintenance.serviceinspection.lastservice
            ' Copied only on the first setup, so later redraws keep the engineer's unsaved
            ' entries.
            If init Then
                fields = New String() {.reportno, .engineer, .engineercompany, .engineercontact}
                authorisation = .engineerauthorisation
                intervalchanged = False
            End If
        End With
        menus.title = lang.titles(88)
        Dim captions() As Integer = {292, 293, 294, 286}
        For i As Integer = 0 To 3
            menus.item(i).setup(lang.names(captions(i)), classmenu.menuflags.value, fields(i), 0)
        Next
        menus.item(4).setup(lang.names(824), classmenu.menuflags.value Or classmenu.menuflags.showoptions, lang.values(252 + authorisation), 0)
        menus.item(5).setup(lang.names(295), classmenu.menuflags.value, maintenance.serviceinspection.recommendedfrequencystring(99, True), 0)
        menus.item(6).setup(lang.names(825), 0, "", 0)
        menus.count = 7
        globalheadericon = globalicons.settings
    End Sub

    Protected Overrides Sub MenuSelected(ByVal name As String)
        Select Case menus.curpos
            Case 0 To 3
                frmMenuServiceToolsDefault.entertext(name, fields(menus.curpos), 24)
            Case 4
                MenuLeftRight(name)
            Case 5
                Dim months As Double = maintenance.serviceinspection.recommendedfrequency
                ' The entry is limited to 0 to 36 months, then rounded to whole months by CInt.
                numin.showdialoglimitedrange(name, lang.names(826), months, 128, "", False, False, False, 0, 36)
                If numin.action = classnumin.actionresults.entered Then
                    maintenance.serviceinspection.recommendedfrequency = CInt(months)
                    intervalchanged = True
                End If
            Case 6
                ' Only a confirmation (1) records; the time is taken at that moment.
                If msgpopup.showdialog(lang.names(825), lang.dialogs(789), lang.keyrefsmuli(18, 19), globalicons.warning) = 1 Then
                    With maintenance.serviceinspection.lastservice
                        .timedate = Now
                        .reportno = fields(0)
                        .engineer = fields(1)
                        .engineercompany = fields(2)
                        .engineercontact = fields(3)
                        .engineerauthorisation = authorisation
                    End With
                    maintenance.serviceinspection.save()
                    ' The save above also stores the interval, so closing need not save again.
                    intervalchanged = False
                    syslog.add(classsyslog.types.LOGENTRY_INFO, "Service recorded: report " & fields(0) & " by " & fields(1) & ".")
                    msgpopup.showdialog(lang.names(825), lang.dialogs(790), "", globalicons.info)
                End If
        End Select
    End Sub

    Protected Overrides Sub MenuLeftRight(ByVal name As String)
        ' none, authorised, official
        authorisation = (authorisation + If(menus.action = classmenu.menuaction.left, 2, 1)) Mod 3
    End Sub

    Protected Overrides Sub MenuClosing()
        ' Field edits that were never recorded are dropped here; only an interval change is kept.
        If intervalchanged Then maintenance.serviceinspection.save()
    End Sub

End Class
