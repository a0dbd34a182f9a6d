Imports System.IO
Imports System.Threading

''' <summary>
''' The instrument through the program's own classes over the device stand-ins: the instrument
''' switched on, zero against a blank, samples read at two angles in the angular and the sugar
''' scale, and the board's self-test.
''' </summary>
Public Class InstrumentTests
    <Fact>
    Public Sub PowerOnReadsBoardVersionAndHomes()
        switchedon()
        Assert.Equal("37-673.1.2D", polversion)
        Assert.Equal(classGalraVel.statuses.idle, galravel.status)
        Assert.Equal(1, CInt(galravel.lampstatus))
        Assert.Equal(0, CInt(optics.autozero))
        Assert.True(galravelstartup.status >= 1)
        ' A write to a board whose handle is gone reports the driver's failure.
        Dim handle As Integer = ftdi_pol_handle
        ftdi_pol_handle = handle + 100
        Try
            Assert.NotEqual(FT_STATUS.FT_OK, galravel.commwrite("[H]"))
        Finally
            ftdi_pol_handle = handle
        End Try

        ' A tag held to the RFID reader comes in once.
        Dim tag As String = ""
        ftdi.PurgeRFID(ftdi_rfid_handle)
        setsample("angle=0;temperature=20.0;offset=0.05;tag=04A1B2C3")
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do Until ftdi.ReadRFID(ftdi_rfid_handle, tag) Or sw.Elapsed.TotalSeconds > 5
            Thread.Sleep(100)
        Loop
        Assert.Equal("04A1B2C3", tag)
        Assert.False(ftdi.ReadRFID(ftdi_rfid_handle, tag))
    End Sub

    <Fact>
    Public Sub ZeroThenSamplesAtTwoAnglesReadBackInBothScales()
        switchedon()
        Dim m As classmethods.classmethod = methods.items(methods.selected)
        Dim keep As New classmethods.classmethod
        methods.copycontents(m, keep)
        Try
            m.scale = "angular (°a)" : m.tc = "none" : m.scans = 2 : m.multi = 1 : m.range = 3
            m.stability.mode = classmethods.classmethod.classstability.STABNONE

            ' Zero against a blank: the instrument's own offset of 0.05° goes into the zero constant.
            setsample("angle=0;temperature=20.0;offset=0.05")
            Dim before As Double = optics.newcalib.returncalibwavelen(m.wavelength).current_zero_const
            read(classThreadFullRead.readtypes.zero)
            Dim calib As optics.classcalib.classcalibwavelen = optics.newcalib.returncalibwavelen(m.wavelength)
            Assert.Equal(-0.05, calib.current_zero_const, 4)
            Assert.NotEqual(before, calib.current_zero_const)
            Assert.Equal(0.0, result.average.reading, 3)

            For Each angle As Double In New Double() {12.345, -45.678}
                setsample("angle=" & angle.ToString(Globalization.CultureInfo.InvariantCulture) & ";temperature=20.0;offset=0.05")
                m.scale = "angular (°a)"
                read(classThreadFullRead.readtypes.measurement)
                Assert.Equal(classresult.actions.valid, CType(result.saved, classresult.actions))
                Assert.Equal(2, result.source.Count)
                Assert.Equal(angle, result.average.reading, 3)
                Assert.Equal(20.0, result.average.temp(0), 1)

                ' The sugar scale: 100 °Z is the rotation of the normal quartz, 34.626 °A at 589.44 nm.
                m.scale = "iss (°z)"
                read(classThreadFullRead.readtypes.measurement)
                Assert.InRange(result.average.reading, angle * 100 / 34.626 - 0.02, angle * 100 / 34.626 + 0.02)
            Next
        Finally
            methods.copycontents(keep, m)
        End Try
    End Sub

    <Fact>
    Public Sub ResultCopyKeepsEveryConstantAndRecalculatesItself()
        measure(10)
        Dim consts() As Double = {1, 2, 3, 4, 5, 6, 7}
        Dim copy As New classresult(methods.items(methods.selected), New Double(6) {})
        copy.copycontents(New classresult(methods.items(methods.selected), consts))
        Assert.Equal(7.0, copy.eqconsts(6))
        ' A copy shown in the sugar scale is recalculated on its own; the last result stays.
        Dim reading As Double = result.average.reading
        copy.copycontents(result)
        copy.method.scale = "iss (°z)"
        copy.recalc(classresult.readtypes.measurement)
        Assert.Equal(reading * 100 / 34.626, copy.average.reading, 2)
        Assert.Equal(reading, result.average.reading)
    End Sub

    <Fact>
    Public Sub DiagnosticsFailWhenAValueIsOutOfRange()
        switchedon()
        setsample("angle=0;temperature=20.0")
        Assert.True(rundiagnostics())
        Assert.Equal(classThreadPolDiagnostics.STATUSES.passed, galravelDiagnotic.status)
        ' A lamp supply of 6.5 V is out of its 5.8-6.4 V range: bit 9 of the fail code.
        setsample("angle=0;temperature=20.0;diag9=6.5")
        Assert.True(rundiagnostics())
        Assert.Equal(classThreadPolDiagnostics.STATUSES.failed, galravelDiagnotic.status)
        Assert.Equal(512L, galravelDiagnotic.result)
        Assert.Contains("*** FAILED ***", galravelDiagnotic.reply)
    End Sub

    Private Shared Function rundiagnostics() As Boolean
        If Not galravelDiagnotic.start(False) Then Return False
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do While galravelDiagnotic.status < classThreadPolDiagnostics.STATUSES.finished And sw.Elapsed.TotalSeconds < 60
            Thread.Sleep(100)
        Loop
        Do While galravelDiagnotic.status = classThreadPolDiagnostics.STATUSES.finished And sw.Elapsed.TotalSeconds < 60
            Thread.Sleep(50)
        Loop
        Return True
    End Function
End Class
