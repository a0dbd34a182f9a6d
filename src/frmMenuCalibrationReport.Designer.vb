<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuCalibrationReport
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
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picPrint = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'picPrint
        '
        Me.picPrint.Location = New System.Drawing.Point(248, 611)
        Me.picPrint.Name = "picPrint"
        Me.picPrint.Size = New System.Drawing.Size(216, 76)
        Me.picPrint.Tag = "0"
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picSeparator
        '
        Me.picSeparator.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator.Name = "picSeparator"
        Me.picSeparator.Size = New System.Drawing.Size(480, 4)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(16, 708)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(216, 76)
        Me.picQuit.Tag = "-1"
        '
        'frmMenuCalibrationReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picPrint)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMenuCalibrationReport"
        Me.Text = "frmMenuCalibrationReport"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picPrint As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
End Class
