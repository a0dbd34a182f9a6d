' Groups public settings fields with an action result, and opens the default frm_UIAlphaEntryFull
' form modally.
Imports System.Math

Public Class classalphain
    Public title As String
    Public caption As String
    Public text As String
    Public maxtextlen As Integer
    Public Enum alphainaction As Byte
        quit = 0
        enter = 1
    End Enum
    ''' <summary>
    ''' Defaults to quit, the enum's zero value, until assigned.
    ''' </summary>
    Public action As alphainaction
    Public allowcase As Boolean
    Public lcase As Boolean
    Public note As String
    Public allowrfid As Boolean
    Public allownull As Boolean = False
    Public allowfilerestricted As Boolean = True
    Public loggedinrfid As Boolean
    Public Function showdialog() As System.Windows.Forms.DialogResult
        ' My.Forms supplies one shared default form instance, so every call reuses the same form
        ' object.
        Return My.Forms.frm_UIAlphaEntryFull.ShowDialog()
    End Function
End Class
