''' <summary>
''' View of one saved result, the one frmMenuDataSaved loaded into loadedresult: date, reading,
''' temperature, method, batch, user and the scans; Print prints it or writes its PDF.
''' </summary>
Public Class frmMenuDataSavedResult
    Inherits frm_UIDialogBase
    ''' <summary>
    ''' The result is drawn into a bitmap once when the dialog starts (drawresult) and shown here;
    ''' the picture does not redraw itself.
    ''' </summary>
    Private picResult As New PictureBox
    Private WithEvents picPrint As New PictureBox

    ''' <summary>
    ''' The result area spans y 78 to 603, with the Print button below it at the bottom right from y
    ''' 611.
    ''' </summary>
    Public Sub New()
        quitheldhome = False
        picResult.SetBounds(0, 78, 480, 525)
        picPrint.SetBounds(248, 611, 216, 76)
        Controls.AddRange(New Control() {picResult, picPrint})
    End Sub

    Protected Overrides Function headertitle() As String
        Return lang.titles(68)
    End Function

    Protected Overrides Sub startdialog()
        ' Print is drawn first in its released or disabled state, then the result page.
        drawprint(BUTTON_UP)
        drawresult()
    End Sub

    Protected Overrides Sub quit(ByVal home As Boolean)
        ' Only a Home quit raises this flag; picPrint_MouseUp checks it again after printing, to
        ' close this dialog with OK.
        If home Then menus.quittomeasurementdisplay = True
    End Sub

    ''' <summary>State 2 draws Print pressed, 1 released; it is disabled without a printer.</summary>
    Private Sub drawprint(ByVal state As Integer)
        ' Without a printer the button is drawn disabled whatever state is asked for, so the
        ' pressed look never shows.
        drawiconbutton(picPrint, If(config.record.printer = classrecord.printertype.none, BUTTON_DISABLED, state), lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
    End Sub

    Private Sub drawresult()
        Dim r As classresult = frmMenuDataSaved.loadedresult
        Dim bm As New Bitmap(picResult.Width, picResult.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        ' labels(i) pairs with values(i), eight each, in the same order: date, reading,
        ' temperature, method, scale, wavelength, batch and user.
        Dim labels() As String = {lang.names(136), lang.names(17) & ":", lang.names(22) & ":", lang.dialogs(81), lang.names(102), lang.names(244), lang.names(70), lang.names(71)}
        Dim values() As String = {config.datetime.datestrformat(r.average.vdate) & " " & r.average.time, _
            formatreading(r.average.reading, r.average.numformat) & " " & r.method.scaleid, _
            r.average.temp(0).ToString(r.method.resoltempstring) & " °C", r.method.name, r.method.scale, _
            r.method.wavelength.ToString & " nm", r.batch, r.user}
        g.Clear(mainbackcolour)
        For i As Integer = 0 To labels.Length - 1
            ' Each row is 32 pixels below the last, starting at 12, so row 7 lands at 12 + 32 × 7
            ' = 236, clear of the source data drawn from y 290.
            g.DrawString(labels(i), ftmenuvalue, sbtextonform, 16, 12 + 32 * i)
            ' Values start at x 190; row 1 (the reading) uses the button font so it stands out.
            g.DrawString(values(i), If(i = 1, ftmenubutton, ftmenuvalue), sbtextonform, 190, 12 + 32 * i)
        Next
        drawsourcedata(g, r, 290)
        g.Dispose()
        picResult.Image = bm
    End Sub

    Private Sub printresult()
        Dim r As classresult = frmMenuDataSaved.loadedresult
        ' This check also stops the Enter key path, which reaches here even while the button is
        ' drawn disabled; the early exit skips the confirmation message too.
        If config.record.printer = classrecord.printertype.none Then Exit Sub
        If config.record.printer = classconfig.classrecord.printertype.pdf Then
            pdfoutput.createsingle(r, "", pdfoutput.createfilename(r.average.datenum, r.batch))
        Else
            ' Every printer type other than none and pdf goes to the result's own print routine,
            ' with the configured IP address.
            r.printresult(config.record.printer, config.record.printeripaddress)
        End If
        msgpopup.showdialog(lang.names(13), lang.dialogs(431), lang.keyrefs(16), 2, False, False, False)
    End Sub

    Private Sub picPrint_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picPrint.MouseDown
        drawprint(BUTTON_DOWN)
    End Sub

    Private Sub picPrint_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picPrint.MouseUp
        drawprint(BUTTON_UP)
        printresult()
        If menus.quittomeasurementdisplay Then DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmMenuDataSavedResult_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Enter Then drawprint(BUTTON_DOWN)
    End Sub

    Private Sub frmMenuDataSavedResult_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        ' Releasing Enter reuses the mouse-up handler; it ignores sender and e, so passing Nothing
        ' is harmless.
        If e.KeyCode = Keys.Enter Then picPrint_MouseUp(Nothing, Nothing)
    End Sub
End Class
