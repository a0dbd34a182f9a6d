<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMeasurementDisplay
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMeasurementDisplay))
        Me.picButRead = New System.Windows.Forms.PictureBox
        Me.picButPrint = New System.Windows.Forms.PictureBox
        Me.picButZero = New System.Windows.Forms.PictureBox
        Me.picButMenu = New System.Windows.Forms.PictureBox
        Me.picSeparator0 = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picButRCP = New System.Windows.Forms.PictureBox
        Me.timerBackgroundTasks = New System.Windows.Forms.Timer
        Me.picSeparator1 = New System.Windows.Forms.PictureBox
        Me.picMeasurePanel = New System.Windows.Forms.PictureBox
        Me.timerUpdateMeasureDisplay = New System.Windows.Forms.Timer
        Me.timerDisableKeyCursor = New System.Windows.Forms.Timer
        Me.picButExpand = New System.Windows.Forms.PictureBox
        Me.picSeparator2 = New System.Windows.Forms.PictureBox
        Me.picButMethod = New System.Windows.Forms.PictureBox
        Me.picSource = New System.Windows.Forms.PictureBox
        Me.imagelistIcons = New System.Windows.Forms.ImageList
        Me.picPopup = New System.Windows.Forms.PictureBox
        Me.picButData = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'timerBackgroundTasks
        '
        Me.timerBackgroundTasks.Enabled = True
        Me.timerBackgroundTasks.Interval = 1000
        '
        'timerUpdateMeasureDisplay
        '
        Me.timerUpdateMeasureDisplay.Enabled = True
        '
        'timerDisableKeyCursor
        '
        Me.timerDisableKeyCursor.Interval = 30000
        '
        'picButExpand
        '
        Me.picButExpand.Location = New System.Drawing.Point(388, 246)
        Me.picButExpand.Name = "picButExpand"
        Me.picButExpand.Size = New System.Drawing.Size(76, 76)
        '
        'picMeasurePanel
        '
        Me.picMeasurePanel.BackColor = System.Drawing.Color.White
        Me.picMeasurePanel.Location = New System.Drawing.Point(0, 78)
        Me.picMeasurePanel.Name = "picMeasurePanel"
        Me.picMeasurePanel.Size = New System.Drawing.Size(480, 252)
        '
        'picSeparator1
        '
        Me.picSeparator1.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picSeparator1.Location = New System.Drawing.Point(0, 510)
        Me.picSeparator1.Name = "picSeparator1"
        Me.picSeparator1.Size = New System.Drawing.Size(480, 4)
        '
        'picSeparator2
        '
        Me.picSeparator2.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picSeparator2.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator2.Name = "picSeparator2"
        Me.picSeparator2.Size = New System.Drawing.Size(480, 4)
        '
        'picButRCP
        '
        Me.picButRCP.Location = New System.Drawing.Point(248, 342)
        Me.picButRCP.Name = "picButRCP"
        Me.picButRCP.Size = New System.Drawing.Size(216, 160)
        '
        'picSeparator0
        '
        Me.picSeparator0.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picSeparator0.Location = New System.Drawing.Point(0, 330)
        Me.picSeparator0.Name = "picSeparator0"
        Me.picSeparator0.Size = New System.Drawing.Size(480, 4)
        '
        'picButMenu
        '
        Me.picButMenu.Location = New System.Drawing.Point(16, 708)
        Me.picButMenu.Name = "picButMenu"
        Me.picButMenu.Size = New System.Drawing.Size(216, 76)
        '
        'picButZero
        '
        Me.picButZero.Location = New System.Drawing.Point(248, 612)
        Me.picButZero.Name = "picButZero"
        Me.picButZero.Size = New System.Drawing.Size(216, 76)
        '
        'picButPrint
        '
        Me.picButPrint.Location = New System.Drawing.Point(248, 522)
        Me.picButPrint.Name = "picButPrint"
        Me.picButPrint.Size = New System.Drawing.Size(216, 76)
        '
        'picButRead
        '
        Me.picButRead.Location = New System.Drawing.Point(16, 522)
        Me.picButRead.Name = "picButRead"
        Me.picButRead.Size = New System.Drawing.Size(216, 168)
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.Black
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picButMethod
        '
        Me.picButMethod.Location = New System.Drawing.Point(16, 342)
        Me.picButMethod.Name = "picButMethod"
        Me.picButMethod.Size = New System.Drawing.Size(216, 160)
        '
        'picSource
        '
        Me.picSource.Location = New System.Drawing.Point(0, 330)
        Me.picSource.Name = "picSource"
        Me.picSource.Size = New System.Drawing.Size(480, 180)
        Me.picSource.Visible = False
        '
        'imagelistIcons
        '
        Me.imagelistIcons.ImageSize = New System.Drawing.Size(73, 73)
        Me.imagelistIcons.Images.Clear()
        Me.imagelistIcons.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.imagelistIcons.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        '
        'picPopup
        '
        Me.picPopup.BackColor = System.Drawing.Color.Gray
        Me.picPopup.Location = New System.Drawing.Point(85, 383)
        Me.picPopup.Name = "picPopup"
        Me.picPopup.Size = New System.Drawing.Size(310, 35)
        Me.picPopup.Visible = False
        '
        'picButData
        '
        Me.picButData.Location = New System.Drawing.Point(248, 708)
        Me.picButData.Name = "picButData"
        Me.picButData.Size = New System.Drawing.Size(216, 76)
        '
        'frmMeasurementDisplay
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picButData)
        Me.Controls.Add(Me.picPopup)
        Me.Controls.Add(Me.picButMethod)
        Me.Controls.Add(Me.picButExpand)
        Me.Controls.Add(Me.picMeasurePanel)
        Me.Controls.Add(Me.picSeparator1)
        Me.Controls.Add(Me.picSeparator2)
        Me.Controls.Add(Me.picButRCP)
        Me.Controls.Add(Me.picSeparator0)
        Me.Controls.Add(Me.picButMenu)
        Me.Controls.Add(Me.picButZero)
        Me.Controls.Add(Me.picButPrint)
        Me.Controls.Add(Me.picButRead)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSource)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMeasurementDisplay"
        Me.Text = "frmMeasurementDisplay"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picButRead As System.Windows.Forms.PictureBox
    Friend WithEvents picButPrint As System.Windows.Forms.PictureBox
    Friend WithEvents picButZero As System.Windows.Forms.PictureBox
    Friend WithEvents picButMenu As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator0 As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picButRCP As System.Windows.Forms.PictureBox
    Friend WithEvents timerBackgroundTasks As System.Windows.Forms.Timer
    Friend WithEvents picSeparator1 As System.Windows.Forms.PictureBox
    Friend WithEvents picMeasurePanel As System.Windows.Forms.PictureBox
    Friend WithEvents timerUpdateMeasureDisplay As System.Windows.Forms.Timer
    Friend WithEvents timerDisableKeyCursor As System.Windows.Forms.Timer
    Friend WithEvents picButExpand As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator2 As System.Windows.Forms.PictureBox
    Friend WithEvents picButMethod As System.Windows.Forms.PictureBox
    Friend WithEvents picSource As System.Windows.Forms.PictureBox
    Friend WithEvents imagelistIcons As System.Windows.Forms.ImageList
    Friend WithEvents picPopup As System.Windows.Forms.PictureBox
    Friend WithEvents picButData As System.Windows.Forms.PictureBox
End Class
