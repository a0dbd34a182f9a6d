Public Class frm_UIMethodNumEntry
    Inherits System.Windows.Forms.Form
End Class
