<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMethodSelection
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
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.picScrollbar = New System.Windows.Forms.PictureBox
        Me.picButUp = New System.Windows.Forms.PictureBox
        Me.picButDown = New System.Windows.Forms.PictureBox
        Me.picList5 = New System.Windows.Forms.PictureBox
        Me.picList4 = New System.Windows.Forms.PictureBox
        Me.picList3 = New System.Windows.Forms.PictureBox
        Me.picList2 = New System.Windows.Forms.PictureBox
        Me.picList1 = New System.Windows.Forms.PictureBox
        Me.picList0 = New System.Windows.Forms.PictureBox
        Me.picFooter = New System.Windows.Forms.PictureBox
        Me.PictureBox3 = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picMenuCaption = New System.Windows.Forms.PictureBox
        Me.picButFilter3 = New System.Windows.Forms.PictureBox
        Me.picButFilter1 = New System.Windows.Forms.PictureBox
        Me.picButFilter0 = New System.Windows.Forms.PictureBox
        Me.picButFilter2 = New System.Windows.Forms.PictureBox
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.timerKeyheld = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.Label2.Font = New System.Drawing.Font("Arial Narrow", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(147, 756)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(187, 24)
        Me.Label2.Text = "08:49"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(30, 112)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(370, 27)
        Me.Label1.Text = "Category Filter..."
        '
        'picScrollbar
        '
        Me.picScrollbar.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.picScrollbar.Location = New System.Drawing.Point(374, 319)
        Me.picScrollbar.Name = "picScrollbar"
        Me.picScrollbar.Size = New System.Drawing.Size(75, 322)
        '
        'picButUp
        '
        Me.picButUp.Location = New System.Drawing.Point(374, 237)
        Me.picButUp.Name = "picButUp"
        Me.picButUp.Size = New System.Drawing.Size(76, 76)
        '
        'picButDown
        '
        Me.picButDown.Location = New System.Drawing.Point(374, 648)
        Me.picButDown.Name = "picButDown"
        Me.picButDown.Size = New System.Drawing.Size(76, 76)
        '
        'picList5
        '
        Me.picList5.Location = New System.Drawing.Point(30, 647)
        Me.picList5.Name = "picList5"
        Me.picList5.Size = New System.Drawing.Size(338, 76)
        Me.picList5.Tag = "6"
        '
        'picList4
        '
        Me.picList4.Location = New System.Drawing.Point(30, 565)
        Me.picList4.Name = "picList4"
        Me.picList4.Size = New System.Drawing.Size(338, 76)
        Me.picList4.Tag = "4"
        '
        'picList3
        '
        Me.picList3.Location = New System.Drawing.Point(30, 483)
        Me.picList3.Name = "picList3"
        Me.picList3.Size = New System.Drawing.Size(338, 76)
        Me.picList3.Tag = "3"
        '
        'picList2
        '
        Me.picList2.Location = New System.Drawing.Point(30, 401)
        Me.picList2.Name = "picList2"
        Me.picList2.Size = New System.Drawing.Size(338, 76)
        Me.picList2.Tag = "2"
        '
        'picList1
        '
        Me.picList1.Location = New System.Drawing.Point(30, 319)
        Me.picList1.Name = "picList1"
        Me.picList1.Size = New System.Drawing.Size(338, 76)
        Me.picList1.Tag = "1"
        '
        'picList0
        '
        Me.picList0.Location = New System.Drawing.Point(30, 237)
        Me.picList0.Name = "picList0"
        Me.picList0.Size = New System.Drawing.Size(338, 76)
        Me.picList0.Tag = "0"
        '
        'picFooter
        '
        Me.picFooter.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picFooter.Location = New System.Drawing.Point(0, 752)
        Me.picFooter.Name = "picFooter"
        Me.picFooter.Size = New System.Drawing.Size(480, 48)
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.PictureBox3.Location = New System.Drawing.Point(0, 104)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(480, 5)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(30, 22)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(76, 76)
        '
        'picMenuCaption
        '
        Me.picMenuCaption.Location = New System.Drawing.Point(120, 22)
        Me.picMenuCaption.Name = "picMenuCaption"
        Me.picMenuCaption.Size = New System.Drawing.Size(330, 76)
        '
        'picButFilter3
        '
        Me.picButFilter3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter3.Location = New System.Drawing.Point(348, 142)
        Me.picButFilter3.Name = "picButFilter3"
        Me.picButFilter3.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter3.Tag = "3"
        '
        'picButFilter1
        '
        Me.picButFilter1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter1.Location = New System.Drawing.Point(136, 142)
        Me.picButFilter1.Name = "picButFilter1"
        Me.picButFilter1.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter1.Tag = "1"
        '
        'picButFilter0
        '
        Me.picButFilter0.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter0.Location = New System.Drawing.Point(30, 142)
        Me.picButFilter0.Name = "picButFilter0"
        Me.picButFilter0.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter0.Tag = "0"
        '
        'picButFilter2
        '
        Me.picButFilter2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter2.Location = New System.Drawing.Point(242, 142)
        Me.picButFilter2.Name = "picButFilter2"
        Me.picButFilter2.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter2.Tag = "2"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.PictureBox1.Location = New System.Drawing.Point(0, 226)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(480, 5)
        '
        'timerKeyheld
        '
        Me.timerKeyheld.Interval = 1000
        '
        'frmMethodSelection
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picScrollbar)
        Me.Controls.Add(Me.picButUp)
        Me.Controls.Add(Me.picButDown)
        Me.Controls.Add(Me.picList5)
        Me.Controls.Add(Me.picList4)
        Me.Controls.Add(Me.picList3)
        Me.Controls.Add(Me.picList2)
        Me.Controls.Add(Me.picList1)
        Me.Controls.Add(Me.picList0)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.picFooter)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picMenuCaption)
        Me.Controls.Add(Me.picButFilter3)
        Me.Controls.Add(Me.picButFilter1)
        Me.Controls.Add(Me.picButFilter0)
        Me.Controls.Add(Me.picButFilter2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMethodSelection"
        Me.Text = "frmMethodSelection"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picScrollbar As System.Windows.Forms.PictureBox
    Friend WithEvents picButUp As System.Windows.Forms.PictureBox
    Friend WithEvents picButDown As System.Windows.Forms.PictureBox
    Friend WithEvents picList5 As System.Windows.Forms.PictureBox
    Friend WithEvents picList4 As System.Windows.Forms.PictureBox
    Friend WithEvents picList3 As System.Windows.Forms.PictureBox
    Friend WithEvents picList2 As System.Windows.Forms.PictureBox
    Friend WithEvents picList1 As System.Windows.Forms.PictureBox
    Friend WithEvents picList0 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents picFooter As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picMenuCaption As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter3 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter1 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter0 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents timerKeyheld As System.Windows.Forms.Timer

End Class
