' Stand-in for the O2S.Components.PDF4NET library: only the members the program calls (src/classpdfoutput.vb).
' The work is handed to PDFsharp 6.2.4: A4 pages, baseline text, lines, an image, TrueType fonts found on disk
' (fonts-liberation2 or fonts-dejavu-core; fonts-droid-fallback for Chinese and Japanese characters), document
' information and RC4 128-bit security with owner password and permission flags.
' Graphics is a class, not a namespace, holding the drawing types as nested types: a file that imports
' O2S.Components.PDF4NET and writes "Graphics.FromImage(...)" still gets System.Drawing's Graphics.
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports XDocument = PdfSharp.Pdf.PdfDocument
Imports XPage = PdfSharp.Pdf.PdfPage

Namespace O2S.Components.PDF4NET

    ''' <summary>
    ''' Unlike the library, whose Times and Courier faces are the standard PDF fonts and need no
    ''' font file, every face here is embedded from a TrueType file found on disk. When none of the
    ''' named files is found, the resolver gives an empty path, so reading the font throws and no
    ''' text can be drawn or measured.
    ''' </summary>
    Public Enum PDFPageSize
        A4
    End Enum

    Public Class PDFDocumentInformation
        Public Creator As String = ""
        Public Author As String = ""
        Public Producer As String = ""
    End Class

    Public Class PDFDocument
        Implements IDisposable
        Private doc As New XDocument
        Private pages As New List(Of PDFPage)
        Public SecurityManager As Security.PDFSecurityManager
        Public DocumentInformation As PDFDocumentInformation

        Public Function AddPage() As PDFPage
            Dim page As New PDFPage(doc.AddPage())
            pages.Add(page)
            Return page
        End Function

        ''' <summary>A CE path such as \SDMemory\ADP600\User\... is written below / with its folders made.</summary>
        Public Sub Save(ByVal filepath As String)
            For Each page As PDFPage In pages
                page.finish()
            Next
            If DocumentInformation IsNot Nothing Then
                doc.Info.Creator = DocumentInformation.Creator
                doc.Info.Author = DocumentInformation.Author
                doc.Info.Elements.SetString("/Producer", DocumentInformation.Producer)
            End If
            If SecurityManager IsNot Nothing Then SecurityManager.apply(doc)
            filepath = filepath.Replace("\"c, Path.DirectorySeparatorChar)
            Dim folder As String = Path.GetDirectoryName(filepath)
            If folder <> "" Then Directory.CreateDirectory(folder)
            doc.Save(filepath)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            doc.Dispose()
        End Sub
    End Class

    Public Class PDFPage
        Private page As XPage
        Private xcanvas As PDFGraphics

        Friend Sub New(ByVal p As XPage)
            page = p
        End Sub

        Public Property Size As PDFPageSize
            Get
                ' The getter gives A4 whatever was set, and the setter ignores its value and
                ' always sets A4. The library offers other page sizes; this stub has only the one.
                Return PDFPageSize.A4
            End Get
            Set(ByVal value As PDFPageSize)
                page.Size = PdfSharp.PageSize.A4
            End Set
        End Property

        ''' <summary>Points, origin top left, y downwards.</summary>
        Public ReadOnly Property Canvas As PDFGraphics
            Get
                If xcanvas Is Nothing Then xcanvas = New PDFGraphics(XGraphics.FromPdfPage(page))
                Return xcanvas
            End Get
        End Property

        Friend Sub finish()
            If xcanvas IsNot Nothing Then xcanvas.xg.Dispose()
            xcanvas = Nothing
        End Sub
    End Class

    Public Class PDFGraphics
        Friend xg As XGraphics

        Friend Sub New(ByVal g As XGraphics)
            xg = g
        End Sub

        ''' <summary>y is the baseline. Pen and angle are not used (the program passes Nothing and 0).</summary>
        Public Sub DrawText(ByVal text As String, ByVal font As Graphics.Fonts.PDFFontBase, ByVal pen As Graphics.PDFPen, ByVal brush As Graphics.PDFBrush, ByVal x As Double, ByVal y As Double, ByVal angle As Double, ByVal align As Graphics.PDFTextAlign)
            If align = Graphics.PDFTextAlign.BaseLineRight Then x -= font.MeasureString(text)
            For Each part As KeyValuePair(Of String, XFont) In font.parts(text)
                xg.DrawString(part.Key, part.Value, brush.xbrush, x, y, XStringFormats.BaseLineLeft)
                x += xg.MeasureString(part.Key, part.Value).Width
            Next
        End Sub

        Public Sub DrawLine(ByVal pen As Graphics.PDFPen, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double)
            xg.DrawLine(pen.xpen, x1, y1, x2, y2)
        End Sub

        ''' <summary>With PDFKeepAspectRatio.Width the height follows from the width.</summary>
        Public Sub DrawImage(ByVal image As Graphics.PDFImage, ByVal x As Double, ByVal y As Double, ByVal width As Double, ByVal height As Double, ByVal angle As Double, ByVal keepratio As Graphics.Shapes.PDFKeepAspectRatio, ByVal mirroring As Graphics.PDFContentMirroring)
            ' Angle and mirroring are never applied, so an image that the library would rotate
            ' comes out upright here.
            If keepratio = Graphics.Shapes.PDFKeepAspectRatio.Width Then height = width * image.ximage.PixelHeight / image.ximage.PixelWidth
            xg.DrawImage(image.ximage, x, y, width, height)
        End Sub
    End Class

    Public NotInheritable Class Graphics
        Public Shared Function FromImage(ByVal image As System.Drawing.Image) As System.Drawing.Graphics
            Return System.Drawing.Graphics.FromImage(image)
        End Function

        Public Shared Widening Operator CType(ByVal g As System.Drawing.Graphics) As Graphics
            Return New Graphics
        End Operator

        Public Enum PDFTextAlign
            BaseLineLeft
            BaseLineRight
        End Enum

        Public Enum PDFContentMirroring
            None
        End Enum

        Public Class PDFRgbColor
            Friend xcolor As XColor
            Public Sub New(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer)
                xcolor = XColor.FromArgb(r, g, b)
            End Sub
        End Class

        Public Class PDFBrush
            Friend xbrush As XSolidBrush
            Public Sub New(ByVal colour As PDFRgbColor)
                xbrush = New XSolidBrush(colour.xcolor)
            End Sub
        End Class

        Public Class PDFPen
            Friend xpen As XPen
            Public Sub New(ByVal colour As PDFRgbColor, ByVal width As Double)
                xpen = New XPen(colour.xcolor, width)
            End Sub
        End Class

        Public Class PDFImage
            Friend ximage As XImage
            Public Sub New(ByVal bitmap As System.Drawing.Bitmap)
                Dim stream As New MemoryStream
                bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                stream.Position = 0
                ximage = XImage.FromStream(stream)
            End Sub
        End Class

        Public NotInheritable Class Shapes
            Public Enum PDFKeepAspectRatio
                Width
            End Enum
        End Class

        Public NotInheritable Class Fonts

            Public Enum PDFFontFace
                Times
                Courier
            End Enum

            Public Enum CJKFontFace
                Ming_Light
                HMSong
                Song_Light
            End Enum

            ''' <summary>Common base of PDFFont and CJKFont. Text is drawn in runs: Chinese and Japanese
            ''' characters in the CJK face (when the font has one), everything else in the main face.</summary>
            Public MustInherit Class PDFFontBase
                Public Bold As Boolean
                Protected family As String
                Protected cjkfamily As String
                Protected size As Double
                Private Shared measurer As XGraphics

                Friend Function parts(ByVal text As String) As List(Of KeyValuePair(Of String, XFont))
                    fontresolver.register()
                    Dim style As XFontStyleEx = If(Bold, XFontStyleEx.Bold, XFontStyleEx.Regular)
                    Dim main As New XFont(family, size, style, XPdfFontOptions.UnicodeDefault)
                    Dim cjk As XFont = Nothing
                    Dim list As New List(Of KeyValuePair(Of String, XFont))
                    Dim run As String = ""
                    Dim runcjk As Boolean = False
                    For Each c As Char In If(text, "")
                        Dim iscjk As Boolean = cjkfamily <> "" AndAlso AscW(c) >= &H2E80 AndAlso AscW(c) <= &HFFEF
                        If iscjk <> runcjk And run <> "" Then
                            list.Add(New KeyValuePair(Of String, XFont)(run, If(runcjk, cjk, main)))
                            run = ""
                        End If
                        If iscjk And cjk Is Nothing Then cjk = New XFont(cjkfamily, size, style, XPdfFontOptions.UnicodeDefault)
                        runcjk = iscjk
                        run &= c
                    Next
                    If run <> "" Then list.Add(New KeyValuePair(Of String, XFont)(run, If(runcjk, cjk, main)))
                    Return list
                End Function

                ''' <summary>Width in points.</summary>
                Public Function MeasureString(ByVal text As String) As Double
                    MeasureString = 0
                    If measurer Is Nothing Then measurer = XGraphics.CreateMeasureContext(New XSize(595, 842), XGraphicsUnit.Point, XPageDirection.Downwards)
                    For Each part As KeyValuePair(Of String, XFont) In parts(text)
                        MeasureString += measurer.MeasureString(part.Key, part.Value).Width
                    Next
                End Function
            End Class

            Public Class PDFFont
                Inherits PDFFontBase
                Public Sub New(ByVal face As PDFFontFace, ByVal fontsize As Double)
                    family = face.ToString()
                    size = fontsize
                End Sub
            End Class

            ''' <summary>Ming_Light (Chinese, Japanese) draws CJK characters in the CJK face; HMSong and
            ''' Song_Light (Russian) are the serif face, which has Cyrillic.</summary>
            Public Class CJKFont
                Inherits PDFFontBase
                Public Sub New(ByVal face As CJKFontFace, ByVal fontsize As Double)
                    family = "Times"
                    If face = CJKFontFace.Ming_Light Then cjkfamily = "CJK"
                    size = fontsize
                End Sub
            End Class

            ''' <summary>Maps the faces to TrueType files on disk: Times to Liberation Serif (or DejaVu Serif),
            ''' Courier to Liberation Mono (or DejaVu Sans Mono), CJK to Droid Sans Fallback (or the serif).</summary>
            Private Class fontresolver
                Implements IFontResolver
                Private Shared files As New Dictionary(Of String, String)

                Friend Shared Sub register()
                    If GlobalFontSettings.FontResolver Is Nothing Then GlobalFontSettings.FontResolver = New fontresolver
                End Sub

                Private Shared Function find(ByVal ParamArray names() As String) As String
                    For Each name As String In names
                        If Not files.ContainsKey(name) Then
                            files(name) = ""
                            For Each root As String In {"/usr/share/fonts", "/usr/local/share/fonts", Environment.GetFolderPath(Environment.SpecialFolder.Fonts)}
                                If root <> "" AndAlso Directory.Exists(root) Then
                                    Dim found() As String = Directory.GetFiles(root, name, SearchOption.AllDirectories)
                                    If found.Length > 0 Then files(name) = found(0) : Exit For
                                End If
                            Next
                        End If
                        If files(name) <> "" Then Return files(name)
                    Next
                    Return ""
                End Function

                Public Function ResolveTypeface(ByVal familyName As String, ByVal isBold As Boolean, ByVal isItalic As Boolean) As FontResolverInfo Implements IFontResolver.ResolveTypeface
                    Dim file As String
                    If familyName = "Courier" Then
                        file = If(isBold, find("LiberationMono-Bold.ttf", "DejaVuSansMono-Bold.ttf"), find("LiberationMono-Regular.ttf", "DejaVuSansMono.ttf"))
                    ElseIf familyName = "CJK" AndAlso find("DroidSansFallbackFull.ttf", "DroidSansFallback.ttf") <> "" Then
                        Return New FontResolverInfo(find("DroidSansFallbackFull.ttf", "DroidSansFallback.ttf"), isBold, False)
                    Else
                        file = If(isBold, find("LiberationSerif-Bold.ttf", "DejaVuSerif-Bold.ttf"), find("LiberationSerif-Regular.ttf", "DejaVuSerif.ttf"))
                    End If
                    Return New FontResolverInfo(file)
                End Function

                Public Function GetFont(ByVal faceName As String) As Byte() Implements IFontResolver.GetFont
                    Return File.ReadAllBytes(faceName)
                End Function
            End Class
        End Class
    End Class

    Namespace Security

        Public Enum EncryptionAlgorithm
            RC4
        End Enum

        Public Enum EncryptionKeySize
            _128bit
        End Enum

        ''' <summary>RC4 with a 128-bit key (PDF revision 3). AllowAccessibilityExtractContent has no
        ''' PDFsharp flag: readers report it allowed, as the program sets it.</summary>
        Public Class PDFSecurityManager
            Public EncryptionAlgorithm As EncryptionAlgorithm
            Public KeySize As EncryptionKeySize
            Public UserPassword As Byte() = {}
            Public OwnerPassword As Byte() = {}
            Public AllowPrint As Boolean = True
            Public FullQualityPrint As Boolean = True
            Public AllowModifyDocument As Boolean = True
            Public AllowExtractContent As Boolean = True
            Public AllowInteractiveEdit As Boolean = True
            Public AllowFormsFill As Boolean = True
            Public AllowAccessibilityExtractContent As Boolean = True
            Public AllowAssembleDocument As Boolean = True

            Friend Sub apply(ByVal doc As XDocument)
                Dim settings As PdfSharp.Pdf.Security.PdfSecuritySettings = doc.SecuritySettings
                settings.UserPassword = System.Text.Encoding.ASCII.GetString(UserPassword)
                settings.OwnerPassword = System.Text.Encoding.ASCII.GetString(OwnerPassword)
                ' EncryptionAlgorithm and KeySize are never read: every protected document gets
                ' 128-bit RC4, whatever those fields hold, where the library uses them to choose
                ' the scheme.
                doc.SecurityHandler.SetEncryptionToV2With128Bits()
                settings.PermitPrint = AllowPrint
                settings.PermitFullQualityPrint = FullQualityPrint
                settings.PermitModifyDocument = AllowModifyDocument
                settings.PermitExtractContent = AllowExtractContent
                settings.PermitAnnotations = AllowInteractiveEdit
                settings.PermitFormsFill = AllowFormsFill
                settings.PermitAssembleDocument = AllowAssembleDocument
            End Sub
        End Class

    End Namespace

End Namespace
