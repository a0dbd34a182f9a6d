''' <summary>
''' The pick list with alist's two extra buttons, optA and optB (e.g. New and Settings), above
''' Quit and Home. They return optA or optB; their key letters press them too.
''' </summary>
Public Class frm_UIListOptDialog
    Inherits frm_UIListDialog

    Protected WithEvents picOptA As New PictureBox
    Protected WithEvents picOptB As New PictureBox

    Public Sub New()
        ' Six rows end at y = 514 + 76 = 590. That leaves room for the option buttons at 612 to
        ' 688, above the separator.
        MyBase.New(6)
        picOptA.SetBounds(16, 612, 216, 76)
        picOptB.SetBounds(248, 612, 216, 76)
        Controls.AddRange(New Control() {picOptA, picOptB})
    End Sub

    Protected Overrides Sub startdialog()
        MyBase.startdialog()
        drawopt(0, BUTTON_UP)
        drawopt(1, BUTTON_UP)
    End Sub

    Private Sub drawopt(ByVal n As Integer, ByVal buttonstate As Integer)
        If n = 0 Then
            ' A disabled option is drawn as disabled, but its MouseUp still reaches alist.opt,
            ' which decides the result.
            drawiconbutton(picOptA, If(alist.optAenabled, buttonstate, BUTTON_DISABLED), alist.optAtext, alist.optAicon, True, buttoncolouropt)
        Else
            drawiconbutton(picOptB, If(alist.optBenabled, buttonstate, BUTTON_DISABLED), alist.optBtext, alist.optBicon, True, buttoncolouropt)
        End If
    End Sub

    Private Sub opt_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picOptA.MouseDown, picOptB.MouseDown
        drawopt(If(sender Is picOptA, 0, 1), BUTTON_DOWN)
    End Sub

    Private Sub opt_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picOptA.MouseUp, picOptB.MouseUp
        Dim n As Integer = If(sender Is picOptA, 0, 1)
        drawopt(n, BUTTON_UP)
        ' n is 0 for optA and 1 for optB. When alist.opt returns True, the dialog closes with OK.
        If alist.opt(n) Then DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Protected Overrides ReadOnly Property withoptions() As Boolean
        Get
            ' This tells alist.key that the list has the two option buttons.
            Return True
        End Get
    End Property
End Class
