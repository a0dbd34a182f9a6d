Public Class frm_UIListDialog
    Inherits System.Windows.Forms.Form
End Class
