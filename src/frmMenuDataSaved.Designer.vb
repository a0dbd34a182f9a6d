<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuDataSaved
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMenuDataSaved))
        Me.labStatus = New System.Windows.Forms.Label
        Me.listviewResults = New System.Windows.Forms.ListView
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picDown = New System.Windows.Forms.PictureBox
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picOption = New System.Windows.Forms.PictureBox
        Me.picUp = New System.Windows.Forms.PictureBox
        Me.picHourglass = New System.Windows.Forms.PictureBox
        Me.picPopup = New System.Windows.Forms.PictureBox
        Me.picView = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'labStatus
        '
        Me.labStatus.ForeColor = System.Drawing.Color.White
        Me.labStatus.Location = New System.Drawing.Point(3, 585)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(463, 22)
        Me.labStatus.Text = "Selected Result:  1 of 15yg"
        Me.labStatus.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'listviewResults
        '
        Me.listviewResults.Enabled = False
        Me.listviewResults.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.listviewResults.FullRowSelect = True
        Me.listviewResults.MultiSelect = False
        AddHandler Me.listviewResults.ItemSelectionChanged, AddressOf showselectedrow
        Me.listviewResults.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.listviewResults.Location = New System.Drawing.Point(0, 77)
        Me.listviewResults.Name = "listviewResults"
        Me.listviewResults.Size = New System.Drawing.Size(480, 504)
        Me.listviewResults.TabIndex = 6
        Me.listviewResults.View = System.Windows.Forms.View.Details
        '
        'picHome
        '
        Me.picHome.Location = New System.Drawing.Point(248, 708)
        Me.picHome.Name = "picHome"
        Me.picHome.Size = New System.Drawing.Size(216, 76)
        '
        'picDown
        '
        Me.picDown.Location = New System.Drawing.Point(364, 611)
        Me.picDown.Name = "picDown"
        Me.picDown.Size = New System.Drawing.Size(100, 76)
        Me.picDown.Tag = "0"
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
        'picOption
        '
        Me.picOption.Location = New System.Drawing.Point(16, 611)
        Me.picOption.Name = "picOption"
        Me.picOption.Size = New System.Drawing.Size(100, 76)
        Me.picOption.Tag = "0"
        '
        'picUp
        '
        Me.picUp.Location = New System.Drawing.Point(248, 611)
        Me.picUp.Name = "picUp"
        Me.picUp.Size = New System.Drawing.Size(100, 76)
        Me.picUp.Tag = "0"
        '
        'picHourglass
        '
        Me.picHourglass.Image = CType(resources.GetObject("picHourglass.Image"), System.Drawing.Image)
        Me.picHourglass.Location = New System.Drawing.Point(307, 449)
        Me.picHourglass.Name = "picHourglass"
        Me.picHourglass.Size = New System.Drawing.Size(73, 73)
        Me.picHourglass.Visible = False
        '
        'picPopup
        '
        Me.picPopup.BackColor = System.Drawing.Color.Gray
        Me.picPopup.Location = New System.Drawing.Point(50, 350)
        Me.picPopup.Name = "picPopup"
        Me.picPopup.Size = New System.Drawing.Size(380, 73)
        '
        'picView
        '
        Me.picView.Location = New System.Drawing.Point(132, 611)
        Me.picView.Name = "picView"
        Me.picView.Size = New System.Drawing.Size(100, 76)
        Me.picView.Tag = "0"
        '
        'frmMenuDataSaved
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.Controls.Add(Me.picView)
        Me.Controls.Add(Me.picHourglass)
        Me.Controls.Add(Me.picPopup)
        Me.Controls.Add(Me.picUp)
        Me.Controls.Add(Me.picOption)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picDown)
        Me.Controls.Add(Me.picHeader)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.listviewResults)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMenuDataSaved"
        Me.Text = "frmGridViewer"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents listviewResults As System.Windows.Forms.ListView
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picDown As System.Windows.Forms.PictureBox
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picOption As System.Windows.Forms.PictureBox
    Friend WithEvents picUp As System.Windows.Forms.PictureBox
    Friend WithEvents picHourglass As System.Windows.Forms.PictureBox
    Friend WithEvents picPopup As System.Windows.Forms.PictureBox
    Friend WithEvents picView As System.Windows.Forms.PictureBox
End Class
