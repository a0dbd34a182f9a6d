' Shows a paged, category-filtered list of method names as drawn picture-box buttons, and
' highlights the method that is current in methods. Four filter buttons change which categories
' are shown. A short press toggles one category. Holding a button until timerKeyheld fires shows
' only that category, or brings back all four. Each filter change rebuilds availablemethodnames
' from the fixed tables, resets alist.topitem to 0, and redraws the arrows, scroll bar and list in
' that order. The arrows move alist.topitem by five, and releasing the quit button closes the form
' with DialogResult.OK.
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class frmMethodSelectionB

    ''' <summary>
    ''' Holds eleven bitmaps, but drawmethodlist only fills indexes 0 to 9, one for each list
    ''' picture box.
    ''' </summary>
    Dim bmListItems(10) As Bitmap
    Dim bmFilter(4) As Bitmap
    ''' <summary>
    ''' Gets redrawn in place for both the up and down states of the quit button, then assigned
    ''' again to picQuit.
    ''' </summary>
    Dim bmquit As New Bitmap(420, 76)
    Dim bmleft As Bitmap
    Dim bmright As Bitmap
    Dim bmscrollbar As Bitmap
    ''' <summary>
    ''' Holds "filter" plus the pressed filter index while a press is pending. It is cleared to ""
    ''' by the tick handler, so the mouse-up handler can tell a short press from a long one.
    ''' </summary>
    Dim keyheld As String
    Private WithEvents timerUpdateHeader As New Timer

    'method related items 

    Dim methodnames() As String = {"normal", "zero", "span", "robinsons apple", _
                                    "pepsi max", "tango orange", "7 up", "drench orange", _
                                    "robinsons black", "mountain dew", "pepsi regular", _
                                    "tango lemon", "diet 7up", "pepsi cherry", "soltero 55", _
                                    "tango cherry"}
    ''' <summary>
    ''' Runs parallel to methodnames by index. Each value 0 to 3 indexes catagoriesnames,
    ''' catagoriescolours and filterselected. With the values shown, the categories hold 4, 3, 5 and
    ''' 4 methods.
    ''' </summary>
    Dim methodcatagories() As Integer = {1, 2, 0, 3, _
                                         3, 1, 2, 2, _
                                         0, 0, 2, 1, _
                                         2, 0, 3, 3}

    ''' <summary>
    ''' Filled by availablemethods and ended by an "" entry, so at most 50 names fit before that
    ''' terminator.
    ''' </summary>
    Dim availablemethodnames(50) As String
    Dim availablemethodcatagories(50) As Integer

    'filter
    Dim catagoriesnames() As String = {"normal", "production", "trial run", "test only"}
    Dim catagoriescolours() As Integer = {BUTTONCOLOUR_BLUE, BUTTONCOLOUR_GREEN, BUTTONCOLOUR_ORANGE, BUTTONCOLOUR_RED}
    ''' <summary>
    ''' All four categories start selected, so on load the list shows all 16 methods in their table
    ''' order.
    ''' </summary>
    Dim filterselected() As Boolean = {True, True, True, True}

    Dim selectedmethod As String

    ''' <summary>
    ''' Load and the quit button's mouse events are wired here with AddHandler. The other handlers
    ''' use Handles clauses.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        AddHandler MyBase.Load, AddressOf frmMethodSelectionB_Load
        AddHandler picQuit.MouseUp, AddressOf picQuit_MouseUp
        AddHandler picQuit.MouseDown, AddressOf picQuit_MouseDown
    End Sub

    ''' <summary>
    ''' Copies every method whose category filter is on into the available arrays, keeping
    ''' methodnames order. Each method matches at most one of the four tests, so it is added no more
    ''' than once.
    ''' </summary>
    Private Sub availablemethods()
        Dim pos As Integer
        Dim idx As Integer
        pos = 0
        For idx = 0 To methodnames.Count - 1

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
        ' Marks the end of the list. Entries past this point may still hold names from an earlier,
        ' longer list, and they are ignored.
        availablemethodnames(pos) = ""
    End Sub
    ''' <summary>
    ''' Counts entries up to the "" terminator. Every path that changes filterselected runs
    ''' availablemethods before this, so each listed entry has a selected category and adds exactly
    ''' one per pass. An empty list gives 0.
    ''' </summary>
    Private Function countavailablemethods() As Integer
        Dim foundmethods As Integer
        Dim idx As Integer

        foundmethods = 0
        idx = 0
        While availablemethodnames(foundmethods) <> ""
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
        End While
        Return foundmethods
    End Function
    Private Sub drawmethodlist()
        Dim x As Integer
        Dim lastitem As Integer

        ' lastitem is the last slot to draw, at most 9. For example, 16 methods with topitem 10
        ' draws slots 0 to 5.
        If countavailablemethods() - alist.topitem <= 10 Then
            lastitem = countavailablemethods() - alist.topitem - 1
        Else
            lastitem = 9
        End If
        For x = 0 To lastitem
            bmListItems(x) = New Bitmap(picList0.Width, picList0.Height)
            ' The last argument highlights the button whose name equals selectedmethod. The colour
            ' comes from that entry's category.
            drawmethodbutton(bmListItems(x), catagoriescolours(availablemethodcatagories(alist.topitem + x)), BUTTON_UP, availablemethodnames(alist.topitem + x), (availablemethodnames(alist.topitem + x) = selectedmethod))
            returnpicMenu(x).Image = bmListItems(x)
        Next

        Dim g As Graphics

        ' Blanks the slots past the end of the list. When the count is at or below topitem,
        ' lastitem is negative, so the first loop is skipped and all ten slots are cleared.
        For x = lastitem + 1 To 9
            returnpicMenu(x).Image = Nothing
            g = returnpicMenu(x).CreateGraphics
            g.Clear(mainbackcolour)
            g.Dispose()
        Next

    End Sub

    ''' <summary>
    ''' Maps a slot index to its picture box. Any index other than 0 to 8 returns picList9.
    ''' </summary>
    Private Function returnpicMenu(ByVal index As Integer) As PictureBox
        Select Case index
            Case 0
                Return picList0
            Case 1
                Return picList1
            Case 2
                Return picList2
            Case 3
                Return picList3
            Case 4
                Return picList4
            Case 5
                Return picList5
            Case 6
                Return picList6
            Case 7
                Return picList7
            Case 8
                Return picList8
            Case Else
                Return picList9

        End Select
    End Function

    ''' <summary>
    ''' Draws a 16x16 black box centred on the bitmap's width at y 42, a white inset one pixel
    ''' smaller, and a 10x10 black mark when selected. On a 100-pixel bitmap, these start at x 42,
    ''' 43 and 45.
    ''' </summary>
    Private Sub drawsmallcheckstatus(ByRef g As Graphics, ByRef bm As Bitmap, ByVal selected As Boolean)
        g.FillRectangle(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 8), 42, 16, 16))
        g.FillRectangle(New SolidBrush(Color.White), New Rectangle(CInt(bm.Width / 2 - 7), 43, 14, 14))
        If selected = True Then
            g.FillRectangle(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 5), 45, 10, 10))
        End If
    End Sub
    Private Sub drawsmallradiostatus(ByRef g As Graphics, ByRef bm As Bitmap, ByVal selected As Boolean)
        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 8), 42, 16, 16))
        g.FillEllipse(New SolidBrush(Color.White), New Rectangle(CInt(bm.Width / 2 - 7), 43, 14, 14))
        If selected = True Then
            g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 5), 45, 10, 10))
        End If
    End Sub
    ''' <summary>
    ''' The 18, 16 and 10 pixel circles share a centre one pixel right of the middle, at y 53.
    ''' </summary>
    Private Sub drawmediumradiostatus(ByRef g As Graphics, ByRef bm As Bitmap, ByVal selected As Boolean)
        g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 8), 44, 18, 18))
        g.FillEllipse(New SolidBrush(Color.White), New Rectangle(CInt(bm.Width / 2 - 7), 45, 16, 16))
        If selected = True Then
            g.FillEllipse(New SolidBrush(Color.Black), New Rectangle(CInt(bm.Width / 2 - 4), 48, 10, 10))
        End If
    End Sub
    ''' <summary>
    ''' Draws a ring at a fixed spot centred near (35.5, 35.5), filled when selected.
    ''' </summary>
    Private Sub drawmethodstatus(ByRef bm As Bitmap, ByVal selected As Boolean)
        Dim gr As Graphics = Graphics.FromImage(bm)
        gr.FillEllipse(New SolidBrush(Color.Black), New Rectangle(18, 18, 35, 35))
        gr.FillEllipse(New SolidBrush(Color.White), New Rectangle(20, 20, 31, 31))
        If selected = True Then
            gr.FillEllipse(New SolidBrush(Color.Black), New Rectangle(26, 26, 19, 19))
        End If
    End Sub
    ''' <summary>
    ''' The filter index comes from the picture box's Tag, which must convert to 0 to 3. Starting
    ''' timerKeyheld begins long-press detection.
    ''' </summary>
    Private Sub picButFilterMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButFilter1.MouseDown, picButFilter3.MouseDown, _
                                                                                                                      picButFilter0.MouseDown, picButFilter2.MouseDown
        Dim tempobj As PictureBox = CType(sender, PictureBox)
        Dim index As Integer
        index = CInt(tempobj.Tag)
        keyheld = "filter" & index.ToString
        timerKeyheld.Enabled = True
        drawfilterbutton(index, catagoriescolours(index), BUTTON_DOWN, filterselected(index))
        returnpicButFilter(index).Image = bmFilter(index)
    End Sub
    Private Sub picButFilterMouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButFilter1.MouseUp, picButFilter3.MouseUp, _
                                                                                    picButFilter0.MouseUp, picButFilter2.MouseUp
        Dim tempobj As PictureBox = CType(sender, PictureBox)
        Dim index As Integer
        index = CInt(tempobj.Tag)
        timerKeyheld.Enabled = False
        ' A non-empty keyheld means the timer has not fired, so this was a short press and one
        ' category is toggled. After a long press, the tick handler has already applied the change
        ' and cleared keyheld.
        If keyheld <> "" Then
            ' Xor True flips the flag.
            filterselected(index) = filterselected(index) Xor True

            ' Goes back to the first page, because the old position may be past the end of the
            ' new, shorter list.
            alist.topitem = 0
            availablemethods()
            drawleftbutton(BUTTON_UP)
            drawrightbutton(BUTTON_UP)
            drawScrollBar()
            drawmethodlist()
        End If

        drawfilterbutton(index, catagoriescolours(index), BUTTON_UP, filterselected(index))
        returnpicButFilter(index).Image = bmFilter(index)

    End Sub
    ''' <summary>
    ''' Any index other than 0 to 2 returns picButFilter3.
    ''' </summary>
    Private Function returnpicButFilter(ByVal index As Integer) As PictureBox
        Select Case index
            Case 0
                Return picButFilter0
            Case 1
                Return picButFilter1
            Case 2
                Return picButFilter2
            Case Else
                Return picButFilter3

        End Select
    End Function
    ''' <summary>
    ''' Disables itself first, so each press fires at most once.
    ''' </summary>
    Private Sub timerKeyheld_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerKeyheld.Tick
        timerKeyheld.Enabled = False
        If keyheld.Substring(0, 6) = "filter" Then
            Dim index As Integer
            ' keyheld.Substring(6) is the index digit, because mouse-down sets keyheld to "filter"
            ' plus the index.
            index = Convert.ToInt16(keyheld.Substring(6))
            Dim cnt As Integer
            Dim x As Integer
            cnt = 0
            For x = 0 To 3
                If filterselected(x) = True Then
                    cnt = cnt + 1
                End If
            Next
            Dim y As Integer
            ' Holding the only selected category turns all four back on. Any other hold leaves
            ' just that category selected. For example, with all selected, holding 2 leaves only
            ' 2, and holding 2 again restores all.
            If cnt = 1 And filterselected(index) = True Then
                For y = 0 To 3
                    filterselected(y) = True
                Next
            Else
                For y = 0 To 3
                    filterselected(y) = False
                Next
                filterselected(index) = True
            End If
            For x = 0 To 3
                drawfilterbutton(x, catagoriescolours(x), BUTTON_UP, filterselected(x))
                returnpicButFilter(x).Image = bmFilter(x)
            Next
            ' Draws the held button pressed again, because the mouse is still down. Refresh then
            ' repaints the buttons at once, while this handler is still running.
            drawfilterbutton(index, catagoriescolours(index), BUTTON_DOWN, filterselected(index))
            returnpicButFilter(index).Image = bmFilter(index)
            For x = 0 To 3
                returnpicButFilter(x).Refresh()
            Next
            alist.topitem = 0
            availablemethods()
            drawleftbutton(BUTTON_UP)
            drawrightbutton(BUTTON_UP)
            drawScrollBar()
            drawmethodlist()
        End If
        ' Clearing keyheld stops the following mouse-up from toggling the category again.
        keyheld = ""

    End Sub
    ''' <summary>
    ''' Moves forward one five-item column. The right arrow's disabled state is not worked out again
    ''' until mouse-up redraws it with the new topitem. Moving forward always re-enables the left
    ''' arrow.
    ''' </summary>
    Private Sub picButRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButRight.MouseDown
        If picButRight.Tag.ToString <> "disabled" Then
            drawrightbutton(BUTTON_DOWN)
            alist.topitem = alist.topitem + 5
            drawleftbutton(BUTTON_UP)
            drawScrollBar()
            drawmethodlist()
        End If
    End Sub
    ''' <summary>
    ''' Redraws the right arrow. drawrightbutton disables it if the new topitem now shows the last
    ''' item.
    ''' </summary>
    Private Sub picButRight_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButRight.MouseUp

        drawrightbutton(BUTTON_UP)

    End Sub
    ''' <summary>
    ''' Moves back one column and redraws the right arrow, because it may have been disabled at the
    ''' end of the list.
    ''' </summary>
    Private Sub picButLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButLeft.MouseDown
        If picButLeft.Tag.ToString <> "disabled" Then
            drawleftbutton(BUTTON_DOWN)
            alist.topitem = alist.topitem - 5
            drawrightbutton(BUTTON_UP)
            drawScrollBar()
            drawmethodlist()
        End If
    End Sub
    Private Sub picButLeft_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picButLeft.MouseUp
        drawleftbutton(BUTTON_UP)
    End Sub
    Private Sub drawScrollBar()

        Dim g As Graphics
        Dim columns As Integer
        Dim slots As Integer
        g = Graphics.FromImage(bmscrollbar)
        g.Clear(mainbackcolour)

        ' Counts 5-item columns, rounded up, and never fewer than one 10-item page. For example,
        ' 16 methods gives columns = 4, so slots = 20.
        columns = countavailablemethods() \ 5
        If countavailablemethods() Mod 5 > 0 Then
            columns = columns + 1
        End If
        If columns < 2 Then
            columns = 2
        End If
        slots = columns * 5

        ' The dark track runs from y 8 and is 17 pixels shorter than the picture box. The thumb is
        ' then painted over it in the background colour.
        g.FillRectangle(New SolidBrush(Color.FromArgb(10, 10, 64)), 0, 8, picScrollbar.Width - 1, picScrollbar.Height - 1 - 16)

        ' The thumb starts at topitem / slots and covers 10 / slots of the width. With slots = 20
        ' and topitem 5 on a 256 px bar, it starts at 64 and is 128 wide.
        g.FillRectangle(New SolidBrush(mainbackcolour), CInt(alist.topitem / slots * picScrollbar.Width), 8, CInt((alist.topitem + 10) / slots * picScrollbar.Width - alist.topitem / slots * picScrollbar.Width), picScrollbar.Height - 1 - 16)
        g.DrawRectangle(New Pen(Color.Black), CInt(alist.topitem / slots * picScrollbar.Width), 8, CInt((alist.topitem + 10) / slots * picScrollbar.Width - alist.topitem / slots * picScrollbar.Width), picScrollbar.Height - 1 - 16)

        g.DrawRectangle(New Pen(Color.Black), 0, 8, picScrollbar.Width - 1, picScrollbar.Height - 1 - 16)

        picScrollbar.Image = bmscrollbar
    End Sub

    ''' <summary>
    ''' Copies the shared headerbitmap into the header once a second, using the interval set in
    ''' Load.
    ''' </summary>
    Private Sub timerUpdateHeader_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timerUpdateHeader.Tick
        picHeader.Image = headerbitmap
    End Sub
    Private Sub frmMethodSelectionB_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Takes the current method's name so drawmethodlist can highlight its button.
        selectedmethod = methods.items(methods.selected).name
        alist.topitem = 0
        availablemethods()
        For x As Integer = 0 To 3
            drawfilterbutton(x, catagoriescolours(x), BUTTON_UP, filterselected(x))
            returnpicButFilter(x).Image = bmFilter(x)
        Next
        ' drawScrollBar draws into bmscrollbar, so the bitmap must exist before the call below. It
        ' is sized to the picture box only once, here.
        bmscrollbar = New Bitmap(picScrollbar.Width, picScrollbar.Height)
        drawleftbutton(BUTTON_UP)
        drawrightbutton(BUTTON_UP)
        drawScrollBar()
        drawmethodlist()
        drawiconbutton(bmquit, BUTTON_UP, lang.keyrefs(1), MENUICONS_REDQUIT, True, buttoncolouropt)
        picQuit.Image = bmquit
        timerUpdateHeader.Interval = 1000
        timerUpdateHeader.Enabled = True
    End Sub
    Private Sub picQuit_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        drawiconbutton(bmquit, BUTTON_DOWN, lang.keyrefs(1), MENUICONS_REDQUIT, True, buttoncolouropt)
        picQuit.Image = bmquit
    End Sub
    Private Sub picQuit_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Stops the header timer before closing. Setting DialogResult closes a form shown with
        ' ShowDialog.
        timerUpdateHeader.Enabled = False
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
    ''' <summary>
    ''' The category name at the top of the button and its check box below (drawsmallcheckstatus).
    ''' </summary>
    Private Sub drawfilterbutton(ByVal index As Integer, ByVal colour As Integer, ByVal state As Integer, ByVal selected As Boolean)
        ' A new 100x76 bitmap is made on every call. Callers must assign bmFilter(index) to the
        ' picture box afterwards.
        bmFilter(index) = New Bitmap(100, 76)
        drawiconbutton(bmFilter(index), state, "", MENUICONS_NONE, True, colour)
        Dim g As Graphics = Graphics.FromImage(bmFilter(index))
        g.DrawString(catagoriesnames(index), ftsmallnarrowfont, sbenabledtext, New RectangleF(0, 12, 100, 28), New StringFormat() With {.Alignment = StringAlignment.Center})
        drawsmallcheckstatus(g, bmFilter(index), selected)
        g.Dispose()
    End Sub
    ''' <summary>
    ''' Disabled (Tag "disabled") when the view is at the first column or shows the last item.
    ''' </summary>
    Private Sub drawleftbutton(ByVal state As Integer)
        ' The left arrow is disabled only at topitem 0 or below. Its Tag "disabled" is what the
        ' mouse-down handler checks before moving.
        If alist.topitem <= 0 Then state = BUTTON_DISABLED
        picButLeft.Tag = If(state = BUTTON_DISABLED, "disabled", "")
        bmleft = New Bitmap(picButLeft.Width, picButLeft.Height)
        drawiconbutton(bmleft, state, "", MENUICONS_LEFT, True, buttoncolouropt)
        picButLeft.Image = bmleft
    End Sub
    Private Sub drawrightbutton(ByVal state As Integer)
        ' The right arrow is disabled once the ten visible slots reach the end of the list. With
        ' 16 methods, topitem 0 and 5 leave it enabled, and topitem 10 disables it.
        If alist.topitem + 10 >= countavailablemethods() Then state = BUTTON_DISABLED
        picButRight.Tag = If(state = BUTTON_DISABLED, "disabled", "")
        bmright = New Bitmap(picButRight.Width, picButRight.Height)
        drawiconbutton(bmright, state, "", MENUICONS_RIGHT, True, buttoncolouropt)
        picButRight.Image = bmright
    End Sub
End Class
