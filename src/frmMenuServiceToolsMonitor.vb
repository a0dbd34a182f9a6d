''' <summary>
''' Service tools › Polariser alignment (mode 0), Pot alignment (mode 1) or Motor exercise (mode 2):
''' starts the thread, shows its live values every half second, and stops the thread on closing.
''' </summary>
Public Class frmMenuServiceToolsMonitor
    Inherits frm_UIMenuTemplate

    Public mode As Integer
    Private polalign As classThreadPolAlign
    Private potalign As classThreadPotAlign
    Private exercise As classThreadExercise
    Private WithEvents timerValues As New System.Windows.Forms.Timer
    ''' <summary>Status texts of the pot alignment and exercise threads (idle, reading, quiting, finished).</summary>
    Private Shared ReadOnly otherstatus() As Integer = {260, 261, 265, 264}

    Protected Overrides Sub SetupMenuItems(ByVal init As Boolean)
        If init Then
            If mode = 0 Then
                polalign = New classThreadPolAlign
                polalign.start()
            ElseIf mode = 1 Then
                potalign = New classThreadPotAlign
                potalign.start()
            Else
                exercise = New classThreadExercise
                exercise.start()
            End If
            timerValues.Interval = 500
            timerValues.Enabled = True
        End If
        menus.title = lang.names(806 + mode)
        ' values(0) is the status as its text (values 260 idle, 261 reading, 262 homing, 263
        ' querying, 264 finished, 265 stopping).
        Dim values() As Integer
        If mode = 0 Then
            values = New Integer() {260 + polalign.status, polalign.steps, polalign.pmtset, polalign.resistor, polalign.pot0, polalign.signal}
        ElseIf mode = 1 Then
            values = New Integer() {otherstatus(potalign.status), potalign.potvalue}
        Else
            values = New Integer() {otherstatus(exercise.status), exercise.stepvalue, exercise.numberofcycles}
        End If
        ' Row captions: names 842 status, then 843-847 (polariser), 848 (pot) or 849 and 809 (exercise).
        Dim captions() As Integer = {842, 843, 844, 845, 846, 847}
        If mode = 1 Then captions = New Integer() {842, 848}
        If mode = 2 Then captions = New Integer() {842, 849, 809}
        For i As Integer = 0 To values.Length - 1
            menus.item(i).setup(lang.names(captions(i)), classmenu.menuflags.value, If(i = 0, lang.values(values(0)), values(i).ToString), 0)
        Next
        menus.count = values.Length
        globalheadericon = globalicons.settings
    End Sub

    Private Sub timerValues_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerValues.Tick
        SetupMenuItems(False)
        RedrawMenu()
    End Sub

    Private Sub frmMenuServiceToolsMonitor_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        timerValues.Enabled = False
        If polalign IsNot Nothing Then polalign.finish = True
        If potalign IsNot Nothing Then potalign.finish = True
        If exercise IsNot Nothing Then exercise.finish = True
        polalign = Nothing
        potalign = Nothing
        exercise = Nothing
    End Sub

End Class
