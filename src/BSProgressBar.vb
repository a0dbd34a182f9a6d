Public Class BSProgressBar
    Inherits Control
End Class
