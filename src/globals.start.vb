Imports Microsoft.WindowsCE.Forms

''' <summary>
''' The part of globals that the start needs: the measurement display on screen, the serial port,
''' and the fonts that every screen draws with.
''' </summary>
Partial Module globals

    ''' <summary>
    ''' The measurement display on screen. The measuring thread reaches it through this variable,
    ''' because a default instance would be a new form on that thread.
    ''' </summary>
    Public frmMeasDisp As frmMeasurementDisplay

    ''' <summary>The PDF writer of every report.</summary>
    Public pdfoutput As New classpdfoutput

    ''' <summary>
    ''' Serial port for the printer, the CSV output and remote commands. Its name is the setting
    ''' ADP600_SERIALPORT (COM1 on the instrument); it stays closed when the port cannot be opened.
    ''' </summary>
    Public ComPort1 As New System.IO.Ports.SerialPort(If(Environment.GetEnvironmentVariable("ADP600_SERIALPORT"), "COM1"), 9600)

    ''' <summary>
    ''' Where the UDP CSV output goes: the broadcast address given, unless the setting
    ''' ADP600_CSVADDRESS names another (this machine, for runs and tests).
    ''' </summary>
    Public Function csvaddress(ByVal broadcast() As Byte) As Net.IPAddress
        Dim setting As String = Environment.GetEnvironmentVariable("ADP600_CSVADDRESS")
        If setting <> "" Then Return Net.IPAddress.Parse(setting)
        Return New Net.IPAddress(broadcast)
    End Function

    Public Sub createfonts()
        ftmenubutton = CreateFont(stdfontface, stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
        ftmenuvalue = CreateFont(stdfontface, stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
        ftsmallnarrowfont = CreateFont(stdnarrowfontface, stdfontsize - 4, LogFontWeight.Normal, LogFontQuality.ClearType)
        ftsmallfontnotbold = CreateFont(stdfontface, stdfontsize - 4, LogFontWeight.Normal, LogFontQuality.ClearType)
        ftboldarial = CreateFont("Arial", stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
        ftregulararial = CreateFont("Arial", stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
        ftmenuwesternbutton = CreateFont(stdwestfontface, stdfontsize, LogFontWeight.Bold, LogFontQuality.ClearType)
        ftmenuwesternvalue = CreateFont(stdwestfontface, stdfontsize, LogFontWeight.Normal, LogFontQuality.ClearType)
    End Sub

    ''' <summary>Opens the serial port, switches the instrument on and starts the header clock.</summary>
    Public Sub poweron()
        If Not ComPort1.IsOpen Then
            Try
                ComPort1.Open()
            Catch ex As Exception
            End Try
        End If
        galravelstartup.poweron()
        frmBlankScreen.timerDrawInfoHeader.Enabled = True
    End Sub

    ''' <summary>
    ''' Switches the instrument off after the display closed: the devices, the remote-command
    ''' server (the loader starts it again at the next power-on) and the serial port.
    ''' </summary>
    Public Sub poweroff()
        galravelstartup.poweroff()
        TCPServerStop()
        If ComPort1.IsOpen Then ComPort1.Close()
    End Sub

End Module
