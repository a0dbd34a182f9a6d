''' <summary>
''' Detail view of the saved result that frmMenuDataSaved loaded into loadedresult.
''' </summary>
Public Class frmMenuDataSavedResult
    Inherits System.Windows.Forms.Form
End Class
