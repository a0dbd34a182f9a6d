''' <summary>
''' The root screen behind every other form. Its one-second timer keeps the shared header panel
''' (user, clock and Peltier state) fresh for drawHeader. After the instrument is switched off it
''' is the standby screen: the clock, the maintenance status on request, and a touch to power on.
''' </summary>
Public Class frmBlankScreen
    Inherits System.Windows.Forms.Form

    Public WithEvents timerDrawInfoHeader As New System.Windows.Forms.Timer
    Private WithEvents picStandby As New PictureBox
    Private WithEvents picInfo As New PictureBox
    Private instandby As Boolean

    Public Sub New()
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ControlBox = False
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(0, 0)
        Me.ClientSize = New Size(480, 800)
        Me.BackColor = Color.Black
        Me.ShowInTaskbar = False
        picStandby.SetBounds(0, 0, 480, 696)
        picInfo.SetBounds(132, 708, 216, 76)
        picStandby.Visible = False
        picInfo.Visible = False
        Me.Controls.Add(picStandby)
        Me.Controls.Add(picInfo)
        timerDrawInfoHeader.Interval = 1000
    End Sub

    Public Sub timerDrawInfoHeader_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timerDrawInfoHeader.Tick
        headerinfographic.Clear(Color.Black)
        drawHeaderUserLoggedIn(headerinfographic)
        drawHeaderTime(headerinfographic, COLOUR_HEADER_SUCCESS)
        drawHeaderPeltierData(headerinfographic)
        If instandby Then drawstandby()
    End Sub

    ''' <summary>
    ''' Shows the standby screen until it is touched. Maintenance shows the service status in its
    ''' standby mode; any other touch returns, so that the start powers the instrument on again.
    ''' </summary>
    Public Sub standby()
        timerDrawInfoHeader.Enabled = False
        instandby = True
        Dim bm As New Bitmap(picInfo.Width, picInfo.Height)
        drawiconbutton(bm, BUTTON_UP, lang.names(289), MENUICONS_INFO, True, BUTTONCOLOUR_GREY)
        picInfo.Image = bm
        picStandby.Visible = True
        picInfo.Visible = True
        drawstandby()
        Do While instandby
            Application.DoEvents()
            Threading.Thread.Sleep(50)
            If Now.Second Mod 10 = 0 Then drawstandby()
        Loop
        picStandby.Visible = False
        picInfo.Visible = False
    End Sub

    Private Sub drawstandby()
        Dim bm As New Bitmap(picStandby.Width, picStandby.Height)
        Dim g As Graphics = Graphics.FromImage(bm)
        g.Clear(Color.Black)
        DrawStringCenterAlign(g, Now.ToString("HH:mm"), ftmenubutton, brushwhite, New RectangleF(240, 300, 480, 40))
        DrawStringCenterAlign(g, Now.ToString(config.datetime.currentdateformat), ftmenuvalue, brushwhite, New RectangleF(240, 340, 480, 40))
        g.DrawImage(My.Resources.bm_standbyicon, New Rectangle(234, 400, 12, 13), New Rectangle(0, 0, 12, 13), GraphicsUnit.Pixel)
        picStandby.Image = bm
    End Sub

    Private Sub picStandby_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picStandby.MouseUp
        instandby = False
    End Sub

    Private Sub picInfo_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles picInfo.MouseUp
        frmMenuMaintenanceService.standbymode = True
        frmMenuMaintenanceService.ShowDialog()
        frmMenuMaintenanceService.standbymode = False
        drawstandby()
    End Sub
End Class
