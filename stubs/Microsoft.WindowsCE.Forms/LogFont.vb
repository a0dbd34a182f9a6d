' Stand-in for Microsoft.WindowsCE.Forms (Compact Framework): the LogFont data class and the enums
' that the program's CreateFont fills. Plain data with the Win32 values; no behaviour.
Namespace Microsoft.WindowsCE.Forms
    Public Class LogFont
        Public Height As Integer
        Public Width As Integer
        Public Escapement As Integer
        Public Orientation As Integer
        Public Weight As LogFontWeight
        Public Italic As Byte
        Public Underline As Byte
        Public StrikeOut As Byte
        Public CharSet As LogFontCharSet
        Public OutPrecision As LogFontPrecision
        Public ClipPrecision As LogFontClipPrecision
        Public Quality As LogFontQuality
        Public PitchAndFamily As LogFontPitchAndFamily
        Public FaceName As String
    End Class
    Public Enum LogFontWeight
        Normal = 400
        Regular = 400
        SemiBold = 600
        Bold = 700
    End Enum
    Public Enum LogFontQuality
        ClearType = 5
    End Enum
    Public Enum LogFontCharSet
        [Default] = 1
    End Enum
    Public Enum LogFontPrecision
        [Default] = 0
    End Enum
    Public Enum LogFontClipPrecision
        [Default] = 0
    End Enum
    Public Enum LogFontPitchAndFamily
        [Default] = 0
    End Enum
End Namespace
