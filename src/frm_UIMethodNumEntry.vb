''' <summary>
''' Picks a method of alist by its number (when methods.selectmeth is set), on the numin keypad;
''' returns alist.curpos and alist.action as the list does.
''' </summary>
Public Class frm_UIMethodNumEntry
    Inherits frm_UINumericEntry

    Protected Overrides Sub startdialog()
        numin.title = alist.title
        numin.caption = lang.names(603)
        numin.note = ""
        numin.value = alist.curpos + 1
        numin.dform = 128
        numin.allowdecimal = False
        numin.allowexponent = False
        numin.allowpolarity = False
        numin.limited = True
        numin.min = 1
        numin.max = alist.items.Count
        numin.nonzero = False
        MyBase.startdialog()
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
        If Not Visible Then
            If numin.action = classnumin.actionresults.entered Then
                alist.choose(CInt(numin.value) - 1)
            Else
                alist.action = classalist.actionresult.quit
            End If
        End If
    End Sub
End Class
