''' <summary>
''' The header every screen draws at the top, and the colours of the header and the buttons.
''' The colours are set here, not in globals, so globals can start from COLOUR_HEADER_DANGER.
''' </summary>
Partial Public Module colourandconnect

    Public ReadOnly COLOUR_PALETTE_XYLEMGREEN As Color = Color.FromArgb(73, 168, 57)
    Public ReadOnly COLOUR_PALETTE_XYLEMPURPLE As Color = Color.FromArgb(107, 63, 148)
    Public ReadOnly COLOUR_HEADER_SUCCESS As Color = COLOUR_PALETTE_XYLEMGREEN
    Public ReadOnly COLOUR_HEADER_WARNING As Color = Color.FromArgb(232, 128, 24)
    Public ReadOnly COLOUR_HEADER_DANGER As Color = Color.FromArgb(200, 40, 40)
    Public ReadOnly COLOUR_HEADER_PURPLE As Color = COLOUR_PALETTE_XYLEMPURPLE
    Public ReadOnly COLOUR_HEADER_BROWN As Color = Color.FromArgb(128, 88, 48)
    ''' <summary>Same as globals.COLOUR_BLUEBUTTON.</summary>
    Public ReadOnly COLOUR_BUTTON_BLUE As Color = Color.FromArgb(77, 69, 136)

    ''' <summary>
    ''' Sets the header colour for the screens and dialogs that follow.
    ''' </summary>
    Public Sub setupuiheadercolours(ByVal headercolour As Color)
        globalheadercolour = headercolour
    End Sub

    ''' <summary>
    ''' The menuicons column that matches a header colour, so the icon sits on its own colour.
    ''' </summary>
    Private Function headericoncolumn(ByVal c As Color) As Integer
        If c.ToArgb = COLOUR_HEADER_SUCCESS.ToArgb Then Return MENUICONS_BACK_GREEN
        If c.ToArgb = COLOUR_HEADER_WARNING.ToArgb Then Return MENUICONS_BACK_ORANGE
        If c.ToArgb = COLOUR_HEADER_DANGER.ToArgb Then Return MENUICONS_BACK_RED
        If c.ToArgb = COLOUR_HEADER_PURPLE.ToArgb Then Return MENUICONS_BACK_PURPLE
        If c.ToArgb = COLOUR_HEADER_BROWN.ToArgb Then Return MENUICONS_BACK_BROWN
        If c.ToArgb = COLOUR_BUTTON_BLUE.ToArgb Then Return MENUICONS_BACK_BLUE
        Return MENUICONS_BACK_UP
    End Function

    ''' <summary>
    ''' Draws the 480x78 header: globalheadercolour, globalheadericon, the title and, on the right,
    ''' the 130-pixel info panel (user, clock, Peltier). refreshinfo redraws that panel here, for
    ''' when frmBlankScreen's timer is not keeping it fresh. showlogout shows the logged-out notice
    ''' in place of the clock.
    ''' </summary>
    Public Sub drawHeader(ByRef bm As Bitmap, ByVal title As String, Optional ByVal showlogout As Boolean = False, Optional ByVal refreshinfo As Boolean = False)
        Dim g As Graphics = Graphics.FromImage(bm)
        Dim x As Integer = 12
        g.Clear(globalheadercolour)
        If globalheadericon > 0 AndAlso globalheadericon <= UBound(bmmenuicons, 1) AndAlso Not bmmenuicons(globalheadericon, MENUICONS_BACK_UP) Is Nothing Then
            g.DrawImage(bmmenuicons(globalheadericon, headericoncolumn(globalheadercolour)), 8, 14)
            x = 66
        End If
        If refreshinfo Then
            headerinfographic.Clear(Color.Black)
            drawHeaderUserLoggedIn(headerinfographic)
            drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS)
            drawHeaderPeltierData(headerinfographic)
        End If
        Dim infox As Integer = bm.Width - headerinfobitmap.Width
        Dim t As String = If(title, "")
        If Not ftmenubutton Is Nothing Then
            t = fittext(g, ftmenubutton, t, infox - x - 8)
            drawStringGlow(g, t, ftmenubutton, brushwhite, x, CInt((bm.Height - g.MeasureString("Ty", ftmenubutton).Height) / 2), globalheadercolour)
        End If
        g.DrawImage(headerinfobitmap, infox, 0)
        If showlogout Then
            Dim panel As New Bitmap(headerinfobitmap.Width, 39)
            Dim pg As Graphics = Graphics.FromImage(panel)
            drawHeaderTimeWarning(pg, COLOUR_HEADER_WARNING, lang.names(600))
            pg.FillRectangle(New SolidBrush(COLOUR_HEADER_WARNING), 0, 0, 35, 39)
            g.DrawImage(panel, infox, 0)
            pg.Dispose()
        End If
        g.Dispose()
    End Sub

End Module
