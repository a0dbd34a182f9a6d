Public Class frm_UIIPAddressEntry
    Inherits System.Windows.Forms.Form
End Class
