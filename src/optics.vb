Imports System.Globalization

''' <summary>
''' The optics around a reading: the auto-zero flags and what clears them, the zero and span
''' calibration per wavelength, the conversion of degrees into a scale, the method limits and the
''' collected results of a statistics run.
''' </summary>
Public Module optics

    ''' <summary>
    ''' Why Read must wait (bits of classoptics.autozerobits): the display shows the wait panel and
    ''' refuses Read and the remote read while any bit is set. autozerocheck clears them.
    ''' </summary>
    Public autozero As Byte = 0

    Public Enum autozeroitems As Byte
        hit_tempchange = 2
        doneafterstabilised = 8
    End Enum

    Public Class classoptics
        Public Enum autozerobits As Byte
            at1 = 1             ' the instrument is switching on: homing before the first reading
            at3 = 2             ' the set temperature changed: zero once it has settled
            machineoff = 4      ' the settings (wavelength) changed: filter and homing
            peltierrunning = 8  ' the temperature has settled after the change
        End Enum
    End Class

    Public newcalib As New classcalib
    Public statresults As New classstatresults

    ''' <summary>
    ''' Runs the homing or zero the auto-zero flags ask for, once no read is running, and clears the
    ''' flags. A set temperature change is zeroed only with auto calibration on, after the Peltier
    ''' has settled (calcstatus sets doneafterstabilised); otherwise its flag is simply dropped.
    ''' </summary>
    Public Sub autozerocheck()
        If autozero = 0 Or galravelfullread.busy Or (autozero And classoptics.autozerobits.at1) <> 0 Then Exit Sub
        If (autozero And classoptics.autozerobits.machineoff) <> 0 Then
            ' busy keeps the display's vital-signs check off the board meanwhile.
            galravelfullread.busy = True
            galravelfullread.changefilter(methods.items(methods.selected).wavelength, True)
            galravelfullread.busy = False
            autozero = autozero And Not classoptics.autozerobits.machineoff
        End If
        If (autozero And autozeroitems.hit_tempchange) <> 0 Then
            If config.service.autocalib = 0 Or ftdi_pol_handle = 0 Then
                autozero = autozero And Not (autozeroitems.hit_tempchange Or autozeroitems.doneafterstabilised)
            ElseIf (autozero And autozeroitems.doneafterstabilised) <> 0 Then
                ' The full read clears both flags when the zero has been taken.
                galravelfullread.Start(classThreadFullRead.readtypes.zero, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets limitcount and the limit bits of a measured average: bit k of limlo (limhi) when the
    ''' parameter of limit k lies below its lower (above its upper) value.
    ''' </summary>
    Public Sub checklimits(ByVal avg As classresult.classreading, ByVal m As classmethods.classmethod)
        Dim v As Double
        avg.limitcount = 0 : avg.limlo = 0 : avg.limhi = 0
        For k As Integer = 0 To m.limits.items.Count - 1
            With m.limits.items(k)
                Select Case .parameter
                    Case classmethods.classmethod.classlimits.parameters.reading : v = avg.reading
                    Case classmethods.classmethod.classlimits.parameters.temp : v = avg.temp(0)
                    Case classmethods.classmethod.classlimits.parameters.quality : v = avg.od
                    Case Else : Continue For
                End Select
                avg.limitcount += 1
                If v < .lower Then avg.limlo = avg.limlo Or CByte(1 << k)
                If v > .upper Then avg.limhi = avg.limhi Or CByte(1 << k)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Degrees (angular scale) into the scale at scaleindex. The sugar scales take 100 °Z for the
    ''' rotation of the normal quartz, 34.626 °A (at 589.44 nm); every other scale reads degrees.
    ''' </summary>
    Public Function rescaleri(ByVal deg As Double, ByVal scaleindex As Integer) As Double
        If scaleindex < 0 OrElse scaleindex >= scales.items.Count Then Return deg
        Select Case scales.items(scaleindex).equation
            Case 101, 104 : Return deg * 100.0 / 34.626
            Case Else : Return deg
        End Select
    End Function

    ''' <summary>
    ''' Factor from a sugar reading (°Z) to pol % for a solution of the given Brix: the normal weight
    ''' (26 g in 100 cm3) over the solution's weight, 99.718 times its density, where the density
    ''' (kg/m3) is the same polynomial in Brix/100 as the purity equation uses.
    ''' </summary>
    Public Function sapurityfactorlookup(ByVal brix As Double) As Double
        Dim a() As Double = {998.203, 384.588, 141.97, 12.6678, 51.7883, -37.3002}
        Dim f As Double = brix / 100, density As Double = 0
        For i As Integer = 0 To 5
            density += a(i) * f ^ i
        Next
        Return 26.0 / (99.718 * density / 1000.0)
    End Function

    ''' <summary>
    ''' Zero and span constants per wavelength with date, user and batch, kept in the sensor
    ''' database (table calibration). A wavelength never calibrated reads "factory set": zero 0,
    ''' span 1.
    ''' </summary>
    Public Class classcalib
        Private ReadOnly items As New List(Of classcalibwavelen)
        Private Const DB As String = dbPath & "sensor.sdf"
        Private Const COLUMNS As String = "wavelength, zero_const, zero_date, zero_user, zero_batch, span_const, span_date, span_user, span_batch, span_details"

        Public Class classcalibwavelen
            Public wavelength As Integer
            Public current_zero_const As Double = 0
            Public current_span_const As Double = 1
            Public current_zero_date As String = "factory set"
            Public current_zero_user As String = "-"
            Public current_zero_batch As String = "-"
            Public current_span_date As String = "factory set"
            Public current_span_user As String = "-"
            Public current_span_batch As String = "-"
            Public current_span_details As String = "-"
            ''' <summary>Day of the last span; the day the calibration was loaded when factory set.</summary>
            Public lastspanday As Date = Now

            Public Function current_zero_date_regional() As String
                Return regional(current_zero_date)
            End Function

            Public Function current_span_date_regional() As String
                Return regional(current_span_date)
            End Function

            Private Function regional(ByVal d As String) As String
                If d.ToLower = "factory set" Then Return lang.values(160)
                Return config.datetime.datestrformat(d)
            End Function
        End Class

        Public Sub load()
            SQL.DB_Open(True, DB, "")
            Dim rows As List(Of String()) = SQL.SQL_Query("SELECT " & COLUMNS & " FROM calibration")
            SQL.DB_Open(False, "", "")
            items.Clear()
            If rows Is Nothing Then Exit Sub
            For Each r As String() In rows
                Dim c As New classcalibwavelen
                c.wavelength = CInt(r(0))
                c.current_zero_const = CDbl(r(1))
                c.current_zero_date = r(2) : c.current_zero_user = r(3) : c.current_zero_batch = r(4)
                c.current_span_const = CDbl(r(5))
                c.current_span_date = r(6) : c.current_span_user = r(7) : c.current_span_batch = r(8) : c.current_span_details = r(9)
                convertdatestrtodate(c.current_span_date, c.lastspanday)
                items.Add(c)
            Next
        End Sub

        Public Function returncalibwavelen(ByVal wavelen As Integer) As classcalibwavelen
            For Each c As classcalibwavelen In items
                If c.wavelength = wavelen Then Return c
            Next
            Dim n As New classcalibwavelen
            n.wavelength = wavelen
            items.Add(n)
            Return n
        End Function

        ''' <summary>A zero read of a blank: the zero constant that makes its mean phase read 0.</summary>
        Public Sub setzero(ByVal r As classresult)
            Dim c As classcalibwavelen = returncalibwavelen(r.method.wavelength)
            c.current_zero_const = -r.average.workings.phase
            c.current_zero_date = Now.ToString("dd/MM/yy HH:mm", CultureInfo.InvariantCulture)
            c.current_zero_user = r.user : c.current_zero_batch = r.batch
            save(c)
            syslog.add(classsyslog.types.calibration, "Zero calibration at " & c.wavelength & " nm. (zero " & c.current_zero_const.ToString("0.0000") & ")")
        End Sub

        ''' <summary>A span accepted by the operator: the new span constant and the standard read (details).</summary>
        Public Sub newspan(ByVal wavelen As Integer, ByVal spanconst As Double, ByVal details As String, ByVal user As String, ByVal batch As String)
            Dim c As classcalibwavelen = returncalibwavelen(wavelen)
            c.current_span_const = spanconst
            c.current_span_date = Now.ToString("dd/MM/yy HH:mm", CultureInfo.InvariantCulture)
            c.current_span_user = user : c.current_span_batch = batch : c.current_span_details = details
            c.lastspanday = Now
            save(c)
        End Sub

        Private Sub save(ByVal c As classcalibwavelen)
            SQL.DB_Open(True, DB, "")
            SQL.SQL_Execute("DELETE FROM calibration WHERE wavelength=@p0", c.wavelength)
            SQL.SQL_Execute("INSERT INTO calibration (" & COLUMNS & ") VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", c.wavelength,
                            c.current_zero_const, c.current_zero_date, c.current_zero_user, c.current_zero_batch,
                            c.current_span_const, c.current_span_date, c.current_span_user, c.current_span_batch, c.current_span_details)
            SQL.DB_Open(False, "", "")
        End Sub
    End Class

    ''' <summary>
    ''' The results of a statistics run (record mode measurement_results): their readings and probe
    ''' temperatures, and the method they were read with. Setting count to 0 starts a new run.
    ''' </summary>
    Public Class classstatresults
        Public count As Integer = 0
        Public method As New classmethods.classmethod
        Public readings As New List(Of Double)
        Public temps As New List(Of Double)

        Public Sub add(ByVal r As classresult)
            If count = 0 Then
                readings.Clear() : temps.Clear()
                method = New classmethods.classmethod
                r.method.copycontents(method)
            End If
            Dim v As Double
            If Not Double.TryParse(formatreading(r.average.reading, r.average.numformat), v) Then v = r.average.reading
            readings.Add(v)
            temps.Add(r.average.temp(0))
            count = readings.Count
        End Sub
    End Class
End Module
