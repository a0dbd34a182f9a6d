<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_UIAlphaEntry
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
        Me.picSeparator2 = New System.Windows.Forms.PictureBox
        Me.picAlphaE1 = New System.Windows.Forms.PictureBox
        Me.picAlphaD1 = New System.Windows.Forms.PictureBox
        Me.picAlphaC1 = New System.Windows.Forms.PictureBox
        Me.picAlphaB1 = New System.Windows.Forms.PictureBox
        Me.picAlphaA1 = New System.Windows.Forms.PictureBox
        Me.picAlphaE2 = New System.Windows.Forms.PictureBox
        Me.picAlphaD2 = New System.Windows.Forms.PictureBox
        Me.picAlphaC2 = New System.Windows.Forms.PictureBox
        Me.picAlphaB2 = New System.Windows.Forms.PictureBox
        Me.picAlphaA2 = New System.Windows.Forms.PictureBox
        Me.picAlphaD3 = New System.Windows.Forms.PictureBox
        Me.picAlphaC3 = New System.Windows.Forms.PictureBox
        Me.picAlphaB3 = New System.Windows.Forms.PictureBox
        Me.picAlphaA3 = New System.Windows.Forms.PictureBox
        Me.picAlphaB4 = New System.Windows.Forms.PictureBox
        Me.picAlphaC4 = New System.Windows.Forms.PictureBox
        Me.picAlphaA4 = New System.Windows.Forms.PictureBox
        Me.picSelect = New System.Windows.Forms.PictureBox
        Me.picBackspace = New System.Windows.Forms.PictureBox
        Me.picCase = New System.Windows.Forms.PictureBox
        Me.picSeparator1 = New System.Windows.Forms.PictureBox
        Me.picAlphaE3 = New System.Windows.Forms.PictureBox
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator0 = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picValueBack = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picSeparator2
        '
        Me.picSeparator2.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator2.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator2.Name = "picSeparator2"
        Me.picSeparator2.Size = New System.Drawing.Size(480, 4)
        '
        'picAlphaE1
        '
        Me.picAlphaE1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE1.Location = New System.Drawing.Point(380, 366)
        Me.picAlphaE1.Name = "picAlphaE1"
        Me.picAlphaE1.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaE1.Tag = "4"
        '
        'picAlphaD1
        '
        Me.picAlphaD1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD1.Location = New System.Drawing.Point(289, 366)
        Me.picAlphaD1.Name = "picAlphaD1"
        Me.picAlphaD1.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaD1.Tag = "3"
        '
        'picAlphaC1
        '
        Me.picAlphaC1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC1.Location = New System.Drawing.Point(198, 366)
        Me.picAlphaC1.Name = "picAlphaC1"
        Me.picAlphaC1.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaC1.Tag = "2"
        '
        'picAlphaB1
        '
        Me.picAlphaB1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB1.Location = New System.Drawing.Point(107, 366)
        Me.picAlphaB1.Name = "picAlphaB1"
        Me.picAlphaB1.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaB1.Tag = "1"
        '
        'picAlphaA1
        '
        Me.picAlphaA1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA1.Location = New System.Drawing.Point(16, 366)
        Me.picAlphaA1.Name = "picAlphaA1"
        Me.picAlphaA1.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaA1.Tag = "0"
        '
        'picAlphaE2
        '
        Me.picAlphaE2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE2.Location = New System.Drawing.Point(380, 448)
        Me.picAlphaE2.Name = "picAlphaE2"
        Me.picAlphaE2.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaE2.Tag = "9"
        '
        'picAlphaD2
        '
        Me.picAlphaD2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD2.Location = New System.Drawing.Point(289, 448)
        Me.picAlphaD2.Name = "picAlphaD2"
        Me.picAlphaD2.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaD2.Tag = "8"
        '
        'picAlphaC2
        '
        Me.picAlphaC2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC2.Location = New System.Drawing.Point(198, 448)
        Me.picAlphaC2.Name = "picAlphaC2"
        Me.picAlphaC2.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaC2.Tag = "7"
        '
        'picAlphaB2
        '
        Me.picAlphaB2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB2.Location = New System.Drawing.Point(107, 448)
        Me.picAlphaB2.Name = "picAlphaB2"
        Me.picAlphaB2.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaB2.Tag = "6"
        '
        'picAlphaA2
        '
        Me.picAlphaA2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA2.Location = New System.Drawing.Point(16, 448)
        Me.picAlphaA2.Name = "picAlphaA2"
        Me.picAlphaA2.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaA2.Tag = "5"
        '
        'picAlphaD3
        '
        Me.picAlphaD3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD3.Location = New System.Drawing.Point(289, 530)
        Me.picAlphaD3.Name = "picAlphaD3"
        Me.picAlphaD3.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaD3.Tag = "13"
        '
        'picAlphaC3
        '
        Me.picAlphaC3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC3.Location = New System.Drawing.Point(198, 530)
        Me.picAlphaC3.Name = "picAlphaC3"
        Me.picAlphaC3.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaC3.Tag = "12"
        '
        'picAlphaB3
        '
        Me.picAlphaB3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB3.Location = New System.Drawing.Point(107, 530)
        Me.picAlphaB3.Name = "picAlphaB3"
        Me.picAlphaB3.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaB3.Tag = "11"
        '
        'picAlphaA3
        '
        Me.picAlphaA3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA3.Location = New System.Drawing.Point(16, 530)
        Me.picAlphaA3.Name = "picAlphaA3"
        Me.picAlphaA3.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaA3.Tag = "10"
        '
        'picAlphaB4
        '
        Me.picAlphaB4.Location = New System.Drawing.Point(107, 612)
        Me.picAlphaB4.Name = "picAlphaB4"
        Me.picAlphaB4.Size = New System.Drawing.Size(265, 76)
        Me.picAlphaB4.Tag = "16"
        '
        'picAlphaC4
        '
        Me.picAlphaC4.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC4.Location = New System.Drawing.Point(381, 612)
        Me.picAlphaC4.Name = "picAlphaC4"
        Me.picAlphaC4.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaC4.Tag = "17"
        '
        'picAlphaA4
        '
        Me.picAlphaA4.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA4.Location = New System.Drawing.Point(16, 612)
        Me.picAlphaA4.Name = "picAlphaA4"
        Me.picAlphaA4.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaA4.Tag = "15"
        '
        'picSelect
        '
        Me.picSelect.BackColor = System.Drawing.Color.MidnightBlue
        Me.picSelect.Location = New System.Drawing.Point(289, 270)
        Me.picSelect.Name = "picSelect"
        Me.picSelect.Size = New System.Drawing.Size(174, 76)
        Me.picSelect.Tag = "3"
        '
        'picBackspace
        '
        Me.picBackspace.BackColor = System.Drawing.Color.MidnightBlue
        Me.picBackspace.Location = New System.Drawing.Point(16, 270)
        Me.picBackspace.Name = "picBackspace"
        Me.picBackspace.Size = New System.Drawing.Size(174, 76)
        Me.picBackspace.Tag = "2"
        '
        'picCase
        '
        Me.picCase.BackColor = System.Drawing.Color.MidnightBlue
        Me.picCase.Location = New System.Drawing.Point(198, 270)
        Me.picCase.Name = "picCase"
        Me.picCase.Size = New System.Drawing.Size(83, 76)
        Me.picCase.Tag = "1"
        '
        'picSeparator1
        '
        Me.picSeparator1.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator1.Location = New System.Drawing.Point(0, 354)
        Me.picSeparator1.Name = "picSeparator1"
        Me.picSeparator1.Size = New System.Drawing.Size(480, 4)
        '
        'picAlphaE3
        '
        Me.picAlphaE3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE3.Location = New System.Drawing.Point(380, 530)
        Me.picAlphaE3.Name = "picAlphaE3"
        Me.picAlphaE3.Size = New System.Drawing.Size(83, 76)
        Me.picAlphaE3.Tag = "14"
        '
        'txtValue
        '
        Me.txtValue.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtValue.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.txtValue.ForeColor = System.Drawing.Color.White
        Me.txtValue.Location = New System.Drawing.Point(196, 149)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(263, 31)
        Me.txtValue.TabIndex = 28
        Me.txtValue.Text = "default text"
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'picSeparator0
        '
        Me.picSeparator0.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator0.Location = New System.Drawing.Point(0, 258)
        Me.picSeparator0.Name = "picSeparator0"
        Me.picSeparator0.Size = New System.Drawing.Size(480, 4)
        '
        'picQuit
        '
        Me.picQuit.Location = New System.Drawing.Point(16, 708)
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Size = New System.Drawing.Size(216, 76)
        '
        'picValueBack
        '
        Me.picValueBack.BackColor = System.Drawing.Color.MidnightBlue
        Me.picValueBack.Location = New System.Drawing.Point(193, 146)
        Me.picValueBack.Name = "picValueBack"
        Me.picValueBack.Size = New System.Drawing.Size(271, 34)
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'frm_UIAlphaEntry
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.Gray
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picSeparator0)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.txtValue)
        Me.Controls.Add(Me.picAlphaE3)
        Me.Controls.Add(Me.picSeparator1)
        Me.Controls.Add(Me.picSelect)
        Me.Controls.Add(Me.picBackspace)
        Me.Controls.Add(Me.picCase)
        Me.Controls.Add(Me.picAlphaA4)
        Me.Controls.Add(Me.picAlphaC4)
        Me.Controls.Add(Me.picAlphaB4)
        Me.Controls.Add(Me.picAlphaD3)
        Me.Controls.Add(Me.picAlphaC3)
        Me.Controls.Add(Me.picAlphaB3)
        Me.Controls.Add(Me.picAlphaA3)
        Me.Controls.Add(Me.picAlphaE2)
        Me.Controls.Add(Me.picAlphaD2)
        Me.Controls.Add(Me.picAlphaC2)
        Me.Controls.Add(Me.picAlphaB2)
        Me.Controls.Add(Me.picAlphaA2)
        Me.Controls.Add(Me.picAlphaE1)
        Me.Controls.Add(Me.picAlphaD1)
        Me.Controls.Add(Me.picAlphaC1)
        Me.Controls.Add(Me.picAlphaB1)
        Me.Controls.Add(Me.picAlphaA1)
        Me.Controls.Add(Me.picSeparator2)
        Me.Controls.Add(Me.picValueBack)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frm_UIAlphaEntry"
        Me.Text = "Form2"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picSeparator2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaE1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaE2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB4 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC4 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA4 As System.Windows.Forms.PictureBox
    Friend WithEvents picSelect As System.Windows.Forms.PictureBox
    Friend WithEvents picBackspace As System.Windows.Forms.PictureBox
    Friend WithEvents picCase As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaE3 As System.Windows.Forms.PictureBox
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator0 As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picValueBack As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
End Class
