''' <summary>
''' A plain progress bar: the fraction value / maximum filled in ForeColor on BackColor. value may
''' run past maximum; the bar is then full.
''' </summary>
Public Class BSProgressBar
    Inherits Control

    Private _value As Single
    Private _maximum As Integer = 100

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Public Property maximum() As Integer
        Get
            Return _maximum
        End Get
        Set(ByVal v As Integer)
            _maximum = Math.Max(1, v)
            Invalidate()
        End Set
    End Property

    Public Property value() As Single
        Get
            Return _value
        End Get
        Set(ByVal v As Single)
            _value = Math.Max(0, Math.Min(v, _maximum))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        e.Graphics.Clear(BackColor)
        e.Graphics.FillRectangle(New SolidBrush(ForeColor), 0, 0, CInt(Width * _value / _maximum), Height)
    End Sub
End Class
