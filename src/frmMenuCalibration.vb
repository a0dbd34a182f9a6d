''' <summary>
''' Calibration menu: span calibration, calibration report and span-due warning interval.
''' </summary>
Public Class frmMenuCalibration
    Inherits frm_UIMenuTemplate
End Class
