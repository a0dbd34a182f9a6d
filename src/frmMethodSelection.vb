''' <summary>
''' Dialog that lists a fixed table of ten named methods in six rows, filtered by four category
''' toggle buttons, and marks the row whose name matches the method chosen when the form loaded.
''' Each filter change runs availablemethods to rebuild compacted, ""-terminated arrays of names and
''' categories, then drawmethodlist to repaint the rows from alist.topitem. A filter button reacts
''' to press length: mouse down arms timerKeyheld and records the button in keyheld. A release
''' before the tick toggles that one filter, while a tick switches to that filter alone, or back to
''' all four if it was already the only one. Releasing the quit button returns DialogResult.OK.
''' </summary>
Public Class frmMethodSelection

    ''' <summary>
    ''' Eight slots, but drawmethodlist fills only 0 to 5, one per visible row picture box.
    ''' </summary>
    Dim bmListItems(7) As Bitmap
    Dim bmFilter(4) As Bitmap
    Dim bmquit As Bitmap
    Dim bmup As Bitmap
    Dim bmdown As Bitmap
    Dim bmscrollbar As Bitmap
    ''' <summary>
    ''' Holds "filter" plus the pressed button's index while a press is pending, and "" once the
    ''' timer tick has handled it, which tells MouseUp not to toggle as well.
    ''' </summary>
    Dim keyheld As String

    ''' <summary>
    ''' Parallel to methodcatagories, whose values index catagoriesnames and filterselected.
    ''' </summary>
    Dim methodnames As String() = {"normal", "zero", "span", "robinsons apple", "pepsi max", "tango orange", "7 up", "drench orange", "robinsons black", "mountain dew"}
    Dim methodcatagories As Integer() = {2, 3, 3, 1, 0, 0, 0, 2, 3, 2}

    ''' <summary>
    ''' Eleven slots so that all ten methods plus the closing "" fit when every filter is on.
    ''' </summary>
    Dim availablemethodnames(10) As String
    Dim availablemethodcatagories(10) As Integer
    Dim catagoriesnames As String() = {"normal", "production", "trial run", "test only"}
    ''' <summary>
    ''' One flag per category, all on at start, so the full list shows first.
    ''' </summary>
    Dim filterselected As Boolean() = {True, True, True, True}
    Dim selectedmethod As String
    ''' <summary>
    ''' Copies each method whose category filter is on into the available arrays, keeping table
    ''' order, then writes "" after the last copy as the end marker. Each method has one category,
    ''' so at most one of the four tests matches per method. Example: with only filter 0 on, pepsi
    ''' max, tango orange and 7 up land in slots 0 to 2 and slot 3 gets "".
    ''' </summary>
    Private Sub availablemethods()
        Dim pos As Integer = 0
        For idx As Integer = 0 To methodnames.Count - 1
            If filterselected(0) = True Then
                If methodcatagories(idx) = 0 Then
                    availablemethodnames(pos) = methodnames(idx)
                    availablemethodcatagories(pos) = methodcatagories(idx)
                    pos = pos + 1
                End If
            End If
            If filterselected(1) = True Then
                If methodcatagories(idx) = 1 Then
                    availablemethodnames(pos) = methodnames(idx)
                    availablemethodcatagories(pos) = methodcatagories(idx)
                    pos = pos + 1
                End If
            End If
            If filterselected(2) = True Then
                If methodcatagories(idx) = 2 Then
                    availablemethodnames(pos) = methodnames(idx)
                    availablemethodcatagories(pos) = methodcatagories(idx)
                    pos = pos + 1
                End If
            End If
            If filterselected(3) = True Then
                If methodcatagories(idx) = 3 Then
                    availablemethodnames(pos) = methodnames(idx)
                    availablemethodcatagories(pos) = methodcatagories(idx)
                    pos = pos + 1
                End If
            End If
        Next
        ' Names from an earlier, longer build may remain past this slot; readers stop at this
        ' marker.
        availablemethodnames(pos) = ""
    End Sub
    ''' <summary>
    ''' Walks the available arrays up to the "" marker, counting entries whose category filter is
    ''' on. It must run after availablemethods with the same flags, so each entry counts once and
    ''' the loop reaches the marker. With no filters on, slot 0 is "" and the result is 0.
    ''' </summary>
    Private Function countavailablemethods() As Integer
        Dim foundmethods As Integer = 0
        Dim idx As Integer = 0
        Do While Not availablemethodnames(foundmethods) = ""
            If filterselected(0) = True Then
                If availablemethodcatagories(idx) = 0 Then
                    foundmethods = foundmethods + 1
                End If
            End If
            If filterselected(1) = True Then
                If availablemethodcatagories(idx) = 1 Then
                    foundmethods = foundmethods + 1
                End If
            End If
            If filterselected(2) = True Then
                If availablemethodcatagories(idx) = 2 Then
                    foundmethods = foundmethods + 1
                End If
            End If
            If filterselected(3) = True Then
                If availablemethodcatagories(idx) = 3 Then
                    foundmethods = foundmethods + 1
                End If
            End If
            idx = idx + 1
        Loop
        Return foundmethods
    End Function
    ''' <summary>
    ''' Shows at most six rows starting at alist.topitem and blanks rows with no method. Example:
    ''' three methods available gives lastitem 2, so rows 0 to 2 are drawn and 3 to 5 cleared; with
    ''' all filters off lastitem is -1 and all six are cleared.
    ''' </summary>
    Private Sub drawmethodlist()
        Dim lastitem As Integer
        If countavailablemethods() < 6 Then
            lastitem = countavailablemethods() - 1
        Else
            lastitem = 5
        End If
        For idx As Integer = 0 To lastitem
            bmListItems(idx) = New Bitmap(picList0.Width, picList0.Height)
            'drawmenuiconbutton( bm               As Bitmap   /      index          As Integer, categoryitem         As Integer,    image            As Integer,    menutext           As String,      menuitem          As Integer,    ftmenuvaluefont            As Font,     ltvalue             As Integer,        bmmethodstatus    As Bitmap)
            drawmenuiconbutton(bmListItems(idx), 0, availablemethodcatagories(alist.topitem + idx), BUTTON_UP, availablemethodnames(alist.topitem + idx), idx + 1, ftmenuvalue, 20, Nothing)
            ' The round mark is filled only on the row whose name equals selectedmethod.
            drawmethodstatus(bmListItems(idx), availablemethodnames(alist.topitem + idx) = selectedmethod)
            returnpicMenu(idx).Image = bmListItems(idx)
        Next
        For idx As Integer = lastitem + 1 To 5
            ' Empty rows lose their image and are painted black straight onto the control rather
            ' than into a bitmap.
            returnpicMenu(idx).Image = Nothing
            Dim g As Graphics = returnpicMenu(idx).CreateGraphics
            g.Clear(Color.Black)
            g.Dispose()
        Next
    End Sub
    ''' <summary>
    ''' Maps a row index to its picture box; any index outside 0 to 4 gives picList5.
    ''' </summary>
    Private Function returnpicMenu(index As Integer) As PictureBox
        Select Case index
            Case 0
                Return Me.picList0
            Case 1
                Return Me.picList1
            Case 2
                Return Me.picList2
            Case 3
                Return Me.picList3
            Case 4
                Return Me.picList4
            Case Else
                Return Me.picList5
        End Select
    End Function
    ''' <summary>
    ''' Draws a check box centred across the bitmap: a 16-pixel black square, a 14-pixel white
    ''' inside, and a 10-pixel black fill when selected. On the 100-pixel filter bitmap the square
    ''' starts at x 42.
    ''' </summary>
    Private Sub drawfilterstatus(ByRef g As Graphics, ByRef bm As Bitmap, ByVal selected As Boolean)
        g.FillRectangle(New SolidBrush(Color.Black), New Rectangle(bm.Width / 2 - 8, 42, 16, 16))
        g.FillRectangle(New SolidBrush(Color.White), New Rectangle(bm.Width / 2 - 7, 43, 14, 14))
        If selected Then
            g.FillRectangle(New SolidBrush(Color.Black), New Rectangle(bm.Width / 2 - 5, 45, 10, 10))
        End If
    End Sub
    ''' <summary>
    ''' Draws a radio-style mark at the row's left: a black ring 35 pixels wide with a white centre,
    ''' plus a 19-pixel black dot when selected.
    ''' </summary>
    Private Sub drawmethodstatus(ByRef bm As Bitmap, ByVal selected As Boolean)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(18, 18, 35, 35))
        g.FillEllipse(New SolidBrush(Color.White), New Rectangle(20, 20, 31, 31))
        If selected Then
            g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(26, 26, 19, 19))
        End If
    End Sub
    ''' <summary>
    ''' The picture box Tag holds the filter index. Starts the long-press timer and shows the button
    ''' pressed without changing the filter yet.
    ''' </summary>
    Private Sub picButFilterMouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButFilter0.MouseDown, picButFilter1.MouseDown, picButFilter2.MouseDown, picButFilter3.MouseDown
        Dim pb As PictureBox = CType(sender, PictureBox)
        Dim buttonreference As Integer
        buttonreference = CInt(pb.Tag)
        keyheld = "filter" & buttonreference.ToString
        timerKeyheld.Enabled = True
        drawfilterbutton(buttonreference, buttonreference, BUTTON_DOWN, filterselected(buttonreference))
        returnpicButFilter(buttonreference).Image = bmFilter(buttonreference)
    End Sub
    Private Sub picButFilterMouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButFilter0.MouseUp, picButFilter1.MouseUp, picButFilter2.MouseUp, picButFilter3.MouseUp
        Dim pb As PictureBox = CType(sender, PictureBox)
        Dim buttonreference As Integer
        buttonreference = CInt(pb.Tag)
        timerKeyheld.Enabled = False
        ' keyheld is still set only if the timer has not fired, meaning a short press; then just
        ' this filter is toggled and the list rebuilt.
        If keyheld <> "" Then
            determinekeybeep()
            filterselected(buttonreference) = filterselected(buttonreference) Xor True
            availablemethods()
            drawmethodlist()
        End If
        ' Redrawn raised on both paths, so the pressed look always ends on release.
        drawfilterbutton(buttonreference, buttonreference, BUTTON_UP, filterselected(buttonreference))
        returnpicButFilter(buttonreference).Image = bmFilter(buttonreference)
    End Sub
    ''' <summary>
    ''' Maps a filter index to its button; any index outside 0 to 2 gives picButFilter3.
    ''' </summary>
    Private Function returnpicButFilter(index As Integer) As PictureBox
        Select Case index
            Case 0
                Return Me.picButFilter0
            Case 1
                Return Me.picButFilter1
            Case 2
                Return Me.picButFilter2
            Case Else
                Return Me.picButFilter3
        End Select
    End Function
    ''' <summary>
    ''' Fires while a filter button is still held; the timer is stopped at once so it acts one time
    ''' per press.
    ''' </summary>
    Private Sub timerKeyheld_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeyheld.Tick
        timerKeyheld.Enabled = False
        ' keyheld is only set to "filter" and one digit, so the index is the text after the first
        ' six characters.
        If keyheld.Substring(0, 6) = "filter" Then
            Dim buttonreference As Integer
            buttonreference = Convert.ToInt16(keyheld.Substring(6))
            Dim filterselectedcount As Integer = 0
            For idx As Integer = 0 To 3
                If filterselected(idx) = True Then
                    filterselectedcount = filterselectedcount + 1
                End If
            Next
            ' Long press switches between solo and all. Example: flags {T,F,F,F} with button 0
            ' held gives all four on; all on with button 2 held leaves only 2 on.
            If filterselectedcount = 1 And (filterselected(buttonreference) = True) Then
                For idx As Integer = 0 To 3
                    filterselected(idx) = True
                Next
            Else
                For idx As Integer = 0 To 3
                    filterselected(idx) = False
                Next
                filterselected(buttonreference) = True
            End If
            ' All buttons are redrawn raised with their new flags, then the held one again as
            ' pressed, since the mouse is still down.
            For idx As Integer = 0 To 3
                drawfilterbutton(idx, idx, BUTTON_UP, filterselected(idx))
                returnpicButFilter(idx).Image = bmFilter(idx)
            Next
            drawfilterbutton(buttonreference, buttonreference, BUTTON_DOWN, filterselected(buttonreference))
            returnpicButFilter(buttonreference).Image = bmFilter(buttonreference)
            ' Refresh forces the buttons to repaint now, before the list rebuild below.
            For idx As Integer = 0 To 3
                returnpicButFilter(idx).Refresh()
            Next
            availablemethods()
            drawmethodlist()
        End If
        ' Clearing keyheld makes the coming MouseUp skip its toggle.
        keyheld = ""
    End Sub
    ''' <summary>
    ''' selectedmethod takes the name of the method currently chosen in methods, so its row gets the
    ''' filled mark. The scroll position is reset and the arrays built before drawmethodlist, which
    ''' reads them.
    ''' </summary>
    Private Sub frmMethodSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        selectedmethod = methods.items(methods.selected).name
        alist.topitem = 0
        availablemethods()
        For idx As Integer = 0 To 3
            drawfilterbutton(idx, idx, BUTTON_UP, filterselected(idx))
            returnpicButFilter(idx).Image = bmFilter(idx)
        Next
        drawmethodlist()
        bmquit = New Bitmap(picMenuCaption.Width, picMenuCaption.Height)
        ' The caption is drawn as a button face carrying text from lang.dialogs; the quit button
        ' shows the red quit icon with no text.
        drawiconbutton(bmquit, BUTTON_UP, lang.dialogs(79), MENUICONS_NONE, True, buttoncolouropt)
        picMenuCaption.Image = bmquit
        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(bmquit, BUTTON_UP, "", MENUICONS_REDQUIT, True, buttoncolouropt)
        picQuit.Image = bmquit
    End Sub
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseDown
        bmquit = New Bitmap(picQuit.Width, picQuit.Height)
        drawiconbutton(bmquit, BUTTON_DOWN, "", MENUICONS_REDQUIT, True, buttoncolouropt)
        picQuit.Image = bmquit
    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picQuit.MouseUp
        ' Setting DialogResult closes a form shown with ShowDialog and reports OK to the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    ''' <summary>
    ''' The category name at the top of the button and its check box below (drawfilterstatus).
    ''' </summary>
    Private Sub drawfilterbutton(ByVal index As Integer, ByVal colour As Integer, ByVal state As Integer, ByVal selected As Boolean)
        ' A new 100 by 76 bitmap on each call; the filter index also serves as the colour
        ' argument. The name is drawn in the band from y 12 to 40, above the check box at y 42.
        bmFilter(index) = New Bitmap(100, 76)
        drawiconbutton(bmFilter(index), state, "", MENUICONS_NONE, True, colour)
        Dim g As Graphics = Graphics.FromImage(bmFilter(index))
        g.DrawString(catagoriesnames(index), ftsmallnarrowfont, sbenabledtext, New RectangleF(0, 12, 100, 28), New StringFormat() With {.Alignment = StringAlignment.Center})
        drawfilterstatus(g, bmFilter(index), selected)
        g.Dispose()
    End Sub
End Class
