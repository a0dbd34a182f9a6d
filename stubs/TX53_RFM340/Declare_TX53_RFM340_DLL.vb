' Stand-in for the board support DLL of the instrument's processor board.
Public Class Declare_TX53_RFM340_DLL
End Class
