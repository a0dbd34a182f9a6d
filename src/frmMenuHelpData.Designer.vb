<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuHelpData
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMenuHelpData))
        Me.picHeader = New System.Windows.Forms.PictureBox
        Me.picHome = New System.Windows.Forms.PictureBox
        Me.picSeparator = New System.Windows.Forms.PictureBox
        Me.picQuit = New System.Windows.Forms.PictureBox
        Me.picPrint = New System.Windows.Forms.PictureBox
        Me.picAddInfo = New System.Windows.Forms.PictureBox
        Me.SuspendLayout()
        '
        'picHeader
        '
        Me.picHeader.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(64, Byte), Integer))
        resources.ApplyResources(Me.picHeader, "picHeader")
        Me.picHeader.Name = "picHeader"
        '
        'picHome
        '
        resources.ApplyResources(Me.picHome, "picHome")
        Me.picHome.Name = "picHome"
        '
        'picSeparator
        '
        Me.picSeparator.BackColor = System.Drawing.Color.FromArgb(CType(CType(45, Byte), Integer), CType(CType(45, Byte), Integer), CType(CType(124, Byte), Integer))
        resources.ApplyResources(Me.picSeparator, "picSeparator")
        Me.picSeparator.Name = "picSeparator"
        '
        'picQuit
        '
        resources.ApplyResources(Me.picQuit, "picQuit")
        Me.picQuit.Name = "picQuit"
        Me.picQuit.Tag = "-1"
        '
        'picPrint
        '
        resources.ApplyResources(Me.picPrint, "picPrint")
        Me.picPrint.Name = "picPrint"
        Me.picPrint.Tag = "0"
        '
        'picAddInfo
        '
        resources.ApplyResources(Me.picAddInfo, "picAddInfo")
        Me.picAddInfo.Name = "picAddInfo"
        Me.picAddInfo.Tag = "0"
        '
        'frmMenuHelpData
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        resources.ApplyResources(Me, "$this")
        Me.ControlBox = False
        Me.Controls.Add(Me.picAddInfo)
        Me.Controls.Add(Me.picPrint)
        Me.Controls.Add(Me.picHome)
        Me.Controls.Add(Me.picSeparator)
        Me.Controls.Add(Me.picQuit)
        Me.Controls.Add(Me.picHeader)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "frmMenuHelpData"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents picHeader As System.Windows.Forms.PictureBox
    Friend WithEvents picHome As System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As System.Windows.Forms.PictureBox
    Friend WithEvents picPrint As System.Windows.Forms.PictureBox
    Friend WithEvents picAddInfo As System.Windows.Forms.PictureBox
End Class
