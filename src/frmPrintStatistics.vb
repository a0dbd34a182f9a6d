Imports System.Text
''' <summary>
''' Statistics of a run of readings (record mode measurement_results, optics.statresults). With
''' newresult the current result joins the run. The screen lists the run with mean, standard
''' deviation, minimum, maximum and spread of reading and temperature. Next asks the display for
''' the next reading (nextresult), Finish prints the run or writes its PDF and ends it, Clear ends
''' it without output, Quit keeps it.
''' </summary>
Public Class frmPrintStatistics
    Inherits frm_UIDialogBase
    ''' <summary>
    ''' The caller sets this before showing the dialog. When it is True, the current result is
    ''' appended to the run during this showing.
    ''' </summary>
    Public newresult As Boolean
    ''' <summary>
    ''' This is reset to False on every showing and set to True only by Next or Enter. The caller
    ''' reads it to tell Next apart from Finish, Clear and Quit.
    ''' </summary>
    Public nextresult As Boolean
    ''' <summary>Time and date of each reading of the run (optics.statresults holds the values).</summary>
    Private Shared stamps As New List(Of String())
    ''' <summary>Display format (dform) of the run's readings, from its first result.</summary>
    Private Shared runformat As Integer
    Private picData As New PictureBox
    Private picNext As New PictureBox
    Private picFinish As New PictureBox
    Private picClear As New PictureBox

    Public Sub New()
        ' Here a held Quit does not turn into Home. Quit acts only on its release and keeps the
        ' run.
        quitheldhome = False
        picData.SetBounds(0, 78, 480, 525)
        picNext.SetBounds(16, 611, 144, 76)
        picFinish.SetBounds(168, 611, 144, 76)
        picClear.SetBounds(320, 611, 144, 76)
        Controls.AddRange(New Control() {picData, picNext, picFinish, picClear})
        For Each p As PictureBox In New PictureBox() {picNext, picFinish, picClear}
            AddHandler p.MouseDown, AddressOf buttons_MouseDown
            AddHandler p.MouseUp, AddressOf buttons_MouseUp
        Next
    End Sub

    Protected Overrides Function headertitle() As String
        Return lang.titles(67)
    End Function

    Protected Overrides Sub startdialog()
        nextresult = False
        ' If the run was emptied elsewhere, stamps is emptied too, so that stamps(i) stays aligned
        ' with readings(i) and temps(i).
        If optics.statresults.count = 0 Then stamps.Clear()
        If newresult Then
            ' Only the first result of a run fixes runformat. Later readings are shown and output
            ' in that format, even if their own format differs.
            If optics.statresults.count = 0 Then runformat = result.average.numformat
            optics.statresults.add(result)
            ' The time and date are appended in the same step as the result, keeping stamps
            ' exactly as long as the run. Both drawdata and outputrun index the two lists
            ' together.
            stamps.Add(New String() {result.average.time, result.average.vdate})
        End If
        For Each p As PictureBox In New PictureBox() {picNext, picFinish, picClear}
            drawbutton(p, BUTTON_UP)
        Next
        drawdata()
    End Sub

    Protected Overrides Sub quit(ByVal home As Boolean)
        ' Home also sets quittomeasurementdisplay. Neither Quit nor Home touches the run, and
        ' nextresult stays False.
        If home Then menus.quittomeasurementdisplay = True
    End Sub

    ''' <summary>Statistics of the run: reading (temperature False) or probe temperature (True).</summary>
    Private Function runstats(ByVal temperature As Boolean) As classresult.classstat
        ' The statistics are computed over an array made from the chosen list of the run.
        Return New classresult.classstat(If(temperature, optics.statresults.temps, optics.statresults.readings).ToArray)
    End Function

    ''' <summary>The temperature format of the run's method: one or two decimals.</summary>
    Private Function tempdform() As Integer
        Return If(optics.statresults.method.resoltemp = 0, &H13, &H23)
    End Function

    ''' <summary>Next, Finish or Clear: state 2 pressed, 1 released.</summary>
    Private Sub drawbutton(ByVal p As PictureBox, ByVal state As Integer)
        ' Each button's caption is picked by identity: Next uses keyrefs(58), Finish uses 59 and
        ' Clear uses 60.
        drawiconbutton(p, state, lang.keyrefs(If(p Is picNext, 58, If(p Is picFinish, 59, 60))), MENUICONS_NONE, True, buttoncolouropt)
    End Sub

    ''' <summary>The last ten readings of the run, then its statistics.</summary>
    Private Sub drawdata()
        Dim bm As New Bitmap(picData.Width, picData.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim thinline As New Pen(Color.Black)
        Dim y As Integer = 8
        g.Clear(mainbackcolour)
        g.DrawString(lang.names(32), ftmenuvalue, sbtextonform, 50, y)
        g.DrawString(lang.names(17), ftmenuvalue, sbtextonform, 280, y)
        g.DrawString("°C", ftmenuvalue, sbtextonform, 390, y)
        g.DrawLine(thinline, 16, y + 28, 464, y + 28)
        Dim n As Integer = optics.statresults.count
        ' At most the last ten readings are listed, numbered from 1. For example, with n = 14 the
        ' loop runs i = 4..13 and shows rows 5. to 14. With n = 0 it runs no times.
        For i As Integer = Math.Max(0, n - 10) To n - 1
            y += 28
            g.DrawString((i + 1).ToString & ".", ftmenuvalue, sbtextonform, 16, y)
            g.DrawString(stamps(i)(0) & " " & config.datetime.datestrformat(stamps(i)(1)), ftmenuvalue, sbtextonform, 50, y)
            g.DrawString(formatreading(optics.statresults.readings(i), runformat), ftmenuvalue, sbtextonform, 280, y)
            g.DrawString(formatreading(optics.statresults.temps(i), tempdform), ftmenuvalue, sbtextonform, 390, y)
        Next
        ' An empty run shows only the column heads, with no statistics.
        If n > 0 Then
            Dim sr As classresult.classstat = runstats(False)
            Dim st As classresult.classstat = runstats(True)
            Dim df As Integer = runformat
            Dim labels() As String = {lang.names(693), lang.names(695), lang.names(118), lang.names(115), lang.names(116), lang.names(124)}
            ' Row 0 holds the count, with a blank temperature column. With a single reading the
            ' standard deviation is shown as "-". Otherwise it uses the run's format plus 16.
            Dim values(,) As String = {{n.ToString, ""}, _
                {formatreading(sr.mean, df), formatreading(st.mean, tempdform)}, _
                {If(n > 1, formatreading(sr.stddev, df + 16), "-"), If(n > 1, formatreading(st.stddev, tempdform + 16), "-")}, _
                {formatreading(sr.min, df), formatreading(st.min, tempdform)}, _
                {formatreading(sr.max, df), formatreading(st.max, tempdform)}, _
                {formatreading(sr.spread, df), formatreading(st.spread, tempdform)}}
            ' The statistics start at a fixed y. Ten listed rows end at y = 288, so the line at
            ' 324 and the six rows at 330..480 stay below them and within the 525-pixel picture.
            y = 330
            g.DrawLine(thinline, 16, y - 6, 464, y - 6)
            For i As Integer = 0 To labels.Length - 1
                g.DrawString(labels(i), ftmenuvalue, sbtextonform, 16, y)
                g.DrawString(values(i, 0), ftmenuvalue, sbtextonform, 280, y)
                g.DrawString(values(i, 1), ftmenuvalue, sbtextonform, 390, y)
                y += 30
            Next
        End If
        g.Dispose()
        picData.Image = bm
    End Sub

    ''' <summary>
    ''' Prints the run (compact rows, then the statistics) or, with the PDF printer, writes it as a
    ''' report under User\PDFs\year\month.
    ''' </summary>
    Private Sub outputrun()
        Dim sr As classresult.classstat = runstats(False)
        Dim st As classresult.classstat = runstats(True)
        Dim df As Integer = runformat
        Dim n As Integer = optics.statresults.count
        Dim scaleid As String = optics.statresults.method.scaleid
        Dim printer As Byte = config.record.printer
        If printer = classconfig.classrecord.printertype.pdf Then
            ' The folder is built from the current year as four digits and the current month as
            ' two digits.
            Dim path As String = "\SDMemory\ADP600\User\PDFs\" & Now.Year.ToString("0000") & "\" & Now.Month.ToString("00") & "\"
            ' The file name and the header come from result, the current result, not from the
            ' first reading of the run. If createnewpdf fails, nothing is written, and Finish
            ' still ends the run.
            If pdfoutput.createnewpdf(path, pdfoutput.createfilename(Now, result.batch)) Then
                pdfoutput.outputheader(result)
                pdfoutput.outputreadinfo(result)
                pdfoutput.outputcompactresultheader()
                For i As Integer = 0 To n - 1
                    pdfoutput.outputsingleresultcompact(stamps(i)(0), stamps(i)(1), scaleid, optics.statresults.readings(i), df, optics.statresults.temps(i))
                Next
                ' Each array pairs the reading statistics at index 0 with the temperature
                ' statistics at index 1.
                pdfoutput.outputanalysis(n, New Integer() {df, tempdform}, New Double() {sr.mean, st.mean}, New Double() {sr.min, st.min}, New Double() {sr.max, st.max}, New Double() {sr.spread, st.spread}, New Double() {sr.stddev, st.stddev})
                pdfoutput.outputfooter()
                pdfoutput.outputfinished()
            End If
        ElseIf printer <> classrecord.printertype.none Then
            Dim sb As New StringBuilder
            ' A network printer's connection is opened before the header and closed only after the
            ' form feed, so the whole run goes out over one connection.
            If printer = classconfig.classrecord.printertype.network Then opennetworkprinterconnection(config.record.printeripaddress)
            print24columnheader(True, result, printer)
            For i As Integer = 0 To n - 1
                printoutdatacompact(sb, stamps(i)(0), stamps(i)(1), scaleid, optics.statresults.readings(i), df, optics.statresults.temps(i))
            Next
            printanalysisdata(printer, sb, n, "Reading (" & scaleid & ")\r\n", df, sr.mean, sr.min, sr.max, sr.spread, sr.stddev)
            printanalysisdata(printer, sb, n, "Temp ('C)\r\n", tempdform, st.mean, st.min, st.max, st.spread, st.stddev)
            sendformfeedtoprinter(printer)
            If printer = classconfig.classrecord.printertype.network Then closenetworkprinterconnection()
        End If
    End Sub

    ''' <summary>
    ''' Ending a run empties both lists together, so the next newresult starts a fresh run and fixes
    ''' a new runformat.
    ''' </summary>
    Private Sub endrun()
        stamps.Clear()
        optics.statresults.count = 0
    End Sub

    Private Sub buttons_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
        drawbutton(sender, BUTTON_DOWN)
    End Sub

    Private Sub buttons_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        drawbutton(sender, BUTTON_UP)
        If sender Is picNext Then
            nextresult = True
        ElseIf sender Is picFinish Then
            ' Finish on an empty run skips output, but it still ends the run and closes the
            ' dialog.
            If optics.statresults.count > 0 Then outputrun()
            endrun()
        ElseIf sender Is picClear Then
            ' Clear needs a confirmation. Any answer other than 1 returns with the run and the
            ' dialog unchanged.
            If msgpopup.showdialog(lang.titles(67), lang.dialogs(688), lang.keyrefsmuli(18, 19), globalicons.warning, False, False, False) <> 1 Then Exit Sub
            endrun()
        End If
        ' Next, a completed Finish and a confirmed Clear all close with OK. nextresult is what
        ' tells them apart.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub frmPrintStatistics_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Enter behaves as Next: it is drawn pressed on key down and acts on release.
        If e.KeyCode = Keys.Enter Then drawbutton(picNext, BUTTON_DOWN)
    End Sub

    Private Sub frmPrintStatistics_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        If e.KeyCode = Keys.Enter Then buttons_MouseUp(picNext, Nothing)
    End Sub
End Class
