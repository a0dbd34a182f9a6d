<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMenuDataSavedOptions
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
        Me.SuspendLayout()
        '
        'frmMenuToolsSavedOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(480, 800)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMenuToolsSavedOptions"
        Me.Text = "frmMenuToolsSavedOptions"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents picHeader As New System.Windows.Forms.PictureBox
    Friend WithEvents picQuit As New System.Windows.Forms.PictureBox
    Friend WithEvents picHome As New System.Windows.Forms.PictureBox
    Friend WithEvents picSeparator As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu0 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu1 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu2 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu3 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu4 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu5 As New System.Windows.Forms.PictureBox
    Friend WithEvents picMenu6 As New System.Windows.Forms.PictureBox

End Class
