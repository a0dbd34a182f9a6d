' Stand-in for O2S.Components.PDF4NET.
Namespace O2S.Components.PDF4NET
    Public Class PDFDocument
    End Class
    Public Class PDFPage
    End Class
End Namespace
Namespace O2S.Components.PDF4NET.Graphics
    Public Class PDFBrush
    End Class
    Public Class PDFPen
    End Class
End Namespace
Namespace O2S.Components.PDF4NET.Graphics.Fonts
End Namespace
Namespace O2S.Components.PDF4NET.Graphics.Shapes
End Namespace
