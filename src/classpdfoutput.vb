' Builds single-page A4 PDF reports with the PDF4NET library: single measurement results,
' multi-result tables with statistics, method lists, calibration, instrument information,
' maintenance, diagnostic and inspection pages. Every report follows the same sequence.
' createnewpdf opens a fresh encrypted document with one page and picks fonts for the loaded
' language; outputheader resets the vertical cursor and draws the top block; section methods draw
' downwards; outputfooter draws the date and file name near the bottom; and outputfinished saves
' and disposes the document. All drawing methods share pdfDoc, pdfPage, the font fields and currY,
' so sections work only between createnewpdf and outputfinished and appear in the order they are
' called. No method adds a second page.
Imports O2S.Components
Imports O2S.Components.PDF4NET
Imports O2S.Components.PDF4NET.Graphics
Imports O2S.Components.PDF4NET.Graphics.Fonts
Imports O2S.Components.PDF4NET.Graphics.Shapes
''' <summary>
''' One document is built at a time per instance, because pdfDoc, pdfPage, the fonts and currY are
''' instance fields shared by every drawing method.
''' </summary>
Public Class classpdfoutput

    ''' <summary>
    ''' Document under construction. It is replaced by each successful createnewpdf and disposed by
    ''' outputfinished, so it cannot be drawn on between those two calls.
    ''' </summary>
    Private pdfDoc As PDF4NET.PDFDocument
    ''' <summary>
    ''' The single page of the current document; every DrawText, DrawLine and DrawImage call in this
    ''' class targets its canvas.
    ''' </summary>
    Private pdfPage As PDF4NET.PDFPage

    ''' <summary>
    ''' PDF points per millimetre, 72 points per inch divided by 25.4 mm. The fields below are
    ''' initialised in declaration order and use this value, so it has to stay declared before them.
    ''' </summary>
    Private pointsPerMM As Single = 2.834646
    ''' <summary>
    ''' A4 width, 210 mm, about 595.3 points. The height on the next line is 297 mm, about 841.9
    ''' points, matching the A4 page size set in createnewpdf.
    ''' </summary>
    Private pageWidth As Single = 210 * pointsPerMM
    Private pageHeight As Single = 297 * pointsPerMM
    ''' <summary>
    ''' Left margin of 20 mm, about 56.7 points; the same value is used as the right margin wherever
    ''' lines end at pageWidth - pageLeftMargin.
    ''' </summary>
    Private pageLeftMargin As Single = 20 * pointsPerMM
    ''' <summary>
    ''' Vertical step between text baselines, 6 mm, about 17 points; almost every drawn row advances
    ''' currY by this amount.
    ''' </summary>
    Private pageLineSpacing As Single = 6 * pointsPerMM
    ''' <summary>
    ''' Top margin of 20 mm, also used by outputfooter as the bottom margin.
    ''' </summary>
    Private pageTopMargin As Single = 20 * pointsPerMM
    ''' <summary>
    ''' Three tab stops split the printable width into four columns. Tab A lies halfway between the
    ''' left margin and the page centre: 20 + (105 - 20) / 2 = 62.5 mm. Tab B is the centre at 105
    ''' mm, and tab C lies 42.5 mm past the centre at 147.5 mm.
    ''' </summary>
    Private pageTabAPos As Single = pageLeftMargin + ((pageWidth / 2) - pageLeftMargin) / 2
    Private pageTabBPos As Single = (pageWidth / 2)
    Private pageTabCPos As Single = pageTabBPos + (((pageWidth / 2) - pageLeftMargin) / 2)

    ''' <summary>
    ''' Typed as Object because createnewpdf stores either a PDFFont or a CJKFont here, depending on
    ''' the language; trimpdfstring tests the runtime type before measuring.
    ''' </summary>
    Private fntNormal As Object
    Private fntNormalBold As Object
    ''' <summary>
    ''' Courier, a fixed-width font, used for the diagnostic reply lines.
    ''' </summary>
    Private fntNormalNonProp As Object
    ''' <summary>
    ''' Black fill for all text and a 0.5-point black pen for section underlines and the footer
    ''' rule.
    ''' </summary>
    Private brushBlack As New Graphics.PDFBrush(New Graphics.PDFRgbColor(0, 0, 0))
    Private penBlack As New Graphics.PDFPen(New Graphics.PDFRgbColor(0, 0, 0), 0.5)

    ''' <summary>
    ''' Baseline of the next text line, in points from the top of the page. Section methods draw at
    ''' currY and advance it by pageLineSpacing per line. outputheader resets it to the top margin,
    ''' and outputfooter moves it to the footer area.
    ''' </summary>
    Private currY As Single = pageTopMargin

    ''' <summary>
    ''' Folder and file name that outputfinished saves to. createnewpdf and the report methods set
    ''' them, and outputfooter prints the file name.
    ''' </summary>
    Public path As String
    Public filename As String

    ''' <summary>
    ''' createnewpdf refuses to start a document when the target folder already holds this many
    ''' files or more.
    ''' </summary>
    Public Const MAXFILES As Integer = 999

    ''' <summary>
    ''' Builds the file name from the instrument serial number and the given time in yyMMdd_HHmmss
    ''' form, adds the batch text when batch logging is on, and ends with .pdf. Characters that
    ''' Windows forbids in file names are replaced by # across the whole name, but only in the batch
    ''' branch. For example, batch A/1 makes the name end in _A#1.pdf.
    ''' </summary>
    Public Function createfilename(ByVal _datenum As Date, ByVal batch As String) As String
        Dim name As String
        Dim path As String
        Dim badchars() As String = {"<", ">", "/", "\", "|", "?", "*", Chr(34), ":"}
        Dim badchar As String

        name = ""
        path = "PDF Files\" & _datenum.Year.ToString("0000") & "\" & _datenum.Month.ToString("00")
        name = instrument.serialno & "_" & _datenum.ToString("yyMMdd_HHmmss")
        If config.glp.batch > 0 Then
            name &= "_" & batch
            For Each badchar In badchars
                If name.Contains(badchar) Then
                    name = name.Replace(badchar, "#")
                End If
            Next
        End If
        name &= ".pdf"

        Return name
    End Function

    ''' <summary>
    ''' Prepares a new one-page A4 document. It shows a warning and returns False when the target
    ''' folder cannot be created or already holds MAXFILES or more files; in that case no new
    ''' document is made and no drawing method should follow. An empty _path falls back to the
    ''' default user folder, while an empty _filename keeps whatever the filename field already
    ''' holds.
    ''' </summary>
    Public Function createnewpdf(Optional ByVal _path As String = "", Optional ByVal _filename As String = "") As Boolean

        ' Static, so the value survives between calls on this instance. Fonts are rebuilt only
        ' when the loaded language differs from the one used on the previous call.
        Static lastlanguage As String = ""

        createnewpdf = True

        ' Chinese and Japanese both use the Ming Light CJK face at 11 points with a bold copy.
        ' Russian uses two CJK faces at 8 points. Any other language uses Times at 11 points with
        ' a bold copy.
        If lang.loaded.ToLower = "chinese" And lastlanguage <> "chinese" Then
            fntNormal = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.Ming_Light, 11)
            fntNormalBold = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.Ming_Light, 11)
            CType(fntNormalBold, PDF4NET.Graphics.Fonts.CJKFont).Bold = True
        ElseIf lang.loaded.ToLower = "japanese" And lastlanguage <> "japanese" Then
            fntNormal = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.Ming_Light, 11)
            fntNormalBold = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.Ming_Light, 11)
            CType(fntNormalBold, PDF4NET.Graphics.Fonts.CJKFont).Bold = True
        ElseIf lang.loaded.ToLower = "russian" And lastlanguage <> "russian" Then
            fntNormal = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.HMSong, 8)
            fntNormalBold = New PDF4NET.Graphics.Fonts.CJKFont(Graphics.Fonts.CJKFontFace.Song_Light, 8)
        ElseIf lang.loaded.ToLower <> lastlanguage Then
            fntNormal = New PDF4NET.Graphics.Fonts.PDFFont(Graphics.Fonts.PDFFontFace.Times, 11)
            fntNormalBold = New PDF4NET.Graphics.Fonts.PDFFont(Graphics.Fonts.PDFFontFace.Times, 11)
            CType(fntNormalBold, PDF4NET.Graphics.Fonts.PDFFont).Bold = True
        End If
        ' The Courier font does not depend on the language and is recreated on every call.
        fntNormalNonProp = New PDF4NET.Graphics.Fonts.PDFFont(Graphics.Fonts.PDFFontFace.Courier, 11)
        ' Stored in lowercase to match the lowercase comparisons above, so a change that affects
        ' only letter case does not rebuild the fonts.
        lastlanguage = lang.loaded.ToLower

        If _path <> "" Then
            path = _path
        Else
            path = "\SDMemory\ADP600\User\"
        End If

        If _filename <> "" Then
            filename = _filename
        End If

        ' CreateDirectory also makes any missing parent folders. The second Exists check catches a
        ' creation that did not take effect and turns it into a False result.
        If Not IO.Directory.Exists(path) Then
            IO.Directory.CreateDirectory(path)
            If Not IO.Directory.Exists(path) Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(345, 1), "", globalicons.warning, False, False, False)
                createnewpdf = False
            End If
        End If

        ' Only files directly in this folder count toward MAXFILES; subfolders are not searched.
        Dim files() As String = IO.Directory.GetFiles(path)
        If files.Length >= MAXFILES Then
            msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(347, 3), "", globalicons.warning, False, False, False)
            createnewpdf = False
        End If

        If createnewpdf Then
            pdfDoc = New PDFDocument
            ' The page size is set right after the page is added, so the 210 by 297 mm geometry
            ' assumed by the layout fields matches the real page.
            pdfPage = pdfDoc.AddPage()
            pdfPage.Size = PDFPageSize.A4
            ' The document is encrypted with 128-bit RC4. Printing at full quality, content
            ' extraction, interactive edits, accessibility extraction and page assembly are
            ' allowed; modifying the document and filling forms are not.
            pdfDoc.SecurityManager = New Security.PDFSecurityManager
            pdfDoc.SecurityManager.EncryptionAlgorithm = Security.EncryptionAlgorithm.RC4
            pdfDoc.SecurityManager.KeySize = Security.EncryptionKeySize._128bit
            pdfDoc.SecurityManager.UserPassword = System.Text.Encoding.ASCII.GetBytes("")
            ' The owner password is 16 bytes from the cryptographic random generator, turned into
            ' Base64 text. It is new for every document, and this class keeps no copy of it.
            Dim ownerkey(15) As Byte
            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            rng.GetBytes(ownerkey)
            pdfDoc.SecurityManager.OwnerPassword = System.Text.Encoding.ASCII.GetBytes(Convert.ToBase64String(ownerkey))
            pdfDoc.SecurityManager.AllowPrint = True
            pdfDoc.SecurityManager.FullQualityPrint = True
            pdfDoc.SecurityManager.AllowModifyDocument = False
            pdfDoc.SecurityManager.AllowExtractContent = True
            pdfDoc.SecurityManager.AllowInteractiveEdit = True
            pdfDoc.SecurityManager.AllowFormsFill = False
            pdfDoc.SecurityManager.AllowAccessibilityExtractContent = True
            pdfDoc.SecurityManager.AllowAssembleDocument = True

            ' The Creator metadata is the instrument model; the Author metadata is the serial
            ' number followed by the logged-in user's name.
            Dim info As New PDFDocumentInformation
            info.Creator = instrument.model
            info.Author = instrument.serialno & " " & users.member(users.loggedin).name
            info.Producer = "Example Instruments"
            pdfDoc.DocumentInformation = info

        End If


    End Function

    ''' <summary>
    ''' Draws the top of the page: the model name in bold, the logo at the top right, a titled
    ''' service line with an underline, and a row with the serial number and software version. It
    ''' resets currY to the top margin first, so it must be the first section drawn on a page. It
    ''' leaves currY two lines below the serial row, ready for the next section.
    ''' </summary>
    Public Function outputheader(ByRef result As classresult) As Boolean
        Dim text1 As String = ""

        currY = pageTopMargin
        ' The model name baseline is 10 mm below the top margin, 30 mm from the top of the page.
        pdfPage.Canvas.DrawText(instrument.model, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY + (10 * pointsPerMM), 0, Graphics.PDFTextAlign.BaseLineLeft)
        Dim img As New PDFImage(headerbitmap)
        ' The logo is 47 mm wide, with its right edge on the right margin at x = 210 - 47 - 20 =
        ' 143 mm. PDFKeepAspectRatio.Width scales the height from that width.
        pdfPage.Canvas.DrawImage(img, pageWidth - (47 * pointsPerMM) - pageLeftMargin, currY, 47 * pointsPerMM, 1, 0, Graphics.Shapes.PDFKeepAspectRatio.Width, Graphics.PDFContentMirroring.None)

        ' Moving down 25 mm clears the logo and model name. The first heading baseline ends up 45
        ' mm from the top.
        currY += 25 * pointsPerMM

        text1 = lang.dialogs(351)
        ' A service status that contains "overdue", in any letter case, is split on commas and its
        ' second field is appended between asterisks. For example, "overdue,Due now" gives the
        ' title followed by "*** Due now ***".
        If result.servicestatus.ToLower.Contains("overdue") Then
            Dim statusparts() As String = result.servicestatus.Split(","c)
            text1 += "  *** " & statusparts(1) & " ***"
        End If

        pdfPage.Canvas.DrawText(text1, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' Every section heading follows this pattern: bold text at currY, a full-width rule 1.5 mm
        ' below its baseline, then one line down.
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.dialogs(352), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(lang.dialogs(353), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.software, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing
        ' The second advance leaves a blank line before the section the caller draws next.
        currY += pageLineSpacing

    End Function

    ''' <summary>
    ''' Writes a complete single-result report and saves it. Without _path, the file goes to a
    ''' four-digit-year and two-digit-month subfolder built from the result's average timestamp. The
    ''' section order matters because each section continues from the currY the previous one left.
    ''' Returns createnewpdf's result; on False nothing is drawn or saved.
    ''' </summary>
    Public Function createsingle(ByRef result As classresult, Optional ByVal _path As String = "", Optional ByVal _filename As String = "") As Boolean
        Dim created As Boolean
        If _path = "" Then
            _path = "\SDMemory\ADP600\User\PDFs\" & result.average.datenum.Year.ToString("0000") & "\" & result.average.datenum.Month.ToString("00") & "\"
        End If
        ' The caller's _filename is passed on; an empty value keeps the current filename field.
        created = createnewpdf(_path, _filename)
        If created Then
            outputheader(result)
            outputreadinfo(result)
            outputsingleresult(result)
            outputsinglesource(result)
            outputfooter()
            ' outputfinished saves and disposes the document, so it must stay the last call.
            outputfinished()
        End If
        createsingle = created
    End Function

    ''' <summary>
    ''' Opens a new document in the year and month folder of the result's timestamp, keeping the
    ''' current filename field, then draws the header and reading-information sections. The document
    ''' is left open: further rows are drawn by later calls, and nothing is written until
    ''' outputfinished runs.
    ''' </summary>
    Public Function multiheader(ByRef result As classresult) As Boolean
        If createnewpdf("\SDMemory\ADP600\User\PDFs\" & result.average.datenum.Year.ToString("0000") & "\" & result.average.datenum.Month.ToString("00") & "\") Then
            outputheader(result)
            outputreadinfo(result)
        End If
    End Function

    ''' <summary>
    ''' Uses the user-supplied logo file when it exists; otherwise it returns the logo embedded in
    ''' the application resources.
    ''' </summary>
    Private Function headerbitmap() As Drawing.Bitmap
        If IO.File.Exists("\SDMemory\ADP600\User\Pictures\pdfheaderlogo.bmp") Then
            Return New Drawing.Bitmap("\SDMemory\ADP600\User\Pictures\pdfheaderlogo.bmp")
        Else
            Return My.Resources.bm_defaultheaderlogo
        End If
    End Function

    ''' <summary>
    ''' Prints the diagnostic reply text held by modpolarimeter.galravelDiagnotic line by line in
    ''' Courier, then a bold verdict: passed, failed with its fail code, or the raw status value. It
    ''' draws at the current currY on the open document and neither starts nor saves it.
    ''' </summary>
    Public Sub outputdiagnosticdata()
        Dim i As Integer
        Dim lines() As String
        Dim reply As String = modpolarimeter.galravelDiagnotic.reply
        Dim line() As String

        pdfPage.Canvas.DrawText("Diagnostic Data", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing

        ' Splitting on LF and then keeping the text before the first CR handles both LF and CRLF
        ' line endings: "a" CR LF "b" gives the lines "a" and "b". A trailing LF produces one
        ' extra blank row.
        lines = reply.Split(vbLf)
        For i = 0 To lines.Length - 1
            line = lines(i).Split(vbCr)
            pdfPage.Canvas.DrawText(line(0), fntNormalNonProp, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
        Next

        currY += pageLineSpacing
        ' Only the passed and failed states get wording; any other status is printed as its
        ' number, converted through CByte.
        If modpolarimeter.galravelDiagnotic.status = modpolarimeter.classThreadPolDiagnostics.STATUSES.passed Then
            pdfPage.Canvas.DrawText("Tests PASSED.", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ElseIf modpolarimeter.galravelDiagnotic.status = modpolarimeter.classThreadPolDiagnostics.STATUSES.failed Then
            pdfPage.Canvas.DrawText("Tests FAILED. (Fail code " & modpolarimeter.galravelDiagnotic.result.ToString & ")", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        Else
            pdfPage.Canvas.DrawText("Test returned status code " & CByte(modpolarimeter.galravelDiagnotic.status).ToString & ".", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        End If
    End Sub

    ''' <summary>
    ''' Draws an inspection check page at currY. It shows operator initials, the instrument,
    ''' optional extra info lines, application and component versions, input offsets and TEC PID
    ''' values, then nine checklist items with Yes or No taken from the status bits. It ends with
    ''' outputfooter but does not save, so the caller must have opened the document and must call
    ''' outputfinished afterwards.
    ''' </summary>
    Public Sub outputInspectionCheckReport(ByVal operintials As String, ByVal status As Integer)
        Dim revsuffix As String
        Dim builddate As Date
        Dim year, month, model As Integer
        Dim checklist() As String
        Dim checkedtext As String
        Dim appname As String
        Dim appversion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version

        appname = System.Reflection.Assembly.GetExecutingAssembly().GetName().Name
        builddate = Now
        checkedtext = ""
        revsuffix = ""

        Dim line() As String
        Dim i As Integer
        ' Nine entries, one for each status bit from 0 to 8; their order has to match the bit
        ' layout of the status argument.
        checklist = New String() {"Inside clean", "Cables checked", "Connections checked", "Display checked", "Outside clean", "Model labelling", "Base secured", "Service reset", "Backed up"}

        ' The year value that this call leaves in year is printed on the Keyboard line; month and
        ' model are not printed.
        Declare_TX53_RFM340_DLL.KeyBuild(year, month, model)

        pdfPage.Canvas.DrawText("Inspection Check Report", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Operator:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(operintials, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Instrument:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(instrument.model & " " & instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


        ' A modlist of exactly "none" means there is no extra info. Otherwise it is split on tabs:
        ' the first field goes beside the label and each further field on its own line at tab A,
        ' so "X", tab, "Y" gives two lines.
        If Not instrument.modlist = "none" Then
            line = instrument.modlist.Split(vbTab)
            pdfPage.Canvas.DrawText("Add. Info:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(line(0), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            If line.Length > 1 Then
                For i = 1 To line.Length - 1
                    pdfPage.Canvas.DrawText(line(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    currY += pageLineSpacing
                Next
            End If
        End If

        pdfPage.Canvas.DrawText("Application:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' The version is printed as name-MM Rev. L.R, where the minor number becomes a letter by
        ' adding 65 to its character code: minor 0 gives A and minor 2 gives C. Major 4, minor 1
        ' and revision 7 print "-04 Rev. B.7".
        pdfPage.Canvas.DrawText(appname & "-" & appversion.Major.ToString("00") & " Rev. " & Chr(appversion.Minor + 65) & "." & appversion.Revision.ToString & revsuffix, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Keyboard:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' The year from KeyBuild is printed with at least two digits after the fixed prefix.
        pdfPage.Canvas.DrawText("22-672-" + year.ToString("00"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Polarimeter:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(modpolarimeter.polversion, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Input 1 Offset:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(modpolarimeter.digitec.input1offset.ToString(), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing
        pdfPage.Canvas.DrawText("Input 2 Offset:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(modpolarimeter.digitec.input2offset.ToString(), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


        pdfPage.Canvas.DrawText("TEC PID:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' Prints the first four PID configuration values separated by slashes, so pidconfig must
        ' hold at least four entries.
        pdfPage.Canvas.DrawText(modpolarimeter.digitec.pidconfig(0).ToString & " / " & modpolarimeter.digitec.pidconfig(1).ToString & " / " & modpolarimeter.digitec.pidconfig(2).ToString & " / " & modpolarimeter.digitec.pidconfig(3).ToString, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Checked:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        For i = 0 To 8
            ' Bit i of status belongs to checklist item checklist(i), with bit 0 as the first item. For
            ' example, status &H1FE prints "No" only for the first item.
            If ((status And (1 << (i))) = 0) Then
                checkedtext = " No"
            Else
                checkedtext = " Yes"
            End If
            pdfPage.Canvas.DrawText(checklist(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(checkedtext, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
        Next

        currY += pageLineSpacing
        pdfPage.Canvas.DrawText("Inspection result...", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing
        ' &H1FF is 511, with all nine bits set; any missing bit prints FAIL. Bits above bit 8 also
        ' make status differ from &H1FF, so they give FAIL even when all nine items show Yes.
        If status = &H1FF Then
            pdfPage.Canvas.DrawText("PASS", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        Else
            pdfPage.Canvas.DrawText("FAIL", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

        End If

        ' The footer is drawn at its fixed place near the page bottom, however far the list
        ' reached.
        outputfooter()
    End Sub


    ''' <summary>
    ''' Draws a section with the last zero and span info, then the method block, then an optional
    ''' GLP block. The method block shows the method name (only when methods are in use), the scale
    ''' and TC labels, set temperature, wavelength, an optional multiplier and range, constants
    ''' chosen by scale equation, and the stability and limits summaries. The GLP block shows the
    ''' user and batch when those settings are on.
    ''' </summary>
    Public Function outputreadinfo(ByRef result As classresult) As Boolean
        Dim bm As Drawing.Bitmap
        Dim g As Drawing.Graphics
        Dim extrashown As Boolean
        Dim forbidden() As String = {"low", "medium", "high", "auto"}
        Dim str As String
        Dim tcstr As String
        Dim settempsuffix As String
        Dim test As Integer
        Dim xpos As Single

        settempsuffix = ""

        test = result.method.wavelength


        pdfPage.Canvas.DrawText(lang.dialogs(354), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.dialogs(355), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.lastzero, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(lang.dialogs(358), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.lastspan, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.names(25), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing

        ' When methods.usemethods is 0, no method-name line is drawn and the scale line moves up
        ' to take its place.
        If methods.usemethods = 0 Then
        Else
            pdfPage.Canvas.DrawText(lang.dialogs(81), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(result.method.name, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
        End If

        pdfPage.Canvas.DrawText(lang.names(102), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' The label is measured with the screen font ftmenubutton on a throwaway 1x1 bitmap, not
        ' with the PDF font, against a limit of 190. A name wider than the limit is replaced by
        ' its short id. Otherwise the id is appended in parentheses unless the name already
        ' contains a parenthesis, and if that makes it too wide the bare name is used. Name "Abc"
        ' with id "X" gives "Abc (X)".
        str = result.method.scale
        bm = New Drawing.Bitmap(1, 1)
        g = Drawing.Graphics.FromImage(bm)
        If g.MeasureString(str, ftmenubutton).Width > 190 Then
            str = result.method.scaleid
        Else
            If Not (str.Contains("(") Or str.Contains(")")) Then
                str &= " (" & result.method.scaleid & ")"
            End If
            If g.MeasureString(str, ftmenubutton).Width > 190 Then
                str = result.method.scale
            End If
        End If
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

        pdfPage.Canvas.DrawText("TC:", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' Same choice as for the scale label, using tc and tcid.
        tcstr = result.method.tc
        If g.MeasureString(tcstr, ftmenubutton).Width > 190 Then
            tcstr = result.method.tcid
        Else
            If Not (tcstr.Contains("(") Or tcstr.Contains(")")) Then
                tcstr &= " (" & result.method.tcid & ")"
            End If
            If g.MeasureString(tcstr, ftmenubutton).Width > 190 Then
                tcstr = result.method.tc
            End If
        End If
        pdfPage.Canvas.DrawText(tcstr, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


        ' Temperature mode 0 adds a bracketed note, lang.names(131), after the set temperature.
        If config.temp.mode = 0 Then
            settempsuffix = " (" & lang.names(131) & ")"
        End If

        pdfPage.Canvas.DrawText(lang.names(52) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' The set temperature is printed with one decimal place followed by °C.
        pdfPage.Canvas.DrawText(result.method.settemp.ToString("0.0") & "°C" & settempsuffix, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)


        pdfPage.Canvas.DrawText(lang.names(244), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.method.wavelength.ToString() & " nm", fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


        ' xpos tracks where the next optional item on this row goes: the left margin at first, and
        ' tab B once an item has been drawn.
        xpos = pageLeftMargin
        extrashown = False
        ' The multiplier is shown for scale equations 1, 100 and 101 only when it differs from 1
        ' by more than 0.01. A value of 1.005 is hidden; 1.5 prints as 1.5.
        If (result.method.scaleequation = 100 Or result.method.scaleequation = 101 Or result.method.scaleequation = 1) AndAlso (result.method.multi > 1.01 Or result.method.multi < 0.99) Then
            pdfPage.Canvas.DrawText(lang.names(175) & ":", fntNormal, Nothing, brushBlack, xpos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(result.method.multi.ToString("0.0"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            xpos = pageTabBPos
        End If


        ' The range is shown for equation 100 unless range is 3. Its text comes from lang.values,
        ' starting at index 90, so range 0 reads lang.values(90). The value sits 42.5 mm right of
        ' its label, which lands on tab A when the label is at the margin and on tab C when the
        ' label is at tab B.
        If result.method.scaleequation = 100 AndAlso result.method.range <> 3 Then
            pdfPage.Canvas.DrawText(lang.names(176) & ":", fntNormal, Nothing, brushBlack, xpos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(lang.values(90 + result.method.range), fntNormal, Nothing, brushBlack, xpos + (pageTabAPos - pageLeftMargin), currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            xpos = pageTabBPos
        End If


        ' The row advances only if at least one of the two optional items moved xpos off the left
        ' margin; with neither shown, the next block starts on this same baseline.
        If xpos.ToString("0.00") <> pageLeftMargin.ToString("0.00") Then
            currY += pageLineSpacing
        End If


        ' Each known scale equation prints its own constants. Equations 102 and 107 show
        ' eqconsts(3) and the tube length, and 107 adds eqconsts(4) on a second line. Equation 103
        ' shows eqconsts(2); 104 shows eqconsts(3) to two decimals; 105 shows eqconsts(3) and the
        ' tube length; 106 shows eqconsts(3) alone. Any other equation adds no line.
        Select Case result.method.scaleequation()
            Case 102
                pdfPage.Canvas.DrawText(lang.names(177) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)


                pdfPage.Canvas.DrawText(lang.names(275), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.method.tubelength.ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

            Case 107
                pdfPage.Canvas.DrawText(lang.names(177) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)


                pdfPage.Canvas.DrawText(lang.names(275), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.method.tubelength.ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
                pdfPage.Canvas.DrawText(lang.names(309), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(4).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

            Case 103
                pdfPage.Canvas.DrawText(lang.names(193), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(2).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

                pdfPage.Canvas.DrawText(lang.names(275), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.method.tubelength.ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

            Case 104
                pdfPage.Canvas.DrawText(lang.names(188), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.00"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

                pdfPage.Canvas.DrawText(lang.names(275), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.method.tubelength.ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

            Case 105
                pdfPage.Canvas.DrawText(lang.names(184) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

                pdfPage.Canvas.DrawText(lang.names(275), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.method.tubelength.ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

            Case 106
                pdfPage.Canvas.DrawText(lang.names(184) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.eqconsts(3).ToString("0.0000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

        End Select

        ' The stability summary line is drawn unless the method's stability mode is STABNONE.
        If result.method.stability.mode <> classmethods.classmethod.classstability.STABNONE Then
            pdfPage.Canvas.DrawText(lang.names(53) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(result.method.stabilitysummary, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
        End If

        ' Limits are listed only for measurement reads that have at least one limit; zero and span
        ' reads skip them.
        If result.method.limits.items.Count > 0 And result.readtype = classresult.readtypes.measurement Then
            pdfPage.Canvas.DrawText(lang.names(54) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(result.method.limitssummary, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
        End If

        ' A blank line separates the method block from the GLP block or from the next section.
        currY += pageLineSpacing

        ' The GLP heading appears when either setting is non-zero, while the user and batch rows
        ' each need their setting to be positive.
        If config.glp.batch <> 0 Or config.glp.loguser <> 0 Then
            pdfPage.Canvas.DrawText(lang.dialogs(357), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
            currY += pageLineSpacing

            xpos = pageLeftMargin
            If config.glp.loguser > 0 Then
                pdfPage.Canvas.DrawText(lang.names(71), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.user, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
            End If
            If config.glp.batch > 0 Then
                pdfPage.Canvas.DrawText(lang.names(70), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.batch, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
            End If

            currY += pageLineSpacing
        End If

    End Function


    ''' <summary>
    ''' Draws the result block: a title with a Zero or Span suffix for those read types, the date
    ''' and time of the averaged reading, equation-specific extra values, the reading and the
    ''' temperature. For a measurement read, the reading and temperature lines each get a marker at
    ''' the page centre when that limit failed. Leaves currY one blank line below the temperature.
    ''' </summary>
    Public Function outputsingleresult(ByRef result As classresult) As Boolean
        Dim t As String = ""

        If result.readtype = classresult.readtypes.zero Then
            t = " - Zero"
        ElseIf result.readtype = classresult.readtypes.span Then
            t = " - Span"
        Else
            t = ""
        End If
        pdfPage.Canvas.DrawText(lang.dialogs(359) & t, fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(config.datetime.datestrformat(result.average.vdate), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(result.average.time, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        ' Equations 102, 103, 105, 106 and 107 add an Angle line from misc(0). Equation 104 adds
        ' °Z from misc(0) and POL from misc(1), both in the reading's number format, plus a
        ' three-decimal Sucrose value from eqconsts(5) when purityequ is 2.
        Select Case result.method.scaleequation()
            Case 102, 107
                t = formatreading(result.average.misc(0), result.average.numformat)
                pdfPage.Canvas.DrawText("Angle:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
            Case 103
                t = formatreading(result.average.misc(0), result.average.numformat)
                pdfPage.Canvas.DrawText("Angle:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
            Case 104
                t = formatreading(result.average.misc(0), result.average.numformat)
                pdfPage.Canvas.DrawText("°Z:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
                t = formatreading(result.average.misc(1), result.average.numformat)
                pdfPage.Canvas.DrawText("POL:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
                If result.method.scaleequation() = 104 And config.service.purityequ = 2 Then

                    pdfPage.Canvas.DrawText("Sucrose:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    pdfPage.Canvas.DrawText(result.average.eqconsts(5).ToString("0.000"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    currY += pageLineSpacing
                End If
            Case 105
                t = formatreading(result.average.misc(0), result.average.numformat)
                pdfPage.Canvas.DrawText("Angle:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
            Case 106
                t = formatreading(result.average.misc(0), result.average.numformat)
                pdfPage.Canvas.DrawText("Angle:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing
        End Select

        t = formatreading(result.average.reading, result.average.numformat)
        pdfPage.Canvas.DrawText(lang.names(17) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        If result.average.limitfailed(classmethods.classmethod.classlimits.parameters.reading) And result.readtype = classresult.readtypes.measurement Then
            ' The marker starts at pageWidth / 2, which is 105 mm, the same position as tab B.
            pdfPage.Canvas.DrawText("*** " & lang.dialogs(360) & " ***", fntNormal, Nothing, brushBlack, pageWidth / 2, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        End If
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText("Temperature:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        ' The temperature comes from temp(0) of the average and uses the method's temperature
        ' resolution format string.
        pdfPage.Canvas.DrawText(result.average.temp(0).ToString(result.method.resoltempstring) & "°C", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        If result.average.limitfailed(classmethods.classmethod.classlimits.parameters.temp) And result.readtype = classresult.readtypes.measurement Then
            pdfPage.Canvas.DrawText("*** " & lang.dialogs(360) & " ***", fntNormal, Nothing, brushBlack, pageWidth / 2, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        End If
        currY += pageLineSpacing
        currY += pageLineSpacing
    End Function

    ''' <summary>
    ''' When more than one scan was taken, draws a table with one row per scan and then a
    ''' standard-deviation row. Each row shows time, reading and temperature, plus the angle for the
    ''' listed equations on non-zero reads. With one scan or fewer nothing is drawn and currY is
    ''' unchanged. The loop reads source(0) to source(scans - 1), so source must hold at least scans
    ''' entries.
    ''' </summary>
    Public Sub outputsinglesource(ByRef result As classresult)
        Dim i As Integer
        Dim t As String
        ' These scale equations have an angle column in the table; equation 104 is not among them,
        ' so its misc values are not tabulated here.
        Dim eqnlist() As Byte = {102, 107, 103, 105, 106}

        If result.method.scans > 1 Then
            pdfPage.Canvas.DrawText("Source Data (" & result.method.scans.ToString & " scans)", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Time", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("Reading", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("Temp °C", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' The Angle title and the per-row angle cells use the same test, so the column is
            ' either fully present or fully absent.
            If eqnlist.Contains(CByte(result.method.scaleequation())) And result.readtype <> classresult.readtypes.zero Then
                pdfPage.Canvas.DrawText("Angle", fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            End If
            currY += pageLineSpacing

            For i = 0 To result.method.scans - 1
                t = formatreading(result.source(i).reading, result.source(i).numformat)
                pdfPage.Canvas.DrawText(result.source(i).time, fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(result.source(i).temp(0).ToString(result.method.resoltempstring), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                If eqnlist.Contains(CByte(result.method.scaleequation())) And result.readtype <> classresult.readtypes.zero Then
                    t = formatreading(result.source(i).misc(0), result.source(i).numformat)
                    pdfPage.Canvas.DrawText(t, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                End If
                currY += pageLineSpacing
            Next
            pdfPage.Canvas.DrawText("Std Dev", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' Standard deviations come from stats(0) for the reading, stats(1) for the temperature
            ' and stats(3) for the angle, each prefixed with the ± sign, ChrW(177). Appending "0"
            ' to each format string adds one more digit position, so a "0.00" format prints the
            ' deviation as "0.000".
            pdfPage.Canvas.DrawText("" & ChrW(177) & result.stats(0).stddev.ToString(dformToStringFormat(result.average.numformat) & "0"), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("" & ChrW(177) & result.stats(1).stddev.ToString(result.method.resoltempstring & "0"), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            If eqnlist.Contains(CByte(result.method.scaleequation())) And result.readtype <> classresult.readtypes.zero Then
                pdfPage.Canvas.DrawText("" & ChrW(177) & result.stats(3).stddev.ToString(dformToStringFormat(result.average.numformat) & "0"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            End If
            currY += pageLineSpacing
        End If

    End Sub

    ''' <summary>
    ''' Starts a results table: the results heading, then column titles for time, reading and
    ''' temperature in °C, where ChrW(176) is the degree sign. outputsingleresultcompact adds the
    ''' rows beneath it.
    ''' </summary>
    Public Function outputcompactresultheader() As Boolean
        pdfPage.Canvas.DrawText(lang.dialogs(359), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
        currY += pageLineSpacing


        pdfPage.Canvas.DrawText(lang.names(32), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(lang.names(17), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(lang.names(22) & " (" & ChrW(176) & "C)", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

    End Function

    ''' <summary>
    ''' Draws one table row at currY: time and formatted date at the left margin, the reading at tab
    ''' A and the temperature at tab B, then moves down one line. The temperature format comes from
    ''' the method in optics.statresults, not from an argument.
    ''' </summary>
    Public Function outputsingleresultcompact(ByVal time As String, ByVal vdate As String, ByVal selectedscale As String, ByVal reading As Single, ByVal numformat As Integer, ByVal temp As Single) As Boolean
        Dim str As String

        pdfPage.Canvas.DrawText(time & " " & config.datetime.datestrformat(vdate), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

        str = formatreading(reading, numformat)
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(temp.ToString(optics.statresults.method.resoltempstring), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


    End Function

    ''' <summary>
    ''' Draws five statistic rows after a blank line: mean, standard deviation, minimum, maximum and
    ''' spread. Each row has two columns: index 0 of every array at tab A and index 1 at tab B, each
    ''' formatted with the dforms entry of the same index. Every array therefore needs at least two
    ''' entries.
    ''' </summary>
    Public Function outputanalysis(ByVal noofresults As Integer, ByVal dforms() As Integer, ByVal mean() As Double, ByVal min() As Double, ByVal max() As Double, ByVal spread() As Double, ByVal stddev() As Double) As Boolean
        Dim str As String

        currY += pageLineSpacing

        Dim tabpos As Single = currY
        ' Angle or Rotation
        pdfPage.Canvas.DrawText(lang.names(117), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(mean(0), dforms(0))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(mean(1), dforms(1))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        pdfPage.Canvas.DrawText(lang.names(118), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)


        'Angle or Rotation StdDev
        If noofresults > 1 Then
            ' Only this row adds 16 to the format code before calling formatreading. With one
            ' result or fewer, the cells show a dash instead.
            str = formatreading(stddev(0), dforms(0) + 16)
            pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            str = formatreading(stddev(1), dforms(1) + 16)
            pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        Else
            pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("-", fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        End If

        currY += pageLineSpacing

        ' Min
        pdfPage.Canvas.DrawText(lang.names(115), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(min(0), dforms(0))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(min(1), dforms(1))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

        ' Max
        pdfPage.Canvas.DrawText(lang.names(116), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(max(0), dforms(0))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(max(1), dforms(1))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing


        ' Spread
        pdfPage.Canvas.DrawText(lang.names(124), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(spread(0), dforms(0))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        str = formatreading(spread(1), dforms(1))
        pdfPage.Canvas.DrawText(str, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        currY += pageLineSpacing

    End Function

    ''' <summary>
    ''' Draws the footer in the same place whatever currY was. A rule sits at 297 - 20 - 6 = 271 mm
    ''' from the top, and 5 mm lower come the current date and time on the left and the filename
    ''' field, right-aligned to the right margin. Content drawn lower than 271 mm would overlap it.
    ''' </summary>
    Public Function outputfooter() As Boolean
        currY = pageHeight - pageTopMargin - pageLineSpacing
        pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY, pageWidth - pageLeftMargin, currY)
        currY += 5 * pointsPerMM

        ' The date part follows the configured date format; the time is always 24-hour with
        ' seconds.
        pdfPage.Canvas.DrawText(Now.ToString(config.datetime.currentdateformat & " HH:mm:ss"), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
        pdfPage.Canvas.DrawText(filename, fntNormal, Nothing, brushBlack, pageWidth - pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineRight)

    End Function

    ''' <summary>
    ''' Saves the document to path plus filename, adding a backslash between them when path does not
    ''' end with one, then disposes it. A new createnewpdf is needed before any further drawing.
    ''' </summary>
    Public Function outputfinished() As Boolean
        Dim temppath As String = path

        If temppath.Substring(temppath.Length - 1, 1) <> "\" Then
            temppath &= "\"
        End If
        pdfDoc.Save(temppath & filename)
        pdfDoc.Dispose()

    End Function

    ''' <summary>
    ''' Writes a one-page list of methods, numbered from 1, in up to two columns of 32. When
    ''' methods.hidenom is non-zero, the first two methods are left out. More than 64 entries
    ''' returns False and no document is made; otherwise the document is created, with an empty
    ''' _path meaning this month's folder, then drawn and saved.
    ''' </summary>
    Public Function outputmethodlist(ByVal _path As String, ByVal _filename As String) As Boolean
        ' Row 1 holds the names. Row 0 holds three-digit numbers that are not drawn, because the
        ' printed number is the list position. The array has room for 201 entries.
        Dim methodlist(2, 200) As String
        Dim mcount As Integer = 0
        Dim i As Integer
        Dim datenow As Date
        Dim result As Boolean
        Dim namex As Single
        Dim numberx, columntopy As Single

        If methods.hidenom = 0 Then
            For i = 0 To methods.items.Count - 1
                methodlist(0, mcount) = (i + 1).ToString("000")
                methodlist(1, mcount) = methods.items(i).name
                mcount += 1
            Next
        Else
            ' Leaving out items 0 and 1 shifts the numbering, so item 2 is stored as 001.
            For i = 2 To methods.items.Count - 1
                methodlist(0, mcount) = (i - 1).ToString("000")
                methodlist(1, mcount) = methods.items(i).name
                mcount += 1
            Next
        End If

        ' The 64 limit is two columns of 32 rows.
        If mcount <= 64 Then
            datenow = Now
            If _path = "" Then
                _path = "\SDMemory\ADP600\User\PDFs\" & (datenow.Year.ToString("0000")) & "\" & (datenow.Month.ToString("00")) & "\"
            End If
            path = _path
            filename = _filename


            result = createnewpdf(path, filename)
            If result Then

                ' A blank classresult supplies the header's per-result fields, so the service,
                ' serial and software lines come from its default values.
                outputheader(New classresult)
                pdfPage.Canvas.DrawText(lang.names(140), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
                currY += pageLineSpacing

                pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                ' The column title is lang.names(76) without its last character. The name column
                ' starts 20 mm left of tab A, at 42.5 mm from the left edge.
                pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabAPos - (20 * pointsPerMM), currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

                ' The second set of column titles is drawn only when the list spills past 32 rows.
                If mcount > 32 Then
                    pdfPage.Canvas.DrawText(lang.names(266), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    pdfPage.Canvas.DrawText(lang.names(76).Substring(0, lang.names(76).Length - 1), fntNormal, Nothing, brushBlack, pageTabCPos - (20 * pointsPerMM), currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                End If
                currY += pageLineSpacing

                columntopy = currY
                For i = 0 To mcount - 1
                    If i < 32 Then
                        numberx = pageLeftMargin
                        namex = pageTabAPos - (20 * pointsPerMM)
                    Else
                        numberx = pageTabBPos
                        namex = pageTabCPos - (20 * pointsPerMM)
                    End If

                    ' At the 33rd entry, currY jumps back to the first row, so the right column
                    ' starts level with the left. For example, 40 methods give 32 rows on the left
                    ' and 8 on the right, placed at tab B and at 127.5 mm.
                    If i = 32 Then

                        currY = columntopy
                    End If

                    pdfPage.Canvas.DrawText((i + 1).ToString, fntNormal, Nothing, brushBlack, numberx, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    pdfPage.Canvas.DrawText(methodlist(1, i), fntNormal, Nothing, brushBlack, namex, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    currY += pageLineSpacing
                Next

                outputfooter()
                outputfinished()
            End If

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes a calibration summary. For each available filter wavelength it shows the zero date,
    ''' the span date and span details; when GLP logging is on, an extra row names the user and/or
    ''' batch for zero and span. Factory-set spans show only their date. Signature and date lines
    ''' with dotted fills finish the page before the footer. Returns createnewpdf's result; nothing
    ''' is saved on False.
    ''' </summary>
    Public Function outputcalibreport(ByVal _path As String, ByVal _filename As String) As Boolean
        Dim wavelens() As String
        wavelens = galravel.filters.available
        Dim datenow As Date = Now
        Dim result As Boolean
        Dim i, wavelen As Integer
        Dim calibwave As classcalib.classcalibwavelen
        Dim calstring, calstringt As String

        If _path = "" Then
            _path = "\SDMemory\ADP600\User\PDFs\" & (datenow.Year.ToString("0000")) & "\" & (datenow.Month.ToString("00")) & "\"
        End If
        path = _path
        filename = _filename

        result = createnewpdf(path, filename)
        If result Then

            outputheader(New classresult)
            pdfPage.Canvas.DrawText(lang.dialogs(96), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
            currY += pageLineSpacing

            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(234), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(lang.dialogs(97), fntNormalBold, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(lang.dialogs(98), fntNormalBold, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)

            currY += pageLineSpacing
            For i = 0 To wavelens.Count - 1
                ' Wavelengths arrive as strings, and CInt converts each one to the integer used
                ' for the calibration lookup.
                wavelen = CInt(wavelens(i))
                calibwave = newcalib.returncalibwavelen(wavelen)
                pdfPage.Canvas.DrawText(wavelen.ToString & " nm", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(calibwave.current_zero_date_regional, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                calstring = calibwave.current_span_date

                ' The raw span date is compared with "factory set" ignoring letter case, while the
                ' regional form of the date is what gets printed.
                If Not calstring.ToLower = "factory set" Then
                    pdfPage.Canvas.DrawText(calibwave.current_span_date_regional, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    pdfPage.Canvas.DrawText(calibwave.current_span_details, fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    currY += pageLineSpacing
                    ' The two GLP settings are summed to test whether either is on. With both on,
                    ' each cell reads "user, batch"; otherwise the cell shows only the enabled
                    ' one.
                    If (config.glp.batch + config.glp.loguser) > 0 Then
                        If config.glp.batch > 0 And config.glp.loguser > 0 Then
                            calstring = calibwave.current_zero_user & ", " & calibwave.current_zero_batch
                            calstringt = calibwave.current_span_user & ", " & calibwave.current_span_batch
                        ElseIf config.glp.batch > 0 Then
                            calstring = calibwave.current_zero_batch
                            calstringt = calibwave.current_span_batch
                        Else
                            calstring = calibwave.current_zero_user
                            calstringt = calibwave.current_span_user
                        End If

                        pdfPage.Canvas.DrawText(calstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                        pdfPage.Canvas.DrawText(calstringt, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                        currY += pageLineSpacing
                    End If
                Else
                    pdfPage.Canvas.DrawText(calibwave.current_span_date_regional, fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                    currY += pageLineSpacing

                End If
                ' A blank line separates each wavelength's block from the next.
                currY += pageLineSpacing

            Next

            currY += pageLineSpacing
            currY += pageLineSpacing

            ' Signature and date prompts are followed by dotted lines to write on.
            pdfPage.Canvas.DrawText(lang.dialogs(99), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText("..................................", fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            outputfooter()
            outputfinished()
        End If

        outputcalibreport = result
    End Function

    ''' <summary>
    ''' Writes and saves a page of hardware, software and network details. The target folder is
    ''' always this month's folder under the user PDF folder, built from Now. The Add. Info lines
    ''' follow the same tab-separated rule as in the inspection report.
    ''' </summary>
    Public Function outputinstrumentinforeport(ByVal _path As String, ByVal _filename As String, ByVal softwareinfo As classinstrument.classInformation, ByVal dhcpenabled As String, ByVal ipaddress As String) As Boolean


        Dim result As Boolean
        Dim i As Integer
        Dim line() As String

        path = "\SDMemory\ADP600\User\PDFs\" & (Now.Year.ToString("0000")) & "\" & (Now.Month.ToString("00")) & "\"
        filename = _filename

        result = createnewpdf(path, filename)
        If result Then

            outputheader(New classresult)
            pdfPage.Canvas.DrawText("Instrument Information", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
            currY += pageLineSpacing
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Hardware", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Serial No:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(instrument.serialno, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Model:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(instrument.model, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Chassis:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(instrument.chassis, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            If Not instrument.modlist = "none" Then
                line = instrument.modlist.Split(vbTab)
                pdfPage.Canvas.DrawText("Add. Info:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                pdfPage.Canvas.DrawText(line(0), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                currY += pageLineSpacing

                If line.Length > 1 Then
                    For i = 1 To line.Length - 1
                        pdfPage.Canvas.DrawText(line(i), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
                        currY += pageLineSpacing
                    Next
                End If
            End If

            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Software", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing


            pdfPage.Canvas.DrawText("Application:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' Each component with a revision is printed as code version, then Rev. and
            ' outputrev(True); the keypad line shows only its code version.
            pdfPage.Canvas.DrawText(softwareinfo.application.outputcodever & " Rev. " & softwareinfo.application.outputrev(True), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Hardware:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(softwareinfo.hardware.outputcodever & " Rev. " & softwareinfo.hardware.outputrev(True), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Keypad:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(softwareinfo.keypad.outputcodever, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Detector:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(softwareinfo.detector.outputcodever & " Rev. " & softwareinfo.detector.outputrev(True), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Polarimeter:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(softwareinfo.polboard.outputcodever & " Rev. " & softwareinfo.polboard.outputrev(True), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Platform:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(softwareinfo.platform.outputcodever & " Rev. " & softwareinfo.platform.outputrev(True), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Language:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' The language line is built from the language code, version and revision held by
            ' lang.
            pdfPage.Canvas.DrawText(lang.code & "-" & lang.version & " Rev. " & lang.revision, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("Network", fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("DHCP:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(dhcpenabled, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText("IP Address:", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(ipaddress, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            outputfooter()
            outputfinished()

        End If

        Return result

    End Function

    ''' <summary>
    ''' Writes and saves the last service event and the last backup time. Fields that can be long
    ''' (report number, engineer, company and contact) are shortened by trimpdfstring to the width
    ''' from tab A to the right margin: 210 - 20 - 62.5 = 127.5 mm, about 361 points.
    ''' </summary>
    Public Function outputinstrumentmaintenancereport(ByVal _path As String, ByVal _filename As String) As Boolean


        Dim result As Boolean
        Dim trimmedstring As String = ""

        path = "\SDMemory\ADP600\User\PDFs\" & (Now.Year.ToString("0000")) & "\" & (Now.Month.ToString("00")) & "\"
        filename = _filename

        result = createnewpdf(path, filename)
        If result Then

            outputheader(New classresult)
            pdfPage.Canvas.DrawText(lang.names(289), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawLine(penBlack, pageLeftMargin, currY + (1.5 * pointsPerMM), pageWidth - pageLeftMargin, currY + (1.5 * pointsPerMM))
            currY += pageLineSpacing
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.dialogs(428), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString(config.datetime.currentdateformat), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(maintenance.serviceinspection.lastservice.timedate.ToString("HH:mm:ss"), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(292) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            trimmedstring = trimpdfstring(maintenance.serviceinspection.lastservice.reportno, fntNormal, pageWidth - pageLeftMargin - pageTabAPos)
            pdfPage.Canvas.DrawText(trimmedstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(293) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            trimmedstring = trimpdfstring(maintenance.serviceinspection.lastservice.engineer, fntNormal, pageWidth - pageLeftMargin - pageTabAPos)
            pdfPage.Canvas.DrawText(trimmedstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing


            pdfPage.Canvas.DrawText(lang.names(296) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' There are three authorisation labels: official, authorised, and one for any other
            ' value.
            If maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.official Then
                pdfPage.Canvas.DrawText(lang.names(308), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ElseIf maintenance.serviceinspection.lastservice.engineerauthorisation = classMaintenance.classServiceInspection.classEvent.enumengineerauthorisation.authorised Then
                pdfPage.Canvas.DrawText(lang.names(307), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            Else
                pdfPage.Canvas.DrawText(lang.names(306), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            End If
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(294) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            trimmedstring = trimpdfstring(maintenance.serviceinspection.lastservice.engineercompany, fntNormal, pageWidth - pageLeftMargin - pageTabAPos)
            pdfPage.Canvas.DrawText(trimmedstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(286) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            trimmedstring = trimpdfstring(maintenance.serviceinspection.lastservice.engineercontact, fntNormal, pageWidth - pageLeftMargin - pageTabAPos)
            pdfPage.Canvas.DrawText(trimmedstring, fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(295) & ":", fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(maintenance.serviceinspection.recommendedfrequencystring(99, False), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            ' The days-until-due text is drawn in bold on its own line, followed by a blank line.
            pdfPage.Canvas.DrawText(maintenance.serviceinspection.daysuntilnextdue(False), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.dialogs(430), fntNormalBold, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            pdfPage.Canvas.DrawText(lang.names(136), fntNormal, Nothing, brushBlack, pageLeftMargin, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            ' lastbackup is read as a date in its first eight characters and a time from character
            ' 9 onward; the character at index 8 is skipped as a separator. A string shorter than
            ' nine characters makes Substring throw.
            pdfPage.Canvas.DrawText(config.datetime.datestrformat(syslog.lastbackup.Substring(0, 8)), fntNormal, Nothing, brushBlack, pageTabAPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(lang.names(89), fntNormal, Nothing, brushBlack, pageTabBPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            pdfPage.Canvas.DrawText(syslog.lastbackup.Substring(9), fntNormal, Nothing, brushBlack, pageTabCPos, currY, 0, Graphics.PDFTextAlign.BaseLineLeft)
            currY += pageLineSpacing

            outputfooter()
            outputfinished()

        End If

        Return result

    End Function

    ''' <summary>
    ''' Reports whether any .pdf file exists exactly two folder levels below the user PDF folder,
    ''' matching the year and month layout used by the report methods. Files placed directly in the
    ''' PDF folder or in a year folder are not found. The user folder is created first if missing;
    ''' without a PDF folder the answer is False.
    ''' </summary>
    Public Function localfilesavailable() As Boolean
        Dim basedir As New IO.DirectoryInfo("\SDMemory\ADP600\User\")
        Dim alldir() As IO.DirectoryInfo
        Dim subdir() As IO.DirectoryInfo
        Dim allfiles() As IO.FileInfo

        Dim i, ii As Integer
        Dim result As Boolean = False

        If Not basedir.Exists Then
            basedir.Create()
        End If

        If IO.Directory.Exists("\SDMemory\ADP600\User\PDFs") Then
            basedir = New IO.DirectoryInfo("\SDMemory\ADP600\User\PDFs")
            alldir = basedir.GetDirectories
            For i = 0 To alldir.Length - 1
                subdir = alldir(i).GetDirectories
                For ii = 0 To subdir.Length - 1
                    allfiles = subdir(ii).GetFiles("*.pdf")
                    If allfiles.Length > 0 Then
                        result = True
                        ' Exit For leaves only the inner loop; the result check after it also
                        ' stops the outer loop.
                        Exit For
                    End If
                Next
                If result Then Exit For
            Next
        End If

        Return result

    End Function

    ''' <summary>
    ''' Returns source unchanged when it fits within maxwidth points in the given font. Otherwise it
    ''' removes characters from the end until the shortened text plus "..." fits, then appends
    ''' "...". Any font that is not a PDFFont is treated as a CJKFont, matching the two kinds
    ''' createnewpdf stores.
    ''' </summary>
    Private Function trimpdfstring(ByVal source As String, ByRef font As Object, ByVal maxwidth As Double) As String
        If TypeOf (font) Is O2S.Components.PDF4NET.Graphics.Fonts.PDFFont Then
            Dim pdffont As O2S.Components.PDF4NET.Graphics.Fonts.PDFFont = font

            If pdffont.MeasureString(source) > maxwidth Then
                'need to trim
                Do While (pdffont.MeasureString(source & "...") > maxwidth)
                    source = source.Substring(0, source.Length - 1)
                Loop
                source &= "..."
            End If
        Else
            Dim cjkfont As O2S.Components.PDF4NET.Graphics.Fonts.CJKFont = font

            If cjkfont.MeasureString(source) > maxwidth Then
                'need to trim
                Do While (cjkfont.MeasureString(source & "...") > maxwidth)
                    source = source.Substring(0, source.Length - 1)
                Loop
                source &= "..."
            End If

        End If

        Return source

    End Function

End Class
