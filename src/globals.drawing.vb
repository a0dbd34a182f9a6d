''' <summary>
''' Icons the menus, lists and headers name. back, home, settings and tick are menuicons rows;
''' info, stop and warning are msgpopup icons (rows of bm_msgboxicons).
''' </summary>
Public Enum globalicons As Integer
    info = 3
    warning = 7
    [stop] = 9
    settings = 7
    home = 14
    back = 23
    tick = 25
End Enum

''' <summary>
''' Popup icons under their older name (bm_msgboxicons rows).
''' </summary>
Public Enum MENUSGN As Integer
    info = 3
    warning = 7
    [stop] = 9
End Enum

''' <summary>
''' Button states as every drawer takes them (= BUTTON_*). Shadows System.Windows.Forms.ButtonState.
''' </summary>
Public Enum ButtonState As Integer
    disabled = 0
    up = 1
    down = 2
End Enum

''' <summary>
''' The drawing half of globals: buttons, menu rows, the keyboard key faces and the fonts.
''' </summary>
Partial Module globals

    Public stdbrushblack As New SolidBrush(Color.Black)
    ''' <summary>Filled by createpeltiericons: 8 frames (7 = clock) by 3 rows (danger, warning, success).</summary>
    Public bm_peltiericons(7, 2) As Bitmap

    ''' <summary>
    ''' Dropping touches that queued up while the program was busy.
    ''' </summary>
    Public Class mouseflush
        Public Shared Sub FlushMouseMessages()
            ' Windows Forms on the desktop has no message queue to clear from here; the queued
            ' touches are handled as they come.
        End Sub
    End Class

    ''' <summary>
    ''' Runs at start-up after createfonts: the blank button faces and the keyboard key faces.
    ''' </summary>
    Public Sub renderbuttons()
        If ftmenubutton Is Nothing Then createfonts()
        setupbmbuttonsblank()
        ' Letters of each T9 key (as frm_UIAlphaEntry cycles them) and the digit or sign held
        ' on it, shown small in the corner.
        Dim letters() As String = {"QW", "ER", "TY", "UI", "OP", "AS", "DF", "GH", "JK", "L-", "ZX", "CV", "BN", "M", ".", "", "", ""}
        Dim digits() As String = {"", "7", "8", "9", "+", "", "4", "5", "6", "", "", "1", "2", "3", "", "", "0", ""}
        For k As Integer = 0 To 17
            For c As Integer = 0 To 1
                Dim w As Integer = If(k = 16, 265, 83)
                Dim caption As String = If(c = 0, letters(k).ToUpper, letters(k).ToLower)
                bmcomqwertyup(k, c) = New Bitmap(w, 76)
                bmcomqwertydown(k, c) = New Bitmap(w, 76)
                drawbutton(bmcomqwertyup(k, c), bmbuttonsblank(buttoncolouropt, BUTTON_UP), caption, sbenabledtext, ftmenubutton, digits(k))
                drawbutton(bmcomqwertydown(k, c), bmbuttonsblank(buttoncolouropt, BUTTON_DOWN), caption, sbenabledtext, ftmenubutton, digits(k))
            Next
        Next
    End Sub

    ''' <summary>
    ''' renderbuttons, if nothing has rendered the faces yet (a screen shown on its own).
    ''' </summary>
    Private Sub checkrendered()
        If bmbuttonsblank(BUTTONCOLOUR_GREY, BUTTON_UP) Is Nothing Then renderbuttons()
    End Sub

    ''' <summary>
    ''' The menuicons variant column for an icon on a button of this colour and state.
    ''' </summary>
    Public Function menuiconcolumn(ByVal buttoncolour As Integer, ByVal buttonstate As Integer) As Integer
        If buttonstate = BUTTON_DISABLED Then Return MENUICONS_BACK_DISABLED
        Select Case buttoncolour
            Case BUTTONCOLOUR_BLUE : Return MENUICONS_BACK_BLUE
            Case BUTTONCOLOUR_GREEN : Return MENUICONS_BACK_GREEN
            Case BUTTONCOLOUR_ORANGE : Return MENUICONS_BACK_ORANGE
            Case BUTTONCOLOUR_RED : Return MENUICONS_BACK_RED
            Case BUTTONCOLOUR_PURPLE : Return MENUICONS_BACK_PURPLE
            Case BUTTONCOLOUR_BROWN : Return MENUICONS_BACK_BROWN
        End Select
        Return buttonstate
    End Function

    Private Function menuicon(ByVal icon As Integer, ByVal buttoncolour As Integer, ByVal buttonstate As Integer) As Bitmap
        If icon <= 0 Or icon > UBound(bmmenuicons, 1) Then Return Nothing
        Return bmmenuicons(icon, menuiconcolumn(buttoncolour, buttonstate))
    End Function

    ''' <summary>
    ''' The core button: a blank face of the colour and state, the icon on the left or right and
    ''' the text centred in the rest. State 0 disabled, 1 up, 2 down.
    ''' </summary>
    Public Sub drawiconbutton(ByRef bm As Bitmap, ByVal buttonstate As Integer, ByVal buttontext As String, ByVal buttonicon As Integer, ByVal iconleft As Boolean, ByVal buttoncolour As Integer)
        checkrendered()
        drawblankbutton(bm, bmbuttonsblank(buttoncolour, buttonstate))
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim face As Color = bmbuttonsblank(buttoncolour, buttonstate).GetPixel(13, 13)
        Dim icon As Bitmap = menuicon(buttonicon, buttoncolour, buttonstate)
        Dim iconwidth As Integer = If(icon Is Nothing, 0, icon.Width + 4)
        ' Text that does not fit beside the icon is left out (the icon alone, centred).
        Dim s As String = fittext(g, ftmenubutton, If(buttontext, ""), bm.Width - 16 - iconwidth)
        Dim tx As Integer = If(iconleft, 8 + iconwidth, 8)
        If Not icon Is Nothing Then
            If s = "" Then
                g.DrawImage(icon, (bm.Width - icon.Width) \ 2, (bm.Height - icon.Height) \ 2)
            ElseIf iconleft Then
                g.DrawImage(icon, 8, (bm.Height - icon.Height) \ 2)
            Else
                g.DrawImage(icon, bm.Width - icon.Width - 8, (bm.Height - icon.Height) \ 2)
            End If
        End If
        If s <> "" Then
            Dim size As SizeF = g.MeasureString(s, ftmenubutton)
            drawStringGlow(g, s, ftmenubutton, If(buttonstate = BUTTON_DISABLED, sbdisabledtext, sbenabledtext), CInt(tx + (bm.Width - 16 - iconwidth - size.Width) / 2), CInt((bm.Height - size.Height) / 2), face)
        End If
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A button with its text and the icon on the right (Select, Back on the entry keypads).
    ''' </summary>
    Public Sub drawbuttonwithimageright(ByRef bm As Bitmap, ByVal buttontext As String, ByVal buttonicon As Integer, ByVal buttonstate As Integer, ByVal glow As Boolean)
        drawiconbutton(bm, buttonstate, buttontext, buttonicon, False, buttoncolouropt)
    End Sub

    ''' <summary>
    ''' A menu or list row: the index text ("1."), the icon, then the text, from the left.
    ''' </summary>
    Public Sub drawmenuiconbutton(ByRef bmtarget As Bitmap, ByVal buttonicon As Integer, ByVal colour As Integer, ByVal buttonstate As Integer, ByVal text As String, ByVal indextext As String, ByRef ft As Font, ByVal padding As Integer)
        checkrendered()
        drawblankbutton(bmtarget, bmbuttonsblank(colour, buttonstate))
        Dim g As Graphics = Graphics.FromImage(bmtarget)
        Dim face As Color = bmbuttonsblank(colour, buttonstate).GetPixel(13, 13)
        Dim brush As SolidBrush = If(buttonstate = BUTTON_DISABLED, sbdisabledtext, sbenabledtext)
        Dim f As Font = If(ft, ftmenubutton)
        Dim th As Integer = CInt(g.MeasureString("Ty", f).Height)
        Dim x As Integer = padding
        If indextext <> "" Then
            drawStringGlow(g, indextext, f, brush, x, (bmtarget.Height - th) \ 2, face)
            x += CInt(g.MeasureString("0.", f).Width) + 6
        End If
        Dim icon As Bitmap = menuicon(buttonicon, colour, buttonstate)
        If Not icon Is Nothing Then
            g.DrawImage(icon, x, (bmtarget.Height - icon.Height) \ 2)
            x += icon.Width + 8
        End If
        Dim s As String = fittext(g, f, If(text, ""), bmtarget.Width - x - padding)
        drawStringGlow(g, s, f, brush, x, (bmtarget.Height - th) \ 2, face)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' The method button of the measurement display: the method type small above its name, and
    ''' the method's id picture on the right.
    ''' </summary>
    Public Sub drawmethodbutton(ByRef bm As Bitmap, ByVal colour As Integer, ByVal buttonstate As Integer, ByVal methodtype As String, ByVal methodname As String, ByVal icon As Bitmap)
        checkrendered()
        drawblankbutton(bm, bmbuttonsblank(colour, buttonstate))
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim face As Color = bmbuttonsblank(colour, buttonstate).GetPixel(13, 13)
        Dim w As Integer = bm.Width - 24
        If Not icon Is Nothing Then
            g.DrawImage(icon, bm.Width - icon.Width - 12, (bm.Height - icon.Height) \ 2)
            w -= icon.Width + 8
        End If
        Dim s As String = fittext(g, ftsmallnarrowfont, If(methodtype, ""), w)
        drawStringGlow(g, s, ftsmallnarrowfont, sbenabledtext, 12, 8, face)
        s = fittext(g, ftmenubutton, If(methodname, ""), w)
        drawStringGlow(g, s, ftmenubutton, sbenabledtext, 12, bm.Height \ 2 - 4, face)
        g.Dispose()
    End Sub

    ''' <summary>
    ''' A method button of the method selection list, with a radio mark for the selected one.
    ''' </summary>
    Public Sub drawmethodbutton(ByRef bm As Bitmap, ByVal colour As Integer, ByVal buttonstate As Integer, ByVal methodname As String, ByVal selected As Boolean)
        drawmenuiconbutton(bm, If(selected, MENUICONS_OPTON, MENUICONS_OPTOFF), colour, buttonstate, methodname, "", ftmenubutton, 8)
    End Sub

    ''' <summary>
    ''' s shortened with "..." to fit width; "" when not even that fits.
    ''' </summary>
    Public Function fittext(ByVal g As Graphics, ByVal f As Font, ByVal s As String, ByVal width As Integer) As String
        If s = "" Or g.MeasureString(s, f).Width <= width Then Return s
        If g.MeasureString("W...", f).Width > width Then Return ""
        trimstring(g, f, s, "...", width)
        Return s
    End Function

    ''' <summary>
    ''' The colour halfway between two colours.
    ''' </summary>
    Public Function colourblend(ByVal colourA As Color, ByVal colourB As Color) As Color
        Return averagecolours(colourA, colourB)
    End Function

    ''' <summary>
    ''' The key click of a touch.
    ''' </summary>
    Public Sub determinekeybeep()
        ' The touch screen gives no click of its own here, so nothing sounds.
    End Sub

End Module
