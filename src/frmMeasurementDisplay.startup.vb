''' <summary>
''' The display's start-up and the two buttons it draws itself: the reading configuration panel
''' (used when methods are off) and the expand button for the scan details.
''' </summary>
Partial Class frmMeasurementDisplay

    Private Sub frmMeasurementDisplay_Load(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        bmRead = New Bitmap(picButRead.Width, picButRead.Height)
        bmPrint = New Bitmap(picButPrint.Width, picButPrint.Height)
        bmZero = New Bitmap(picButZero.Width, picButZero.Height)
        bmMenu = New Bitmap(picButMenu.Width, picButMenu.Height)
        bmMethod = New Bitmap(picButMethod.Width, picButMethod.Height)
        bmData = New Bitmap(picButData.Width, picButData.Height)
        bmPower = New Bitmap(picButMenu.Width, picButMenu.Height)
        bmConfig = New Bitmap(picButRCP.Width, picButRCP.Height)
        bmCaption = New Bitmap(picMeasurePanel.Width, picMeasurePanel.Height)
        bmMeasurement = New Bitmap(picMeasurePanel.Width, picMeasurePanel.Height)
        bmExpand = New Bitmap(picButExpand.Width, picButExpand.Height)
        Me.BackColor = mainbackcolour
        lastkeypressdate = Now
        timerUpdateHeader.Interval = 1000
        timerHalfSecond.Interval = 500
        ' A press held this long counts as held (power off, setup shortcuts).
        timerButtonHeld.Interval = 1500
        updateButtons(BUTTON_UP)
        formReturning()
        timerUpdateHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Draws the reading configuration panel: scale, TC, set temperature, filter and mode, one
    ''' 31-pixel row each, as the mouse handlers count them. Row selecteditem (1 to 5) is drawn
    ''' pressed when buttonstate is 2.
    ''' </summary>
    Private Sub drawRCPButton(ByVal buttonstate As Integer, ByVal selecteditem As Integer)
        Dim g As Graphics = Graphics.FromImage(bmConfig)
        Dim m As classmethods.classmethod = methods.selectedmethod()
        If result.saved = classresult.actions.valid Or result.saved = classresult.actions.saved_to_db Then m = result.method
        Dim rows() As String = {m.scale, m.tc, m.settemp.ToString("0.0") & " °C", m.wavelength.ToString & " nm", lang.names(288)}
        Dim rowbitmap As New Bitmap(bmConfig.Width, 31)
        g.Clear(mainbackcolour)
        For i As Integer = 0 To rows.Length - 1
            Dim state As Integer = buttonstate
            If buttonstate = BUTTON_DOWN And i + 1 <> selecteditem Then state = BUTTON_UP
            drawblankbutton(rowbitmap, bmbuttonsblank(buttoncolouropt, state))
            Dim rg As Graphics = Graphics.FromImage(rowbitmap)
            Dim text As String = rows(i)
            trimstring(rg, ftmenuwesternvalue, text, ".", rowbitmap.Width - 12)
            rg.DrawString(text, ftmenuwesternvalue, If(state = BUTTON_DISABLED, sbdisabledtext, sbenabledtext), 6, 3)
            g.DrawImage(rowbitmap, 0, 2 + 31 * i)
        Next
    End Sub

    Private Sub updateExpandButton(ByVal buttonstate As Integer)
        drawiconbutton(bmExpand, buttonstate, "", If(readingexpanded, MENUICONS_UP, MENUICONS_DOWN), True, buttoncolouropt)
        picButExpand.Image = bmExpand
    End Sub

End Class
