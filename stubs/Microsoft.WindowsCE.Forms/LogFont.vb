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
        DontCare = 0
        Thin = 100
        ExtraLight = 200
        Light = 300
        Normal = 400
        Regular = 400
        Medium = 500
        SemiBold = 600
        Bold = 700
        ExtraBold = 800
        Heavy = 900
    End Enum
    Public Enum LogFontQuality
        [Default] = 0
        Draft = 1
        Proof = 2
        NonAntiAliased = 3
        AntiAliased = 4
        ClearType = 5
    End Enum
    Public Enum LogFontCharSet
        ANSI = 0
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
