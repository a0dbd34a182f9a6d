Imports System.Globalization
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
End Module
