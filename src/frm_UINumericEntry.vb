Public Class frm_UINumericEntry
    Inherits System.Windows.Forms.Form
End Class
