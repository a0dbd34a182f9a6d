''' <summary>
''' Statistics of a run of readings (record mode measurement_results).
''' </summary>
Public Class frmPrintStatistics
    Inherits System.Windows.Forms.Form
    Public newresult As Boolean
    Public nextresult As Boolean
End Class
