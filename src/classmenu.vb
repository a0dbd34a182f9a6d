''' <summary>
''' The shared menu of the menu screens (globals.menus): its rows, the cursor and scrolling, the
''' last action, and the drawing of the rows with Quit and Home. The forms feed touches and keys
''' in and dispatch on action and item(curpos).name.
''' </summary>
Public Class classmenu
    Public Enum menuaction
        none
        quit
        selected
        left
        right
    End Enum
    Public Enum menuflags
        value = 1
        showoptions = 2
        disabled = 4
    End Enum
    Public Enum itemflags
        value = 1
        changevalueonly = 2
        editvalue = 4
    End Enum

    ''' <summary>
    ''' One row: name on the left, value on the right (flag 1), Left/Right arrows (flag 2), greyed
    ''' (flag 4).
    ''' </summary>
    Public Class classmenuitem
        Public name As String = ""
        Public flags As Integer
        Public value As String = ""
        Public icon As Integer
        Public Sub setup(ByVal name As String, ByVal flags As Integer, ByVal value As String, ByVal icon As Integer)
            Me.name = name
            Me.flags = flags
            Me.value = value
            Me.icon = icon
        End Sub
    End Class

    Public Const MAXITEMS As Integer = 20
    ''' <summary>Rows on one screen.</summary>
    Public Const VISIBLEROWS As Integer = 7
    ''' <summary>Width of the value area at the right of a row with arrows (Left half, Right half).</summary>
    Public Const VALUEAREAWIDTH As Integer = 230

    Public item(MAXITEMS - 1) As classmenuitem
    Public title As String = ""
    Public count As Integer
    Public curpos As Integer
    Public toppos As Integer
    Public action As menuaction
    ''' <summary>Set by Home or a held Quit: every menu level closes back to the measurement display.</summary>
    Public quittomeasurementdisplay As Boolean

    Public Sub New()
        For i As Integer = 0 To MAXITEMS - 1
            item(i) = New classmenuitem
        Next
    End Sub

    ''' <summary>
    ''' Loads title, count, row names and flags of preset menu index from the language data
    ''' (lang.menupreset: 0 title, 1 count, 2-11 names, 12 flags). init (on Load) also clears the
    ''' values and puts the cursor at the top; later calls (a dialog may have changed the language)
    ''' keep the values and the cursor.
    ''' </summary>
    Public Sub presetmenu(ByVal index As Integer, ByVal init As Boolean)
        Dim fields() As String = lang.menupreset(index)
        Dim flags() As String = fields(MENUSETUP_FLAGS).Split(","c)
        title = fields(MENUSETUP_TITLES)
        If IsNumeric(fields(MENUSETUP_NOOFITEMS)) Then count = CInt(fields(MENUSETUP_NOOFITEMS))
        For i As Integer = 0 To 9
            Dim f As Integer = 0
            If i < flags.Length AndAlso IsNumeric(flags(i)) Then f = CInt(flags(i))
            item(i).setup(fields(MENUSETUP_ITEMS + i), f, If(init, "", item(i).value), 0)
        Next
        If init Then
            curpos = 0
            toppos = 0
            action = menuaction.none
        End If
    End Sub

    ''' <summary>
    ''' The id of a touched control from its Tag: -1 Quit, -2 Home, -3 Up, -4 Down, -5 Scroll,
    ''' a row gives its item index (slot + toppos), 99 a disabled or empty row.
    ''' </summary>
    Public Function buttonid(ByVal sender As Object) As Integer
        Dim tag As Integer = CInt(CType(sender, Control).Tag)
        If tag < 0 Then Return tag
        Dim id As Integer = tag + toppos
        If id >= count OrElse (item(id).flags And menuflags.disabled) <> 0 Then Return MENU_BUTTONID_DISABLED
        Return id
    End Function

    ''' <summary>
    ''' True for a touch on the value area of a row with arrows: the left half steps left, the
    ''' right half steps right. Sets curpos and action; the form runs the action at once.
    ''' </summary>
    Public Function valuetouched(ByVal x As Integer, ByVal y As Integer, ByVal sender As Object, ByVal id As Integer) As Boolean
        If id < 0 Or id >= count Then Return False
        If (item(id).flags And menuflags.showoptions) = 0 Or (item(id).flags And menuflags.disabled) <> 0 Then Return False
        Dim w As Integer = CType(sender, Control).Width
        If x < w - VALUEAREAWIDTH Then Return False
        curpos = id
        If x < w - VALUEAREAWIDTH \ 2 Then
            action = menuaction.left
        Else
            action = menuaction.right
        End If
        Return True
    End Function

    ''' <summary>Moves the cursor up one row and keeps it on the screen.</summary>
    Public Sub Menu_Up()
        If curpos > 0 Then curpos -= 1
        showcurpos()
    End Sub

    ''' <summary>Moves the cursor down one row and keeps it on the screen.</summary>
    Public Sub Menu_Down()
        If curpos < count - 1 Then curpos += 1
        showcurpos()
    End Sub

    Private Sub showcurpos()
        If curpos < toppos Then toppos = curpos
        If curpos > toppos + VISIBLEROWS - 1 Then toppos = curpos - VISIBLEROWS + 1
    End Sub

    ''' <summary>
    ''' Flips v between min and max (Left, Right or a select give the same flip).
    ''' </summary>
    Public Sub togglesetting(ByRef v As Integer, ByVal min As Integer, ByVal max As Integer, ByVal act As menuaction)
        If v = min Then
            v = max
        Else
            v = min
        End If
    End Sub

    ''' <summary>
    ''' Left takes step off v, Right adds it, kept within min..max.
    ''' </summary>
    Public Sub incrementsetting(ByRef v As Integer, ByVal min As Integer, ByVal max As Integer, ByVal stepsize As Integer, ByVal act As menuaction)
        If act = menuaction.left Then
            v -= stepsize
        ElseIf act = menuaction.right Then
            v += stepsize
        End If
        If v < min Then v = min
        If v > max Then v = max
    End Sub

    ''' <summary>
    ''' Copies everything but quittomeasurementdisplay into m (around a child dialog, which uses
    ''' the same shared menus).
    ''' </summary>
    Public Sub backupto(ByVal m As classmenu)
        copy(Me, m)
    End Sub

    Public Sub restorefrom(ByVal m As classmenu)
        copy(m, Me)
    End Sub

    Private Shared Sub copy(ByVal a As classmenu, ByVal b As classmenu)
        For i As Integer = 0 To MAXITEMS - 1
            b.item(i).setup(a.item(i).name, a.item(i).flags, a.item(i).value, a.item(i).icon)
        Next
        b.title = a.title
        b.count = a.count
        b.curpos = a.curpos
        b.toppos = a.toppos
        b.action = a.action
    End Sub

    ''' <summary>
    ''' Draws Quit and Home and the rows from item(top) on (top 0 keeps toppos as it stands).
    ''' </summary>
    Public Sub drawbuttons(ByVal picQuit As PictureBox, ByVal picHome As PictureBox, ByVal rows As List(Of PictureBox), ByVal top As Integer)
        If top > 0 Then toppos = top
        ' A menu that set its rows without presetmenu may find the cursor of the menu before.
        If toppos > count - VISIBLEROWS Then toppos = Math.Max(0, count - VISIBLEROWS)
        If curpos >= count Then curpos = Math.Max(0, count - 1)
        drawiconbutton(picQuit, BUTTON_UP, lang.keyrefs(1), globalicons.back, True, buttoncolouropt)
        drawiconbutton(picHome, BUTTON_UP, lang.keyrefs(35), globalicons.home, True, buttoncolouropt)
        For i As Integer = 0 To rows.Count - 1
            drawrow(rows(i), BUTTON_UP)
        Next
    End Sub

    ''' <summary>Redraws one row pressed (2) or released (1).</summary>
    Public Sub picMenuUpDown(ByVal sender As Object, ByVal state As Integer)
        drawrow(CType(sender, PictureBox), state)
    End Sub

    Private Sub drawrow(ByVal pic As PictureBox, ByVal state As Integer)
        Dim id As Integer = CInt(pic.Tag) + toppos
        If id >= count Or pic.Width < 26 Then
            pic.Image = Nothing
            Exit Sub
        End If
        Dim it As classmenuitem = item(id)
        If (it.flags And menuflags.disabled) <> 0 Then state = BUTTON_DISABLED
        Dim bm As New Bitmap(pic.Width, pic.Height)
        Dim arrows As Boolean = (it.flags And menuflags.showoptions) <> 0
        Dim withvalue As Boolean = arrows Or ((it.flags And menuflags.value) <> 0 And it.value <> "")
        If Not withvalue Then
            drawmenuiconbutton(bm, it.icon, buttoncolouropt, state, it.name, id + 1, ftmenubutton, 20)
        Else
            ' A row with a value: the name on the upper line, the value on the lower line at the
            ' right, between the arrows on a row with flag 2.
            drawmenuiconbutton(bm, it.icon, buttoncolouropt, state, "", "", ftmenubutton, 20)
        End If
        Dim g As Graphics = Graphics.FromImage(bm)
        If withvalue Then
            Dim face As Color = buttoncolours(buttoncolouropt, state, buttonpart.face)
            Dim brush As SolidBrush = If(state = BUTTON_DISABLED, sbdisabledtext, sbenabledtext)
            Dim x As Integer = 26 + CInt(g.MeasureString("0.", ftmenubutton).Width)
            If it.icon > 0 AndAlso Not bmmenuicons(it.icon, 1) Is Nothing Then x += bmmenuicons(it.icon, 1).Width + 8
            If id < 10 Then drawStringGlow(g, ((id + 1) Mod 10).ToString & ".", ftmenubutton, brush, 20, 6, face)
            Dim s As String = fittext(g, ftmenubutton, it.name, bm.Width - x - 16)
            drawStringGlow(g, s, ftmenubutton, brush, x, 6, face)
            Dim y As Integer = bm.Height - CInt(g.MeasureString("Ty", ftmenuvalue).Height) - 6
            Dim x0 As Integer = x
            Dim w As Integer = bm.Width - x - 20
            If arrows Then
                Dim col As Integer = menuiconcolumn(buttoncolouropt, state)
                If Not bmmenuicons(MENUICONS_LEFT, col) Is Nothing Then
                    g.DrawImage(bmmenuicons(MENUICONS_LEFT, col), New Rectangle(bm.Width - VALUEAREAWIDTH, bm.Height - 40, 34, 34))
                    g.DrawImage(bmmenuicons(MENUICONS_RIGHT, col), New Rectangle(bm.Width - 50, bm.Height - 40, 34, 34))
                End If
                x0 = bm.Width - VALUEAREAWIDTH + 40
                w = VALUEAREAWIDTH - 94
            End If
            s = fittext(g, ftmenuvalue, it.value, w)
            Dim size As SizeF = g.MeasureString(s, ftmenuvalue)
            ' Centred between the arrows, else ending at the right.
            drawStringGlow(g, s, ftmenuvalue, brush, CInt(If(arrows, x0 + (w - size.Width) / 2, x0 + w - size.Width)), y, face)
        End If
        ' The keyboard cursor.
        If showcursor And id = curpos Then
            g.DrawRectangle(New Pen(COLOUR_HEADER_WARNING, 4), 2, 2, bm.Width - 5, bm.Height - 5)
        End If
        g.Dispose()
        pic.Image = bm
    End Sub
End Class
