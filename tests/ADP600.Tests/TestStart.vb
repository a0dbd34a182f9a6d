Imports System.Globalization
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Brings the program up once for all tests as main does: fonts and bitmaps, then the power-up
''' loader on a fresh data folder, so that every test works on what the program itself loaded.
''' </summary>
Public Module TestStart
    Private started As Boolean

    Public Sub StartProgram()
        If started Then Return
        started = True
        CultureInfo.DefaultThreadCurrentCulture = New CultureInfo("en-GB")
        Thread.CurrentThread.CurrentCulture = CultureInfo.DefaultThreadCurrentCulture
        If IO.Directory.Exists("/SDMemory/ADP600") Then IO.Directory.Delete("/SDMemory/ADP600", True)
        createfonts()
        renderbuttons()
        setupmenuicons()
        init7segbitmaps()
        createpeltiericons()
        Dim loader As New frmPowerUpLoading
        loader.ShowDialog()
    End Sub

    Private ReadOnly samplefile As String = Path.Combine(Path.GetTempPath(), "adp600-test-sample.txt")

    ''' <summary>Puts a sample into the device stand-ins (key=value pairs separated by ";").</summary>
    Public Sub setsample(ByVal text As String)
        Environment.SetEnvironmentVariable("ADP600_SAMPLE", samplefile)
        File.WriteAllText(samplefile, text.Replace(";", vbLf))
        Thread.Sleep(300)
    End Sub

    ''' <summary>The loader, then the instrument switched on as the start does.</summary>
    Public Sub switchedon()
        StartProgram()
        If ftdi_pol_handle = 0 Then
            setsample("angle=0;temperature=20.0;offset=0.05")
            galravelstartup.poweron()
        End If
        Assert.NotEqual(0, ftdi_pol_handle)
        Assert.NotEqual(0, ftdi_tec_handle)
    End Sub

    ''' <summary>A whole read (measurement, zero or span) as the remote command starts it.</summary>
    Public Sub read(ByVal rt As classThreadFullRead.readtypes)
        galravelfullread.Start(rt, False)
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do While galravelfullread.busy And sw.Elapsed.TotalSeconds < 60
            Thread.Sleep(100)
        Loop
        Assert.Equal(classThreadFullRead.stages.finished, galravelfullread.stage)
        Assert.Equal("", galravelfullread.errors)
    End Sub

    ''' <summary>Measures a sample at the given angle with the selected method.</summary>
    Public Sub measure(ByVal angle As Double)
        switchedon()
        setsample("angle=" & angle.ToString(CultureInfo.InvariantCulture) & ";temperature=20.0;offset=0.05")
        read(classThreadFullRead.readtypes.measurement)
    End Sub
End Module
