<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPowerUpLoading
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPowerUpLoading))
        Me.labSoftwareData = New System.Windows.Forms.Label
        Me.labStatus = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.imagelistSpinner = New System.Windows.Forms.ImageList
        Me.timerSpinner = New System.Windows.Forms.Timer
        Me.timerProgress = New System.Windows.Forms.Timer
        Me.picHiddenService = New System.Windows.Forms.PictureBox
        Me.labCopyright = New System.Windows.Forms.Label
        Me.bsprogressbarLoading = New ADP600.BSProgressBar
        Me.SuspendLayout()
        '
        'labSoftwareData
        '
        Me.labSoftwareData.ForeColor = System.Drawing.Color.DimGray
        Me.labSoftwareData.Location = New System.Drawing.Point(13, 768)
        Me.labSoftwareData.Name = "labSoftwareData"
        Me.labSoftwareData.Size = New System.Drawing.Size(452, 22)
        Me.labSoftwareData.Text = "Label2"
        Me.labSoftwareData.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labStatus
        '
        Me.labStatus.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labStatus.ForeColor = System.Drawing.Color.White
        Me.labStatus.Location = New System.Drawing.Point(79, 142)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(327, 32)
        Me.labStatus.Text = "Please wait, loading..."
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Black
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(51, 71)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(242, 58)
        '
        'imagelistSpinner
        '
        Me.imagelistSpinner.Images.Clear()
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource3"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource4"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource5"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource6"), System.Drawing.Image))
        Me.imagelistSpinner.Images.Add(CType(resources.GetObject("resource7"), System.Drawing.Image))
        '
        'timerSpinner
        '
        Me.timerSpinner.Enabled = True
        Me.timerSpinner.Interval = 250
        '
        'timerProgress
        '
        Me.timerProgress.Enabled = True
        '
        'picHiddenService
        '
        Me.picHiddenService.Location = New System.Drawing.Point(140, 300)
        Me.picHiddenService.Name = "picHiddenService"
        Me.picHiddenService.Size = New System.Drawing.Size(200, 200)
        '
        'labCopyright
        '
        Me.labCopyright.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCopyright.ForeColor = System.Drawing.Color.Gray
        Me.labCopyright.Location = New System.Drawing.Point(0, 700)
        Me.labCopyright.Name = "labCopyright"
        Me.labCopyright.Size = New System.Drawing.Size(480, 32)
        Me.labCopyright.Text = "© 2016-2018 by Jaltelio Inc. or one of its subsidiaries"
        Me.labCopyright.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'bsprogressbarLoading
        '
        Me.bsprogressbarLoading.BackColor = System.Drawing.Color.Black
        Me.bsprogressbarLoading.ForeColor = System.Drawing.Color.White
        Me.bsprogressbarLoading.Location = New System.Drawing.Point(51, 177)
        Me.bsprogressbarLoading.maximum = 100
        Me.bsprogressbarLoading.Name = "bsprogressbarLoading"
        Me.bsprogressbarLoading.Size = New System.Drawing.Size(379, 15)
        Me.bsprogressbarLoading.TabIndex = 9
        '
        'frmPowerUpLoading
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Black
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.labCopyright)
        Me.Controls.Add(Me.picHiddenService)
        Me.Controls.Add(Me.bsprogressbarLoading)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labSoftwareData)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "frmPowerUpLoading"
        Me.Text = "frmPowerUpLoading"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labSoftwareData As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents bsprogressbarLoading As ADP600.BSProgressBar
    Friend WithEvents imagelistSpinner As System.Windows.Forms.ImageList
    Friend WithEvents timerSpinner As System.Windows.Forms.Timer
    Friend WithEvents timerProgress As System.Windows.Forms.Timer
    Friend WithEvents picHiddenService As System.Windows.Forms.PictureBox
    Friend WithEvents labCopyright As System.Windows.Forms.Label
End Class
