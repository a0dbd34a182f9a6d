<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMethodSelectionB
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
        Me.picScrollbar = New System.Windows.Forms.PictureBox
        Me.picButLeft = New System.Windows.Forms.PictureBox
        Me.picButRight = New System.Windows.Forms.PictureBox
        Me.picList5 = New System.Windows.Forms.PictureBox
        Me.picList4 = New System.Windows.Forms.PictureBox
        Me.picList3 = New System.Windows.Forms.PictureBox
        Me.picList2 = New System.Windows.Forms.PictureBox
        Me.picList1 = New System.Windows.Forms.PictureBox
        Me.picList0 = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator0 = New System.Windows.Forms.PictureBox
        Me.timerKeyheld = New System.Windows.Forms.Timer
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picButFilter3 = New System.Windows.Forms.PictureBox
        Me.picButFilter1 = New System.Windows.Forms.PictureBox
        Me.picButFilter0 = New System.Windows.Forms.PictureBox
        Me.picButFilter2 = New System.Windows.Forms.PictureBox
        Me.labCategoryFilterCaption = New System.Windows.Forms.Label
        Me.picSeparator1 = New System.Windows.Forms.PictureBox
        Me.picList6 = New System.Windows.Forms.PictureBox
        Me.picList7 = New System.Windows.Forms.PictureBox
        Me.picList8 = New System.Windows.Forms.PictureBox
        Me.picList9 = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picScrollbar
        '
        Me.picScrollbar.BackColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.picScrollbar.Location = New System.Drawing.Point(112, 679)
        Me.picScrollbar.Name = "picScrollbar"
        Me.picScrollbar.Size = New System.Drawing.Size(256, 76)
        '
        'picButLeft
        '
        Me.picButLeft.Location = New System.Drawing.Point(30, 679)
        Me.picButLeft.Name = "picButLeft"
        Me.picButLeft.Size = New System.Drawing.Size(76, 76)
        '
        'picButRight
        '
        Me.picButRight.Location = New System.Drawing.Point(374, 680)
        Me.picButRight.Name = "picButRight"
        Me.picButRight.Size = New System.Drawing.Size(76, 76)
        '
        'picList5
        '
        Me.picList5.Location = New System.Drawing.Point(244, 269)
        Me.picList5.Name = "picList5"
        Me.picList5.Size = New System.Drawing.Size(206, 76)
        Me.picList5.Tag = "6"
        '
        'picList4
        '
        Me.picList4.Location = New System.Drawing.Point(30, 597)
        Me.picList4.Name = "picList4"
        Me.picList4.Size = New System.Drawing.Size(206, 76)
        Me.picList4.Tag = "4"
        '
        'picList3
        '
        Me.picList3.Location = New System.Drawing.Point(30, 515)
        Me.picList3.Name = "picList3"
        Me.picList3.Size = New System.Drawing.Size(206, 76)
        Me.picList3.Tag = "3"
        '
        'picList2
        '
        Me.picList2.Location = New System.Drawing.Point(30, 433)
        Me.picList2.Name = "picList2"
        Me.picList2.Size = New System.Drawing.Size(206, 76)
        Me.picList2.Tag = "2"
        '
        'picList1
        '
        Me.picList1.Location = New System.Drawing.Point(30, 351)
        Me.picList1.Name = "picList1"
        Me.picList1.Size = New System.Drawing.Size(206, 76)
        Me.picList1.Tag = "1"
        '
        'picList0
        '
        Me.picList0.Location = New System.Drawing.Point(30, 269)
        Me.picList0.Name = "picList0"
        Me.picList0.Size = New System.Drawing.Size(206, 76)
        Me.picList0.Tag = "0"
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 48)
        '
        'picSeparator0
        '
        Me.picSeparator0.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator0.Location = New System.Drawing.Point(0, 136)
        Me.picSeparator0.Name = "picSeparator0"
        Me.picSeparator0.Size = New System.Drawing.Size(480, 5)
        '
        'timerKeyheld
        '
        Me.timerKeyheld.Interval = 1000
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(30, 54)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(418, 76)
        '
        'picButFilter3
        '
        Me.picButFilter3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter3.Location = New System.Drawing.Point(348, 174)
        Me.picButFilter3.Name = "picButFilter3"
        Me.picButFilter3.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter3.Tag = "3"
        '
        'picButFilter1
        '
        Me.picButFilter1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter1.Location = New System.Drawing.Point(136, 174)
        Me.picButFilter1.Name = "picButFilter1"
        Me.picButFilter1.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter1.Tag = "1"
        '
        'picButFilter0
        '
        Me.picButFilter0.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter0.Location = New System.Drawing.Point(30, 174)
        Me.picButFilter0.Name = "picButFilter0"
        Me.picButFilter0.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter0.Tag = "0"
        '
        'picButFilter2
        '
        Me.picButFilter2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picButFilter2.Location = New System.Drawing.Point(242, 174)
        Me.picButFilter2.Name = "picButFilter2"
        Me.picButFilter2.Size = New System.Drawing.Size(100, 76)
        Me.picButFilter2.Tag = "2"
        '
        'labCategoryFilterCaption
        '
        Me.labCategoryFilterCaption.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.labCategoryFilterCaption.ForeColor = System.Drawing.Color.White
        Me.labCategoryFilterCaption.Location = New System.Drawing.Point(30, 144)
        Me.labCategoryFilterCaption.Name = "labCategoryFilterCaption"
        Me.labCategoryFilterCaption.Size = New System.Drawing.Size(370, 27)
        Me.labCategoryFilterCaption.Text = "Category Filter..."
        '
        'picSeparator1
        '
        Me.picSeparator1.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator1.Location = New System.Drawing.Point(0, 258)
        Me.picSeparator1.Name = "picSeparator1"
        Me.picSeparator1.Size = New System.Drawing.Size(480, 5)
        '
        'picList6
        '
        Me.picList6.Location = New System.Drawing.Point(244, 351)
        Me.picList6.Name = "picList6"
        Me.picList6.Size = New System.Drawing.Size(206, 76)
        Me.picList6.Tag = "6"
        '
        'picList7
        '
        Me.picList7.Location = New System.Drawing.Point(242, 433)
        Me.picList7.Name = "picList7"
        Me.picList7.Size = New System.Drawing.Size(206, 76)
        Me.picList7.Tag = "6"
        '
        'picList8
        '
        Me.picList8.Location = New System.Drawing.Point(242, 515)
        Me.picList8.Name = "picList8"
        Me.picList8.Size = New System.Drawing.Size(206, 76)
        Me.picList8.Tag = "6"
        '
        'picList9
        '
        Me.picList9.Location = New System.Drawing.Point(242, 598)
        Me.picList9.Name = "picList9"
        Me.picList9.Size = New System.Drawing.Size(206, 76)
        Me.picList9.Tag = "6"
        '
        'frmMethodSelectionB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.MidnightBlue
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picList9)
        Me.Controls.Add(Me.picList8)
        Me.Controls.Add(Me.picList7)
        Me.Controls.Add(Me.picList6)
        Me.Controls.Add(Me.picScrollbar)
        Me.Controls.Add(Me.picButLeft)
        Me.Controls.Add(Me.picButRight)
        Me.Controls.Add(Me.picList5)
        Me.Controls.Add(Me.picList4)
        Me.Controls.Add(Me.picList3)
        Me.Controls.Add(Me.picList2)
        Me.Controls.Add(Me.picList1)
        Me.Controls.Add(Me.picList0)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSeparator0)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picButFilter3)
        Me.Controls.Add(Me.picButFilter1)
        Me.Controls.Add(Me.picButFilter0)
        Me.Controls.Add(Me.picButFilter2)
        Me.Controls.Add(Me.labCategoryFilterCaption)
        Me.Controls.Add(Me.picSeparator1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMethodSelectionB"
        Me.Text = "frmMethodSelectionB"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picScrollbar As System.Windows.Forms.PictureBox
    Friend WithEvents picButLeft As System.Windows.Forms.PictureBox
    Friend WithEvents picButRight As System.Windows.Forms.PictureBox
    Friend WithEvents picList5 As System.Windows.Forms.PictureBox
    Friend WithEvents picList4 As System.Windows.Forms.PictureBox
    Friend WithEvents picList3 As System.Windows.Forms.PictureBox
    Friend WithEvents picList2 As System.Windows.Forms.PictureBox
    Friend WithEvents picList1 As System.Windows.Forms.PictureBox
    Friend WithEvents picList0 As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator0 As System.Windows.Forms.PictureBox
    Friend WithEvents timerKeyheld As System.Windows.Forms.Timer
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter3 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter1 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter0 As System.Windows.Forms.PictureBox
    Friend WithEvents picButFilter2 As System.Windows.Forms.PictureBox
    Friend WithEvents labCategoryFilterCaption As System.Windows.Forms.Label
    Friend WithEvents picSeparator1 As System.Windows.Forms.PictureBox
    Friend WithEvents picList6 As System.Windows.Forms.PictureBox
    Friend WithEvents picList7 As System.Windows.Forms.PictureBox
    Friend WithEvents picList8 As System.Windows.Forms.PictureBox
    Friend WithEvents picList9 As System.Windows.Forms.PictureBox
End Class
