Public Class frm_UIListOptDialog
    Inherits System.Windows.Forms.Form
End Class
