''' <summary>
''' The shared message box (globals.msgpopup) over frm_UIPopupMessage: a title, a message, an icon
''' and up to three option buttons. The answer is one bit per option (1, 2, 4), 32 for Quit or
''' Home, 64 for an RFID read, 128 for a stable temperature.
''' </summary>
Public Class classmsgpopup
    ''' <summary>Icons by name (rows of bm_msgboxicons).</summary>
    Public Enum icontype As Integer
        none = 0
        info = 3
        warning = 7
        [stop] = 9
    End Enum
    Public title As String = ""
    Public message As String = ""
    Public softCaptions(3) As String
    ''' <summary>The menuicons icon drawn on each option button (0 none).</summary>
    Public softIcons(3) As Integer
    Public icon As Integer
    Public exitonrfid As Boolean
    Public exitontick As Boolean
    Public result As Integer

    Public Sub New()
        setcaptions("")
    End Sub

    ''' <summary>
    ''' Shows the message; captions are the option buttons separated by commas ("Yes,No").
    ''' firstlevel is set by the start-up choices, the USB wait and the power-off question; the
    ''' popup looks the same for them.
    ''' </summary>
    Public Function showdialog(ByVal title As String, ByVal message As String, Optional ByVal captions As String = "", Optional ByVal icon As Integer = 0, Optional ByVal firstlevel As Boolean = False, Optional ByVal exitonrfid As Boolean = False, Optional ByVal exitontick As Boolean = False) As Integer
        Return showdialogicons(title, message, captions, icon, firstlevel, exitonrfid, exitontick)
    End Function

    ''' <summary>showdialog with a menu icon on each option button (25 tick, 26 cross).</summary>
    Public Function showdialogicons(ByVal title As String, ByVal message As String, Optional ByVal captions As String = "", Optional ByVal icon As Integer = 0, Optional ByVal firstlevel As Boolean = False, Optional ByVal exitonrfid As Boolean = False, Optional ByVal exitontick As Boolean = False, Optional ByVal i0 As Integer = 0, Optional ByVal i1 As Integer = 0, Optional ByVal i2 As Integer = 0, Optional ByVal i3 As Integer = 0) As Integer
        Me.title = title
        Me.message = message
        setcaptions(captions)
        softIcons = New Integer() {i0, i1, i2, i3}
        Me.icon = icon
        Me.exitonrfid = exitonrfid
        Me.exitontick = exitontick
        result = 0
        frm_UIPopupMessage.ShowDialog()
        Return result
    End Function

    ''' <summary>Splits the captions on commas into softCaptions(0-3).</summary>
    Public Sub setcaptions(ByVal captions As String)
        Dim s() As String = If(captions, "").Split(","c)
        For i As Integer = 0 To 3
            softCaptions(i) = If(i < s.Length, s(i).Trim, "")
        Next
    End Sub
End Class
