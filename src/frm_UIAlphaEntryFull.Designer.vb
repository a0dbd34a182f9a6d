<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frm_UIAlphaEntryFull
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
        Me.picSeparator0 = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.txtValue = New System.Windows.Forms.TextBox
        Me.picAlphaE3 = New System.Windows.Forms.PictureBox
        Me.picSeparator1 = New System.Windows.Forms.PictureBox
        Me.picSelect = New System.Windows.Forms.PictureBox
        Me.picBackspace = New System.Windows.Forms.PictureBox
        Me.picCase = New System.Windows.Forms.PictureBox
        Me.picAlphaA4 = New System.Windows.Forms.PictureBox
        Me.picAlphaC4 = New System.Windows.Forms.PictureBox
        Me.picAlphaB4 = New System.Windows.Forms.PictureBox
        Me.picAlphaD3 = New System.Windows.Forms.PictureBox
        Me.picAlphaC3 = New System.Windows.Forms.PictureBox
        Me.picAlphaB3 = New System.Windows.Forms.PictureBox
        Me.picAlphaA3 = New System.Windows.Forms.PictureBox
        Me.picAlphaE2 = New System.Windows.Forms.PictureBox
        Me.picAlphaD2 = New System.Windows.Forms.PictureBox
        Me.picAlphaC2 = New System.Windows.Forms.PictureBox
        Me.picAlphaB2 = New System.Windows.Forms.PictureBox
        Me.picAlphaA2 = New System.Windows.Forms.PictureBox
        Me.picAlphaE1 = New System.Windows.Forms.PictureBox
        Me.picAlphaD1 = New System.Windows.Forms.PictureBox
        Me.picAlphaC1 = New System.Windows.Forms.PictureBox
        Me.picAlphaB1 = New System.Windows.Forms.PictureBox
        Me.picAlphaA1 = New System.Windows.Forms.PictureBox
        Me.picSeparator2 = New System.Windows.Forms.PictureBox
        Me.picValueBack = New System.Windows.Forms.PictureBox
        Me.picAlphaJ1 = New System.Windows.Forms.PictureBox
        Me.picAlphaI1 = New System.Windows.Forms.PictureBox
        Me.picAlphaH1 = New System.Windows.Forms.PictureBox
        Me.picAlphaG1 = New System.Windows.Forms.PictureBox
        Me.picAlphaF1 = New System.Windows.Forms.PictureBox
        Me.picAlphaJ3 = New System.Windows.Forms.PictureBox
        Me.picAlphaI3 = New System.Windows.Forms.PictureBox
        Me.picAlphaH3 = New System.Windows.Forms.PictureBox
        Me.picAlphaG3 = New System.Windows.Forms.PictureBox
        Me.picAlphaF3 = New System.Windows.Forms.PictureBox
        Me.picAlphaJ2 = New System.Windows.Forms.PictureBox
        Me.picAlphaI2 = New System.Windows.Forms.PictureBox
        Me.picAlphaH2 = New System.Windows.Forms.PictureBox
        Me.picAlphaG2 = New System.Windows.Forms.PictureBox
        Me.picAlphaF2 = New System.Windows.Forms.PictureBox
        Me.picCharset = New System.Windows.Forms.PictureBox
        Me.picNumA1 = New System.Windows.Forms.PictureBox
        Me.picNumB1 = New System.Windows.Forms.PictureBox
        Me.picNumC1 = New System.Windows.Forms.PictureBox
        Me.picNumD1 = New System.Windows.Forms.PictureBox
        Me.picNumE1 = New System.Windows.Forms.PictureBox
        Me.picNumE2 = New System.Windows.Forms.PictureBox
        Me.picNumD2 = New System.Windows.Forms.PictureBox
        Me.picNumC2 = New System.Windows.Forms.PictureBox
        Me.picNumB2 = New System.Windows.Forms.PictureBox
        Me.picNumA2 = New System.Windows.Forms.PictureBox
        Me.picNumE3 = New System.Windows.Forms.PictureBox
        Me.picNumD3 = New System.Windows.Forms.PictureBox
        Me.picNumC3 = New System.Windows.Forms.PictureBox
        Me.picNumB3 = New System.Windows.Forms.PictureBox
        Me.picNumA3 = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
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
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        Me.picHeader.Location = New System.Drawing.Point(0, 0)
        Me.picHeader.Name = "picHeader"
        Me.picHeader.Size = New System.Drawing.Size(480, 78)
        '
        'txtValue
        '
        Me.txtValue.BackColor = System.Drawing.Color.MidnightBlue
        Me.txtValue.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtValue.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Regular)
        Me.txtValue.ForeColor = System.Drawing.Color.White
        Me.txtValue.Location = New System.Drawing.Point(196, 152)
        Me.txtValue.Name = "txtValue"
        Me.txtValue.Size = New System.Drawing.Size(263, 31)
        Me.txtValue.TabIndex = 57
        Me.txtValue.Text = "default text"
        '
        'picAlphaE3
        '
        Me.picAlphaE3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE3.Location = New System.Drawing.Point(196, 530)
        Me.picAlphaE3.Name = "picAlphaE3"
        Me.picAlphaE3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaE3.Tag = "14"
        '
        'picSeparator1
        '
        Me.picSeparator1.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator1.Location = New System.Drawing.Point(0, 354)
        Me.picSeparator1.Name = "picSeparator1"
        Me.picSeparator1.Size = New System.Drawing.Size(480, 4)
        '
        'picSelect
        '
        Me.picSelect.BackColor = System.Drawing.Color.MidnightBlue
        Me.picSelect.Location = New System.Drawing.Point(287, 270)
        Me.picSelect.Name = "picSelect"
        Me.picSelect.Size = New System.Drawing.Size(176, 76)
        Me.picSelect.Tag = "3"
        '
        'picBackspace
        '
        Me.picBackspace.BackColor = System.Drawing.Color.MidnightBlue
        Me.picBackspace.Location = New System.Drawing.Point(16, 270)
        Me.picBackspace.Name = "picBackspace"
        Me.picBackspace.Size = New System.Drawing.Size(82, 76)
        Me.picBackspace.Tag = "2"
        '
        'picCase
        '
        Me.picCase.BackColor = System.Drawing.Color.MidnightBlue
        Me.picCase.Location = New System.Drawing.Point(106, 270)
        Me.picCase.Name = "picCase"
        Me.picCase.Size = New System.Drawing.Size(82, 76)
        Me.picCase.Tag = "1"
        '
        'picAlphaA4
        '
        Me.picAlphaA4.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA4.Location = New System.Drawing.Point(16, 612)
        Me.picAlphaA4.Name = "picAlphaA4"
        Me.picAlphaA4.Size = New System.Drawing.Size(82, 76)
        Me.picAlphaA4.Tag = "15"
        '
        'picAlphaC4
        '
        Me.picAlphaC4.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC4.Location = New System.Drawing.Point(376, 612)
        Me.picAlphaC4.Name = "picAlphaC4"
        Me.picAlphaC4.Size = New System.Drawing.Size(82, 76)
        Me.picAlphaC4.Tag = "17"
        '
        'picAlphaB4
        '
        Me.picAlphaB4.Location = New System.Drawing.Point(106, 612)
        Me.picAlphaB4.Name = "picAlphaB4"
        Me.picAlphaB4.Size = New System.Drawing.Size(262, 76)
        Me.picAlphaB4.Tag = "16"
        '
        'picAlphaD3
        '
        Me.picAlphaD3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD3.Location = New System.Drawing.Point(151, 530)
        Me.picAlphaD3.Name = "picAlphaD3"
        Me.picAlphaD3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaD3.Tag = "13"
        '
        'picAlphaC3
        '
        Me.picAlphaC3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC3.Location = New System.Drawing.Point(106, 530)
        Me.picAlphaC3.Name = "picAlphaC3"
        Me.picAlphaC3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaC3.Tag = "12"
        '
        'picAlphaB3
        '
        Me.picAlphaB3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB3.Location = New System.Drawing.Point(61, 530)
        Me.picAlphaB3.Name = "picAlphaB3"
        Me.picAlphaB3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaB3.Tag = "11"
        '
        'picAlphaA3
        '
        Me.picAlphaA3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA3.Location = New System.Drawing.Point(16, 530)
        Me.picAlphaA3.Name = "picAlphaA3"
        Me.picAlphaA3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaA3.Tag = "10"
        '
        'picAlphaE2
        '
        Me.picAlphaE2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE2.Location = New System.Drawing.Point(196, 448)
        Me.picAlphaE2.Name = "picAlphaE2"
        Me.picAlphaE2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaE2.Tag = "9"
        '
        'picAlphaD2
        '
        Me.picAlphaD2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD2.Location = New System.Drawing.Point(151, 448)
        Me.picAlphaD2.Name = "picAlphaD2"
        Me.picAlphaD2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaD2.Tag = "8"
        '
        'picAlphaC2
        '
        Me.picAlphaC2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC2.Location = New System.Drawing.Point(106, 448)
        Me.picAlphaC2.Name = "picAlphaC2"
        Me.picAlphaC2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaC2.Tag = "7"
        '
        'picAlphaB2
        '
        Me.picAlphaB2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB2.Location = New System.Drawing.Point(61, 448)
        Me.picAlphaB2.Name = "picAlphaB2"
        Me.picAlphaB2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaB2.Tag = "6"
        '
        'picAlphaA2
        '
        Me.picAlphaA2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA2.Location = New System.Drawing.Point(16, 448)
        Me.picAlphaA2.Name = "picAlphaA2"
        Me.picAlphaA2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaA2.Tag = "5"
        '
        'picAlphaE1
        '
        Me.picAlphaE1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaE1.Location = New System.Drawing.Point(196, 366)
        Me.picAlphaE1.Name = "picAlphaE1"
        Me.picAlphaE1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaE1.Tag = "4"
        '
        'picAlphaD1
        '
        Me.picAlphaD1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaD1.Location = New System.Drawing.Point(151, 366)
        Me.picAlphaD1.Name = "picAlphaD1"
        Me.picAlphaD1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaD1.Tag = "3"
        '
        'picAlphaC1
        '
        Me.picAlphaC1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaC1.Location = New System.Drawing.Point(106, 366)
        Me.picAlphaC1.Name = "picAlphaC1"
        Me.picAlphaC1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaC1.Tag = "2"
        '
        'picAlphaB1
        '
        Me.picAlphaB1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaB1.Location = New System.Drawing.Point(61, 366)
        Me.picAlphaB1.Name = "picAlphaB1"
        Me.picAlphaB1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaB1.Tag = "1"
        '
        'picAlphaA1
        '
        Me.picAlphaA1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaA1.Location = New System.Drawing.Point(16, 366)
        Me.picAlphaA1.Name = "picAlphaA1"
        Me.picAlphaA1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaA1.Tag = "0"
        '
        'picSeparator2
        '
        Me.picSeparator2.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        Me.picSeparator2.Location = New System.Drawing.Point(0, 696)
        Me.picSeparator2.Name = "picSeparator2"
        Me.picSeparator2.Size = New System.Drawing.Size(480, 4)
        '
        'picValueBack
        '
        Me.picValueBack.BackColor = System.Drawing.Color.MidnightBlue
        Me.picValueBack.Location = New System.Drawing.Point(193, 146)
        Me.picValueBack.Name = "picValueBack"
        Me.picValueBack.Size = New System.Drawing.Size(271, 34)
        '
        'picAlphaJ1
        '
        Me.picAlphaJ1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaJ1.Location = New System.Drawing.Point(421, 366)
        Me.picAlphaJ1.Name = "picAlphaJ1"
        Me.picAlphaJ1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaJ1.Tag = "4"
        '
        'picAlphaI1
        '
        Me.picAlphaI1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaI1.Location = New System.Drawing.Point(376, 366)
        Me.picAlphaI1.Name = "picAlphaI1"
        Me.picAlphaI1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaI1.Tag = "3"
        '
        'picAlphaH1
        '
        Me.picAlphaH1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaH1.Location = New System.Drawing.Point(331, 366)
        Me.picAlphaH1.Name = "picAlphaH1"
        Me.picAlphaH1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaH1.Tag = "2"
        '
        'picAlphaG1
        '
        Me.picAlphaG1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaG1.Location = New System.Drawing.Point(286, 366)
        Me.picAlphaG1.Name = "picAlphaG1"
        Me.picAlphaG1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaG1.Tag = "1"
        '
        'picAlphaF1
        '
        Me.picAlphaF1.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaF1.Location = New System.Drawing.Point(241, 366)
        Me.picAlphaF1.Name = "picAlphaF1"
        Me.picAlphaF1.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaF1.Tag = "0"
        '
        'picAlphaJ3
        '
        Me.picAlphaJ3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaJ3.Location = New System.Drawing.Point(421, 530)
        Me.picAlphaJ3.Name = "picAlphaJ3"
        Me.picAlphaJ3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaJ3.Tag = "14"
        '
        'picAlphaI3
        '
        Me.picAlphaI3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaI3.Location = New System.Drawing.Point(376, 530)
        Me.picAlphaI3.Name = "picAlphaI3"
        Me.picAlphaI3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaI3.Tag = "13"
        '
        'picAlphaH3
        '
        Me.picAlphaH3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaH3.Location = New System.Drawing.Point(331, 530)
        Me.picAlphaH3.Name = "picAlphaH3"
        Me.picAlphaH3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaH3.Tag = "12"
        '
        'picAlphaG3
        '
        Me.picAlphaG3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaG3.Location = New System.Drawing.Point(286, 530)
        Me.picAlphaG3.Name = "picAlphaG3"
        Me.picAlphaG3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaG3.Tag = "11"
        '
        'picAlphaF3
        '
        Me.picAlphaF3.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaF3.Location = New System.Drawing.Point(241, 530)
        Me.picAlphaF3.Name = "picAlphaF3"
        Me.picAlphaF3.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaF3.Tag = "10"
        '
        'picAlphaJ2
        '
        Me.picAlphaJ2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaJ2.Location = New System.Drawing.Point(421, 448)
        Me.picAlphaJ2.Name = "picAlphaJ2"
        Me.picAlphaJ2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaJ2.Tag = "9"
        '
        'picAlphaI2
        '
        Me.picAlphaI2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaI2.Location = New System.Drawing.Point(376, 448)
        Me.picAlphaI2.Name = "picAlphaI2"
        Me.picAlphaI2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaI2.Tag = "8"
        '
        'picAlphaH2
        '
        Me.picAlphaH2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaH2.Location = New System.Drawing.Point(331, 448)
        Me.picAlphaH2.Name = "picAlphaH2"
        Me.picAlphaH2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaH2.Tag = "7"
        '
        'picAlphaG2
        '
        Me.picAlphaG2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaG2.Location = New System.Drawing.Point(286, 448)
        Me.picAlphaG2.Name = "picAlphaG2"
        Me.picAlphaG2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaG2.Tag = "6"
        '
        'picAlphaF2
        '
        Me.picAlphaF2.BackColor = System.Drawing.Color.MidnightBlue
        Me.picAlphaF2.Location = New System.Drawing.Point(241, 448)
        Me.picAlphaF2.Name = "picAlphaF2"
        Me.picAlphaF2.Size = New System.Drawing.Size(41, 76)
        Me.picAlphaF2.Tag = "5"
        '
        'picCharset
        '
        Me.picCharset.BackColor = System.Drawing.Color.MidnightBlue
        Me.picCharset.Location = New System.Drawing.Point(196, 270)
        Me.picCharset.Name = "picCharset"
        Me.picCharset.Size = New System.Drawing.Size(82, 76)
        Me.picCharset.Tag = "1"
        '
        'picNumA1
        '
        Me.picNumA1.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumA1.Location = New System.Drawing.Point(16, 366)
        Me.picNumA1.Name = "picNumA1"
        Me.picNumA1.Size = New System.Drawing.Size(82, 76)
        Me.picNumA1.Tag = "2"
        '
        'picNumB1
        '
        Me.picNumB1.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumB1.Location = New System.Drawing.Point(106, 366)
        Me.picNumB1.Name = "picNumB1"
        Me.picNumB1.Size = New System.Drawing.Size(82, 76)
        Me.picNumB1.Tag = "2"
        '
        'picNumC1
        '
        Me.picNumC1.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumC1.Location = New System.Drawing.Point(196, 366)
        Me.picNumC1.Name = "picNumC1"
        Me.picNumC1.Size = New System.Drawing.Size(82, 76)
        Me.picNumC1.Tag = "2"
        '
        'picNumD1
        '
        Me.picNumD1.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumD1.Location = New System.Drawing.Point(286, 366)
        Me.picNumD1.Name = "picNumD1"
        Me.picNumD1.Size = New System.Drawing.Size(82, 76)
        Me.picNumD1.Tag = "2"
        '
        'picNumE1
        '
        Me.picNumE1.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumE1.Location = New System.Drawing.Point(376, 366)
        Me.picNumE1.Name = "picNumE1"
        Me.picNumE1.Size = New System.Drawing.Size(82, 76)
        Me.picNumE1.Tag = "2"
        '
        'picNumE2
        '
        Me.picNumE2.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumE2.Location = New System.Drawing.Point(376, 448)
        Me.picNumE2.Name = "picNumE2"
        Me.picNumE2.Size = New System.Drawing.Size(82, 76)
        Me.picNumE2.Tag = "2"
        '
        'picNumD2
        '
        Me.picNumD2.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumD2.Location = New System.Drawing.Point(286, 448)
        Me.picNumD2.Name = "picNumD2"
        Me.picNumD2.Size = New System.Drawing.Size(82, 76)
        Me.picNumD2.Tag = "2"
        '
        'picNumC2
        '
        Me.picNumC2.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumC2.Location = New System.Drawing.Point(196, 448)
        Me.picNumC2.Name = "picNumC2"
        Me.picNumC2.Size = New System.Drawing.Size(82, 76)
        Me.picNumC2.Tag = "2"
        '
        'picNumB2
        '
        Me.picNumB2.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumB2.Location = New System.Drawing.Point(106, 448)
        Me.picNumB2.Name = "picNumB2"
        Me.picNumB2.Size = New System.Drawing.Size(82, 76)
        Me.picNumB2.Tag = "2"
        '
        'picNumA2
        '
        Me.picNumA2.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumA2.Location = New System.Drawing.Point(16, 448)
        Me.picNumA2.Name = "picNumA2"
        Me.picNumA2.Size = New System.Drawing.Size(82, 76)
        Me.picNumA2.Tag = "2"
        '
        'picNumE3
        '
        Me.picNumE3.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumE3.Location = New System.Drawing.Point(376, 530)
        Me.picNumE3.Name = "picNumE3"
        Me.picNumE3.Size = New System.Drawing.Size(82, 76)
        Me.picNumE3.Tag = "2"
        '
        'picNumD3
        '
        Me.picNumD3.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumD3.Location = New System.Drawing.Point(286, 530)
        Me.picNumD3.Name = "picNumD3"
        Me.picNumD3.Size = New System.Drawing.Size(82, 76)
        Me.picNumD3.Tag = "2"
        '
        'picNumC3
        '
        Me.picNumC3.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumC3.Location = New System.Drawing.Point(196, 530)
        Me.picNumC3.Name = "picNumC3"
        Me.picNumC3.Size = New System.Drawing.Size(82, 76)
        Me.picNumC3.Tag = "2"
        '
        'picNumB3
        '
        Me.picNumB3.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumB3.Location = New System.Drawing.Point(106, 530)
        Me.picNumB3.Name = "picNumB3"
        Me.picNumB3.Size = New System.Drawing.Size(82, 76)
        Me.picNumB3.Tag = "2"
        '
        'picNumA3
        '
        Me.picNumA3.BackColor = System.Drawing.Color.DodgerBlue
        Me.picNumA3.Location = New System.Drawing.Point(16, 530)
        Me.picNumA3.Name = "picNumA3"
        Me.picNumA3.Size = New System.Drawing.Size(82, 76)
        Me.picNumA3.Tag = "2"
        '
        'frm_UIAlphaEntryFull
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picCharset)
        Me.Controls.Add(Me.picAlphaJ3)
        Me.Controls.Add(Me.picAlphaI3)
        Me.Controls.Add(Me.picAlphaH3)
        Me.Controls.Add(Me.picAlphaG3)
        Me.Controls.Add(Me.picAlphaF3)
        Me.Controls.Add(Me.picAlphaJ2)
        Me.Controls.Add(Me.picAlphaI2)
        Me.Controls.Add(Me.picAlphaH2)
        Me.Controls.Add(Me.picAlphaG2)
        Me.Controls.Add(Me.picAlphaF2)
        Me.Controls.Add(Me.picAlphaJ1)
        Me.Controls.Add(Me.picAlphaI1)
        Me.Controls.Add(Me.picAlphaH1)
        Me.Controls.Add(Me.picAlphaG1)
        Me.Controls.Add(Me.picAlphaF1)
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
        Me.Controls.Add(Me.picNumE1)
        Me.Controls.Add(Me.picNumD1)
        Me.Controls.Add(Me.picNumC1)
        Me.Controls.Add(Me.picNumB1)
        Me.Controls.Add(Me.picNumA1)
        Me.Controls.Add(Me.picNumE3)
        Me.Controls.Add(Me.picNumD3)
        Me.Controls.Add(Me.picNumC3)
        Me.Controls.Add(Me.picNumB3)
        Me.Controls.Add(Me.picNumA3)
        Me.Controls.Add(Me.picNumE2)
        Me.Controls.Add(Me.picNumD2)
        Me.Controls.Add(Me.picNumC2)
        Me.Controls.Add(Me.picNumB2)
        Me.Controls.Add(Me.picNumA2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frm_UIAlphaEntryFull"
        Me.Text = "frm_UIAlphaEntryFull"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator0 As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents txtValue As System.Windows.Forms.TextBox
    Friend WithEvents picAlphaE3 As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator1 As System.Windows.Forms.PictureBox
    Friend WithEvents picSelect As System.Windows.Forms.PictureBox
    Friend WithEvents picBackspace As System.Windows.Forms.PictureBox
    Friend WithEvents picCase As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA4 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC4 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB4 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaE2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaE1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaD1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaC1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaB1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaA1 As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator2 As System.Windows.Forms.PictureBox
    Friend WithEvents picValueBack As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaJ1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaI1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaH1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaG1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaF1 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaJ3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaI3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaH3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaG3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaF3 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaJ2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaI2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaH2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaG2 As System.Windows.Forms.PictureBox
    Friend WithEvents picAlphaF2 As System.Windows.Forms.PictureBox
    Friend WithEvents picCharset As System.Windows.Forms.PictureBox
    Friend WithEvents picNumA1 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumB1 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumC1 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumD1 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumE1 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumE2 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumD2 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumC2 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumB2 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumA2 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumE3 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumD3 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumC3 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumB3 As System.Windows.Forms.PictureBox
    Friend WithEvents picNumA3 As System.Windows.Forms.PictureBox
End Class
