''' <summary>
''' View of one saved result, the one frmMenuDataSaved loaded into loadedresult: date, reading,
''' temperature, method, batch, user and the scans; Print prints it or writes its PDF.
''' </summary>
Public Class frmMenuDataSavedResult
    Inherits System.Windows.Forms.Form
    Private picHeader As New PictureBox
    Private picResult As New PictureBox
    Private picPrint As New PictureBox
    Private picSeparator As New PictureBox
    Private picQuit As New PictureBox
    Private picHome As New PictureBox
    Private WithEvents timerUpdateHeader As New Timer
    Private headerbitmap As New Bitmap(480, 78)

    Public Sub New()
        FormBorderStyle = Windows.Forms.FormBorderStyle.None
        ClientSize = New Size(480, 800)
        StartPosition = FormStartPosition.Manual
        Location = New Point(0, 0)
        KeyPreview = True
        picHeader.SetBounds(0, 0, 480, 78)
        picResult.SetBounds(0, 78, 480, 525)
        picPrint.SetBounds(248, 611, 216, 76)
        picSeparator.SetBounds(0, 696, 480, 4)
        picQuit.SetBounds(16, 708, 216, 76)
        picHome.SetBounds(248, 708, 216, 76)
        Controls.AddRange(New Control() {picHeader, picResult, picPrint, picSeparator, picQuit, picHome})
        For Each p As PictureBox In New PictureBox() {picPrint, picQuit, picHome}
            AddHandler p.MouseDown, AddressOf buttons_MouseDown
            AddHandler p.MouseUp, AddressOf buttons_MouseUp
        Next
    End Sub

    Private Sub frmMenuDataSavedResult_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        BackColor = mainbackcolour
        picSeparator.BackColor = separatorcolor
        For Each p As PictureBox In New PictureBox() {picPrint, picQuit, picHome}
            drawbutton(p, 1)
        Next
        drawresult()
        timerUpdateHeader_Tick(Nothing, Nothing)
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub

    Private Sub frmMenuDataSavedResult_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerUpdateHeader.Enabled = False
    End Sub

    Private Sub timerUpdateHeader_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timerUpdateHeader.Tick
        drawHeader(headerbitmap, lang.titles(68), False, False)
        picHeader.Image = headerbitmap
    End Sub

    ''' <summary>State 2 draws a button pressed, 1 released; Print is disabled without a printer.</summary>
    Private Sub drawbutton(ByVal p As PictureBox, ByVal state As Integer)
        Dim bm As New Bitmap(p.Width, p.Height)
        If p Is picQuit Then
            drawiconbutton(bm, state, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        ElseIf p Is picHome Then
            drawiconbutton(bm, state, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        Else
            drawiconbutton(bm, If(config.record.printer = 0, 0, state), lang.keyrefs(5), MENUICONS_PRINT, True, buttoncolouropt)
        End If
        p.Image = bm
    End Sub

    Private Sub drawresult()
        Dim r As classresult = frmMenuDataSaved.loadedresult
        Dim bm As New Bitmap(picResult.Width, picResult.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim labels() As String = {lang.names(136), lang.names(17) & ":", lang.names(22) & ":", lang.dialogs(81), lang.names(102), lang.names(244), lang.names(70), lang.names(71)}
        Dim values() As String = {config.datetime.datestrformat(r.average.vdate) & " " & r.average.time, _
            formatreading(r.average.reading, r.average.numformat) & " " & r.method.scaleid, _
            r.average.temp(0).ToString(r.method.resoltempstring) & " °C", r.method.name, r.method.scale, _
            r.method.wavelength.ToString & " nm", r.batch, r.user}
        g.Clear(mainbackcolour)
        For i As Integer = 0 To labels.Length - 1
            g.DrawString(labels(i), ftmenuvalue, sbtextonform, 16, 12 + 32 * i)
            g.DrawString(values(i), If(i = 1, ftmenubutton, ftmenuvalue), sbtextonform, 190, 12 + 32 * i)
        Next
        drawsourcedata(g, r, 290)
        g.Dispose()
        picResult.Image = bm
    End Sub

    Private Sub printresult()
        Dim r As classresult = frmMenuDataSaved.loadedresult
        If config.record.printer = 0 Then Exit Sub
        If config.record.printer = classconfig.classrecord.printertype.pdf Then
            pdfoutput.createsingle(r, "", pdfoutput.createfilename(r.average.datenum, r.batch))
        Else
            r.printresult(config.record.printer, config.record.printeripaddress)
        End If
        msgpopup.showdialog(lang.names(13), lang.dialogs(431), lang.keyrefs(16), 2, False, False, False)
    End Sub

    Private Sub buttons_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        drawbutton(sender, 2)
    End Sub

    Private Sub buttons_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        drawbutton(sender, 1)
        If sender Is picPrint Then
            printresult()
            If Not menus.quittomeasurementdisplay Then Exit Sub
        ElseIf sender Is picHome Then
            menus.quittomeasurementdisplay = True
        End If
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmMenuDataSavedResult_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        showcursor = True
        If e.KeyCode = Keys.Escape Then drawbutton(If(e.Shift, picHome, picQuit), 2)
        If e.KeyCode = Keys.Enter Then drawbutton(picPrint, 2)
    End Sub

    Private Sub frmMenuDataSavedResult_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Escape Then buttons_MouseUp(If(e.Shift, picHome, picQuit), Nothing)
        If e.KeyCode = Keys.Enter Then buttons_MouseUp(picPrint, Nothing)
    End Sub
End Class
