Partial Public Module colourandconnect
    Public Class usbdisk
    End Class
End Module
