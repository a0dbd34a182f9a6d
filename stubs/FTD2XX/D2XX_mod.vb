' Stand-in for the FTDI D2XX driver module.
Public Module D2XX_mod
    Public Enum FT_STATUS
        FT_OK = 0
        FT_INVALID_HANDLE = 1
        FT_DEVICE_NOT_FOUND = 2
        FT_DEVICE_NOT_OPENED = 3
        FT_IO_ERROR = 4
        FT_OTHER_ERROR = 18
    End Enum
End Module
