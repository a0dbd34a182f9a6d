Imports System.Threading

Partial Module modpolarimeter

    ''' <summary>The current result: what the display shows, prints and saves.</summary>
    Public result As classresult
    ''' <summary>The result being built by the measuring thread.</summary>
    Public newrip As classresult
    Public galravel As New classGalraVel
    Public galravelmeasure As New classThreadPolMeasure
    Public galravelDiagnotic As New classThreadPolDiagnostics
    Public galravelfullread As New classThreadFullRead
    Public galravelstartup As New classGalraVelStartup
    Public digitec As New classDigiTEC
    Public digiTECCollect As New classThreadTECCollect
    Public pol As New classPol
    Public linearisation As New classlinearisation
    Public ftdi As New classftdi

    ''' <summary>Scan data of the last run: (scan, 0 = polariser position / 1 = intensity, point).</summary>
    Public datapoints(9, 1, 1000) As Integer
    Public datam(9, 1) As Integer
    Public datat(1) As Integer
    Public datapointcount As Integer
    Public measuredok, measurederrors, measuredtimedout As Integer
    Public polversion As String = ""
    ''' <summary>Handles of the three FTDI devices; 0 when the device is not there.</summary>
    Public ftdi_pol_handle, ftdi_tec_handle, ftdi_rfid_handle As Integer

    ''' <summary>
    ''' A whole read on a background thread: the lamp switched on and warmed up, the filter of the
    ''' method's wavelength, the wait for stability, the measurement itself, then for a zero or
    ''' span the new calibration, and homing after a failure.
    ''' </summary>
    Public Class classThreadFullRead
        Public Enum readtypes As Byte
            measurement
            zero
            span
        End Enum
        Public Enum stages
            idle
            opening
            lightsourcewarming
            changefilter
            stabilising
            measure
            collectandprocess
            homing
            finished
        End Enum
        Public busy As Boolean
        Public cancel As Boolean
        Public stage As stages = stages.idle
        Public readtype As readtypes
        ''' <summary>Countdown of the warm-up, or the temperature while stabilising.</summary>
        Public status As String = ""
        ''' <summary>The error that made the read fail (shown while homing).</summary>
        Public errors As String = ""
        ''' <summary>Seconds the lamp warms up after it was switched on.</summary>
        Private Const WARMUPSECS As Integer = 10
        Private updatesource As Boolean

        ''' <summary>Starts a read; returns at once with busy set and stage opening.</summary>
        Public Sub Start(ByVal rt As readtypes, ByVal _updatesource As Boolean)
            If busy Then Exit Sub
            busy = True
            cancel = False
            stage = stages.opening
            readtype = rt
            updatesource = _updatesource
            status = "" : errors = ""
            Dim t As New Thread(AddressOf ThreadTaskFullRead)
            t.IsBackground = True
            t.Start()
        End Sub

        Private Sub ThreadTaskFullRead()
            Dim m As classmethods.classmethod = methods.items(methods.selected)
            Dim reply As String = ""
            Try
                galravel.errors = ""
                galravel.status = classGalraVel.statuses.measuring

                If galravel.lampstatus <> 1 And Not cancel Then
                    stage = stages.lightsourcewarming
                    If galravel.LampOffOn(1) Then
                        For s As Integer = WARMUPSECS To 1 Step -1
                            If cancel Then Exit For
                            status = s.ToString & " s"
                            Thread.Sleep(1000)
                        Next
                        status = ""
                    End If
                End If

                If galravel.errors = "" And Not cancel Then changefilter(m.wavelength, False)
                If galravel.errors = "" And Not cancel Then stabilise(m)

                If galravel.errors = "" And Not cancel Then
                    stage = stages.measure
                    Dim steps As Integer = 300, fi As Integer
                    If galravel.filters.searchwavelength(m.wavelength, fi) Then steps = galravel.filters.items(fi).steps
                    galravelmeasure.setonly(m.scans, steps, galravel.measset_stepavg, galravel.measset_spare4, galravel.measset_spare5, galravel.measset_acwblock, galravel.measset_cwblock, galravel.measset_backlash, updatesource, readtype)
                    galravelmeasure.status = classThreadPolMeasure.STATUSES.idle
                    Dim t As New Thread(AddressOf galravelmeasure.ThreadTaskMeasure)
                    t.IsBackground = True
                    t.Start()
                    Do While t.IsAlive
                        If galravelmeasure.status >= classThreadPolMeasure.STATUSES.collecting Then stage = stages.collectandprocess
                        Thread.Sleep(50)
                    Loop
                    Select Case galravelmeasure.status
                        Case classThreadPolMeasure.STATUSES.finished
                            calibrate()
                        Case classThreadPolMeasure.STATUSES.cancelled
                        Case Else
                            ' A failure, or no answer to the version request.
                            If galravelmeasure.status <> classThreadPolMeasure.STATUSES.failed Then galravel.errors = "Error - Sensor failed to respond."
                            errors = galravel.errors
                            result.errors = errors
                            result.saved = classresult.actions.error_detected
                            stage = stages.homing
                            galravel.HomeMechanical(reply)
                    End Select
                ElseIf galravel.errors <> "" Then
                    errors = galravel.errors
                    result.errors = errors
                    result.saved = classresult.actions.error_detected
                End If
            Catch ex As Exception
                errors = ex.Message
                syslog.add(classsyslog.types.errors, "Reading failed: " & ex.Message)
            End Try
            If galravel.status = classGalraVel.statuses.measuring Then galravel.status = classGalraVel.statuses.idle
            galravel.lamponwatchdog = Now
            status = ""
            stage = stages.finished
            busy = False
        End Sub

        ''' <summary>
        ''' A zero read that finished sets the zero constant and reads the result again with it. (A
        ''' span is accepted or not by the calibration screen, which sets it with newcalib.newspan.)
        ''' </summary>
        Private Sub calibrate()
            If readtype <> readtypes.zero Then Exit Sub
            newcalib.setzero(result)
            optics.autozero = optics.autozero And Not (autozeroitems.hit_tempchange Or autozeroitems.doneafterstabilised)
            result.recalc(classresult.readtypes.zero)
        End Sub

        ''' <summary>
        ''' Moves the filter wheel to the wavelength's filter when it is not there (and homes the
        ''' polariser when home is set).
        ''' </summary>
        Public Sub changefilter(ByVal wavelength As Integer, ByVal home As Boolean)
            Dim fi As Integer, reply As String = ""
            If wavelength <> galravel.lastwavelen Or home Then
                If Not home Then stage = stages.changefilter
                If galravel.filters.searchwavelength(wavelength, fi) Then
                    galravel.StepperMove(1, fi)
                    galravel.filters.selected = fi
                End If
                galravel.lastwavelen = wavelength
            End If
            If home Then galravel.HomeMechanical(reply)
        End Sub

        ''' <summary>
        ''' The method's stability rule: a delay of value seconds, or the probe within value of the
        ''' set temperature for noof seconds in a row.
        ''' </summary>
        Private Sub stabilise(ByVal m As classmethods.classmethod)
            Dim inside As Integer = 0
            If m.stability.mode = classmethods.classmethod.classstability.STABDELAY Then
                stage = stages.stabilising
                For s As Integer = CInt(m.stability.value) To 1 Step -1
                    If cancel Then Exit For
                    status = s.ToString & " s"
                    Thread.Sleep(1000)
                Next
            ElseIf m.stability.mode = classmethods.classmethod.classstability.STABTEMP Then
                stage = stages.stabilising
                Do Until cancel Or inside >= m.stability.noof
                    status = digitec.tempdegc(0).ToString("0.00") & " °C"
                    If Math.Abs(digitec.tempdegc(0) - m.settemp) <= m.stability.value Then inside += 1 Else inside = 0
                    Thread.Sleep(1000)
                Loop
            End If
            status = ""
        End Sub
    End Class

    ''' <summary>
    ''' Switching the instrument on and off: the three devices opened, the Peltier collection
    ''' started and powered, the board's version read, fans and lamp on, a warm-up scan ("prime")
    ''' and homing. status counts the warm-up scan's progress.
    ''' </summary>
    Public Class classGalraVelStartup
        Public status As Integer
        Private autozerothread As Thread

        Public Sub poweron()
            Dim reply As String = ""
            optics.autozero = optics.autozero Or optics.classoptics.autozerobits.at1
            status = 0
            opendevices()

            If ftdi_tec_handle <> 0 AndAlso digitec.IsAnyBodyThere() Then
                digitec.SetPOWERONOFF(1)
                If Not digiTECCollect.running Then digiTECCollect.start()
            End If

            If result Is Nothing Then
                Dim noconsts(6) As Double
                result = New classresult(methods.items(methods.selected), noconsts)
                result.saved = classresult.actions.none
            End If

            If ftdi_pol_handle <> 0 Then
                galravel.status = classGalraVel.statuses.startingup
                If galravel.GetVersion(polversion) Then instrument.softwareinfo.polboard.fromstring(polversion)
                galravel.SetMotorPhasePulse()
                galravel.FansOffOn(1)
                galravel.LampOffOn(1)
                galravel.DummyStartupReading()
                galravelfullread.changefilter(methods.items(methods.selected).wavelength, True)
                galravel.CheckVitalSigns()
                If galravel.status = classGalraVel.statuses.startingup Then galravel.status = classGalraVel.statuses.idle
            End If

            If autozerothread Is Nothing Then
                autozerothread = New Thread(AddressOf ThreadTaskAutozero)
                autozerothread.IsBackground = True
                autozerothread.Start()
            End If
            optics.autozero = optics.autozero And Not optics.classoptics.autozerobits.at1
        End Sub

        ''' <summary>Opens the devices not open yet (also for the service tools, which run before power-on).</summary>
        Public Sub opendevices()
            If ftdi_pol_handle = 0 Then FT_OpenEx("ADP600 Polarimeter", FT_OPEN_BY_DESCRIPTION, ftdi_pol_handle)
            If ftdi_tec_handle = 0 Then FT_OpenEx("ADP600 Peltier", FT_OPEN_BY_DESCRIPTION, ftdi_tec_handle)
            If ftdi_rfid_handle = 0 Then FT_OpenEx("ADP600 RFID", FT_OPEN_BY_DESCRIPTION, ftdi_rfid_handle)
        End Sub

        ''' <summary>Stops any read and the Peltier, switches fans and lamp off and closes the devices.</summary>
        Public Sub poweroff()
            optics.autozero = optics.autozero Or optics.classoptics.autozerobits.at1
            If galravelfullread.busy Then
                galravelfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop While galravelfullread.busy
            End If
            If digiTECCollect.running Then
                digiTECCollect.finish = True
                Do
                    Thread.Sleep(100)
                Loop While digiTECCollect.running
            End If
            If ftdi_tec_handle <> 0 Then digitec.SetPOWERONOFF(0)
            If ftdi_pol_handle <> 0 Then
                galravel.LampOffOn(0)
                galravel.FansOffOn(0)
                galravel.status = classGalraVel.statuses.notready
            End If
            FT_Close(ftdi_pol_handle) : FT_Close(ftdi_tec_handle) : FT_Close(ftdi_rfid_handle)
            ftdi_pol_handle = 0 : ftdi_tec_handle = 0 : ftdi_rfid_handle = 0
        End Sub

        Private Sub ThreadTaskAutozero()
            Do
                optics.autozerocheck()
                Thread.Sleep(500)
            Loop
        End Sub
    End Class

    Partial Public Class classresult
        ''' <summary>Values of saved: a result to show (valid) is unsaved until it is recorded.</summary>
        Public Enum actions As Byte
            none = 0
            valid = 1
            saved_to_db = 2
            error_detected = 3
        End Enum
        Public Enum statuses As Byte
            unsaved = actions.valid
            saved_to_database = actions.saved_to_db
        End Enum
    End Class

    ''' <summary>The RFID reader: a tag arrives as its id text ended by CR.</summary>
    Public Class classftdi
        Private tagbuffer As String = ""

        ''' <summary>True, with the tag's id, when a whole tag has come in since the last call; never waits.</summary>
        Public Function ReadRFID(ByVal handle As Integer, ByRef tag As String) As Boolean
            Dim rx, tx, ev, got As Integer
            Dim b(0) As Byte
            If handle = 0 Then Return False
            FT_GetStatus(handle, rx, tx, ev)
            Do While rx > 0
                FT_Read(handle, b, 1, got)
                rx -= 1
                If b(0) = 13 Then
                    tag = tagbuffer.Trim
                    tagbuffer = ""
                    If tag <> "" Then Return True
                ElseIf b(0) >= 32 Then
                    tagbuffer &= Chr(b(0))
                End If
            Loop
            Return False
        End Function

        Public Sub PurgeRFID(ByVal handle As Integer)
            tagbuffer = ""
            If handle <> 0 Then FT_Purge(handle, FT_PURGE_RX Or FT_PURGE_TX)
        End Sub
    End Class

    ''' <summary>Writes one scan's data points and the scan's m values to the day's raw data log.</summary>
    Public Sub recordrawdata(ByVal scan As Integer)
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine(Now.ToString("dd/MM/yy HH:mm:ss") & ",scan," & scan.ToString & ",m," & datam(scan, 0).ToString & "," & datam(scan, 1).ToString)
        For i As Integer = 0 To Math.Min(datapointcount, 1001) - 1
            sb.AppendLine(datapoints(scan, 0, i).ToString & "," & datapoints(scan, 1, i).ToString)
        Next
        appendlog("Raw Data", "RawData", sb.ToString)
    End Sub

    ''' <summary>Writes one reading's workings (or the error of a failed run) to the day's measurement log.</summary>
    Public Sub recordmeasuredata(ByVal r As classresult.classreading)
        Dim w As classresult.classreading.classworkingdata = r.workings
        appendlog("Measurements", "Measurements", Now.ToString("dd/MM/yy HH:mm:ss") & "," & result.detectionparamters & "," & w.phase.ToString & "," & w.phasezero.ToString & "," & w.phasespan.ToString & "," & w.degree.ToString & "," & w.tempdegc(0).ToString & "," & r.reading.ToString & "," & galravel.errors & vbCrLf)
    End Sub

    Private Sub appendlog(ByVal folder As String, ByVal name As String, ByVal text As String)
        Dim dirstr As String = "\SDMemory\ADP600\User\Logs\" & folder & "\" & Now.ToString("yyyy") & "\" & Now.ToString("MM")
        Try
            System.IO.Directory.CreateDirectory(dirstr)
            System.IO.File.AppendAllText(dirstr & "\" & Now.ToString("yyyyMMdd") & " " & name & ".csv", text)
        Catch ex As Exception
            syslog.add(classsyslog.types.errors, "Unable to write to file " & dirstr & ".")
        End Try
    End Sub

    ''' <summary>Debug output of a device's queues before a board command.</summary>
    Public Sub printdevicebufferstatus(ByVal handle As Integer)
        Dim rx, tx, ev As Integer
        FT_GetStatus(handle, rx, tx, ev)
        Debug.Print("FTDI " & handle.ToString & ": rx " & rx.ToString & " tx " & tx.ToString)
    End Sub
End Module
