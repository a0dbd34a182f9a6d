Public Class classmsgpopup
End Class
