' Runs temperature control for the polarimeter: a background thread polls the TEC controller about
' once a second, turns the selected method's set temperature and the probe reading into a control
' target, tracks whether the probe has settled, and can log each reading to hourly CSV files.
' classThreadTECCollect drives each tick on the shared digitec object in a fixed order:
' collectdata, calcsetto, updateprevious, calcstatus. When setoffsets is raised, it also pushes
' offset and PID settings. classDigiTEC holds the state those steps share: current temperatures,
' the setto target in hundredths of a degree, a rolling history and the controller settings.
' classGalraVel adds byte-wise serial reads with silence timeouts, and loads and saves tuning
' values in the config database.
Partial Public Module modpolarimeter

    'Digital polarimeter hardware
    Partial Public Class classGalraVel
        ''' <summary>
        ''' Values 0 to 3 are the normal states; every value from 100 up is an error state.
        ''' </summary>
        Enum statuses As Byte
            notready = 0
            startingup = 1
            idle = 2
            measuring = 3
            error_unrecognised = 100
            error_lampfail = 101
            error_readingstopped = 102
            error_polariserendofrange = 103
            error_polariserpositionendofrange = 104
            error_sampletoodark = 105
            error_internalcomms = 106
        End Enum
        ''' <summary>
        ''' Collects one reply byte by byte until the terminator arrives. The timeout counts
        ''' silence, not total time: the stopwatch restarts after every byte, so the default 240000
        ''' ms means four minutes without data. Zero bytes are dropped from datain, but a non-zero
        ''' terminator is kept at its end. timedout is set when the last byte seen is not the
        ''' terminator. The return value is the driver status from the last call made.
        ''' </summary>
        Function commread(ByRef datain As String, ByVal terminator As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Long = 240000) As D2XX_mod.FT_STATUS
            Dim databyte(1) As Byte
            Dim timeout As New System.Diagnostics.Stopwatch
            Dim commdatalen As Integer

            Dim ftstatus As D2XX_mod.FT_STATUS

            timeout.Start()
            datain = "" : timedout = False
            Do
                ftstatus = commdatatoread(commdatalen)
                If commdatalen > 0 Then
                    ftstatus = commreadbyte(databyte)
                    If databyte(0) > 0 Then datain = datain & Chr(databyte(0))
                    timeout.Reset() : timeout.Start()
                Else
                    ' Polls every 10 ms while nothing is waiting instead of blocking in the
                    ' driver.
                    System.Threading.Thread.Sleep(10)
                End If
            Loop Until databyte(0) = terminator Or timeout.ElapsedMilliseconds > timeoutperiod
            If databyte(0) <> terminator Then timedout = True
            Return ftstatus
        End Function
        ''' <summary>
        ''' Works like the single-terminator read, but stops on the first byte matching any entry of
        ''' terminators; with an empty array it can only end by timeout.
        ''' </summary>
        Function commread(ByRef datain As String, ByVal terminators() As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Long = 240000) As D2XX_mod.FT_STATUS
            Dim databyte(1) As Byte
            Dim timeout As New System.Diagnostics.Stopwatch
            Dim commdatalen As Integer
            Dim terminated As Boolean = False
            Dim ftstatus As D2XX_mod.FT_STATUS

            timeout.Start()
            datain = "" : timedout = False
            Do
                ftstatus = commdatatoread(commdatalen)
                If commdatalen > 0 Then
                    ftstatus = commreadbyte(databyte)
                    If databyte(0) > 0 Then datain = datain & Chr(databyte(0))
                    timeout.Reset() : timeout.Start()
                Else
                    System.Threading.Thread.Sleep(10)
                End If
                For i = 0 To terminators.Length - 1
                    If databyte(0) = terminators(i) Then terminated = True
                Next
            Loop Until terminated Or timeout.ElapsedMilliseconds > timeoutperiod
            If Not terminated Then timedout = True
            Return ftstatus
        End Function
        ''' <summary>
        ''' Reads one framed message. Each startchar clears what has been collected, so bytes before
        ''' the last start character are discarded and datain begins with startchar. Reading ends at
        ''' termchar or after timeoutperiod ms of silence. Example: incoming "xx#12;" with startchar
        ''' "#" and termchar ";" leaves datain as "#12;".
        ''' </summary>
        Function commread(ByRef datain As String, ByVal startchar As Byte, ByVal termchar As Byte, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Long = 240000) As D2XX_mod.FT_STATUS
            Dim databyte(1) As Byte
            Dim timeout As New System.Diagnostics.Stopwatch
            Dim commdatalen As Integer
            Dim ftstatus As D2XX_mod.FT_STATUS

            timeout.Start()
            datain = "" : timedout = False
            Do
                ftstatus = commdatatoread(commdatalen)
                If commdatalen > 0 Then
                    ftstatus = commreadbyte(databyte)
                    If databyte(0) > 0 Then
                        If databyte(0) = startchar Then datain = ""
                        datain = datain & Chr(databyte(0))
                    End If
                    timeout.Reset() : timeout.Start()
                Else
                    System.Threading.Thread.Sleep(10)
                End If
            Loop Until databyte(0) = termchar Or timeout.ElapsedMilliseconds > timeoutperiod
            If databyte(0) <> termchar Then timedout = True
            ' commflush is called once the frame ends, and the status returned is from that call,
            ' not from the reads.
            ftstatus = commflush()
            Return ftstatus
        End Function

        ' Tries to fill structures with stored config parameters.
        ' Otherwise just uses values set already from default values/hard-coded values.
        Public Function load() As Integer
            Dim errstr As String = ""

            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "<database-password>")

            ' Each key is loaded in turn, with the field's current value as text passed alongside
            ' it. ret is the Integer result, and the chain stops at the first zero, leaving later
            ' fields at their current values. The database is closed again before returning,
            ' whatever ret is.
            Dim ret As Integer
            ret = config.Load_Config_Item("tecptoffset0", digitec.ptoffset(0), digitec.ptoffset(0).ToString)
            If ret Then ret = config.Load_Config_Item("tecptoffset1", digitec.ptoffset(1), digitec.ptoffset(1).ToString)
            If ret Then ret = config.Load_Config_Item("tecptaggr0", digitec.ptaggr(0), digitec.ptaggr(0).ToString)
            If ret Then ret = config.Load_Config_Item("tecptaggr1", digitec.ptaggr(1), digitec.ptaggr(1).ToString)

            If ret Then ret = config.Load_Config_Item("motorphasepol", motorphasepol, motorphasepol.ToString)
            If ret Then ret = config.Load_Config_Item("motorpulsefilter", motorpulsefilter, motorpulsefilter.ToString)

            If ret Then ret = config.Load_Config_Item("readingalgorithm", readingalgorithm, readingalgorithm.ToString)

            If ret Then ret = config.Load_Config_Item("measset_stepavg", measset_stepavg, measset_stepavg.ToString)
            If ret Then ret = config.Load_Config_Item("measset_acwblock", measset_acwblock, measset_acwblock.ToString)
            If ret Then ret = config.Load_Config_Item("measset_cwblock", measset_cwblock, measset_cwblock.ToString)
            If ret Then ret = config.Load_Config_Item("measset_backlash", measset_backlash, measset_backlash.ToString)

            SQL.DB_Open(False, "", "")
            Return ret
        End Function

        ''' <summary>
        ''' Writes the same tuning values as load into the value column of the config table, one row
        ''' per lookup key. As in load, a zero result skips every remaining write, and the database
        ''' is closed before the result is returned.
        ''' </summary>
        Public Function save() As Integer
            Dim errstr As String = ""
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "<database-password>")
            Dim ret As Integer
            ret = SQL.Set_Text_Generic("value", "config", "lookup='motorphasepol'", motorphasepol.ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='motorpulsefilter'", motorpulsefilter.ToString)

            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='readingalgorithm'", readingalgorithm.ToString)

            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='tecptoffset0'", digitec.ptoffset(0).ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='tecptoffset1'", digitec.ptoffset(1).ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='tecptaggr0'", digitec.ptaggr(0).ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='tecptaggr1'", digitec.ptaggr(1).ToString)

            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='measset_stepavg'", measset_stepavg.ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='measset_acwblock'", measset_acwblock.ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='measset_cwblock'", measset_cwblock.ToString)
            If ret Then ret = SQL.Set_Text_Generic("value", "config", "lookup='measset_backlash'", measset_backlash.ToString)

            SQL.DB_Open(False, "", "")

            Return ret
        End Function
        ''' <summary>
        ''' Gives the reciprocal of gearteeth; for example, gearteeth = 360 gives about 0.00278.
        ''' </summary>
        Public Function degreesperstep() As Double
            Return (1 / gearteeth)
        End Function
    End Class

    ''' <summary>
    ''' Owns the TEC polling loop. The public flags are its interface to other threads: pause skips
    ''' the work of each tick, finish ends the loop, and setoffsets asks for digitec's settings to
    ''' be written to the controller. running and updating report whether the loop is alive and
    ''' whether it is inside a tick.
    ''' </summary>
    Public Class classThreadTECCollect

        Public running, updating, setoffsets, pause, finish As Boolean
        ''' <summary>
        ''' No reference to the thread is kept, so setting finish is the way to stop it; as a
        ''' background thread it does not hold the process open.
        ''' </summary>
        Public Sub start()
            Dim t As New System.Threading.Thread(AddressOf ThreadTaskTECCollect)
            t.IsBackground = True
            t.Start()
        End Sub
        ''' <summary>
        ''' Reads the controller's input offsets, PID terms and multipliers into digitec. Each read
        ''' overwrites ret, so only the result of the last read is returned.
        ''' </summary>
        Private Function getconfiguration() As Boolean
            Dim ret As Boolean

            ret = digitec.GetINPUT1OFFSET(digitec.input1offset)
            ret = digitec.GetINPUT2OFFSET(digitec.input2offset)

            ret = digitec.GetPROPORTIONALBANDWIDTH(digitec.pidconfig(digitec.PIDCONFIG_PROPORTION))
            ret = digitec.GetINTEGRALGAIN(digitec.pidconfig(digitec.PIDCONFIG_INTEGRAL))
            ret = digitec.GetDERIVATIVEGAIN(digitec.pidconfig(digitec.PIDCONFIG_DERIVATIVE))
            ret = digitec.GetDEADBAND(digitec.pidconfig(digitec.PIDCONFIG_DEADBAND))

            ret = digitec.GetHEATMULTIPLIER(digitec.heatmultiplier)
            ret = digitec.GetCOOLMULTIPLIER(digitec.coolmultiplier)
            Return ret
        End Function
        ''' <summary>
        ''' Writes each setting with EEPROM writing enabled, then reads it back into temp and
        ''' compares, so a value the controller altered counts as a failure. Write enable is cleared
        ''' only when every step succeeded. On failure setoffsets stays set, so the loop calls this
        ''' again on the next tick.
        ''' </summary>
        Private Function setconfiguration() As Boolean
            setconfiguration = True
            digitec.eepromwriteenable = 1
            setconfiguration = digitec.SetEEPROMWRITEENABLE(digitec.eepromwriteenable)

            Dim temp As Single
            If setconfiguration Then setconfiguration = digitec.SetINPUT1OFFSET(digitec.input1offset)
            If setconfiguration Then setconfiguration = digitec.GetINPUT1OFFSET(temp)
            If digitec.input1offset <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetINPUT2OFFSET(digitec.input2offset)
            If setconfiguration Then setconfiguration = digitec.GetINPUT2OFFSET(temp)
            If digitec.input2offset <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetPROPORTIONALBANDWIDTH(digitec.pidconfig(digitec.PIDCONFIG_PROPORTION))
            If setconfiguration Then setconfiguration = digitec.GetPROPORTIONALBANDWIDTH(temp)
            If digitec.pidconfig(digitec.PIDCONFIG_PROPORTION) <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetINTEGRALGAIN(digitec.pidconfig(digitec.PIDCONFIG_INTEGRAL))
            If setconfiguration Then setconfiguration = digitec.GetINTEGRALGAIN(temp)
            If digitec.pidconfig(digitec.PIDCONFIG_INTEGRAL) <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetDERIVATIVEGAIN(digitec.pidconfig(digitec.PIDCONFIG_DERIVATIVE))
            If setconfiguration Then setconfiguration = digitec.GetDERIVATIVEGAIN(temp)
            If digitec.pidconfig(digitec.PIDCONFIG_DERIVATIVE) <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetDEADBAND(digitec.pidconfig(digitec.PIDCONFIG_DEADBAND))
            If setconfiguration Then setconfiguration = digitec.GetDEADBAND(temp)
            If digitec.pidconfig(digitec.PIDCONFIG_DEADBAND) <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetHEATMULTIPLIER(digitec.heatmultiplier)
            If setconfiguration Then setconfiguration = digitec.GetHEATMULTIPLIER(temp)
            If digitec.heatmultiplier <> temp Then setconfiguration = False

            If setconfiguration Then setconfiguration = digitec.SetCOOLMULTIPLIER(digitec.coolmultiplier)
            If setconfiguration Then setconfiguration = digitec.GetCOOLMULTIPLIER(temp)
            If digitec.coolmultiplier <> temp Then setconfiguration = False

            If setconfiguration Then
                digitec.eepromwriteenable = 0
                setconfiguration = digitec.SetEEPROMWRITEENABLE(digitec.eepromwriteenable)
            End If
        End Function
        ''' <summary>
        ''' Before polling, EEPROM writing is switched off if the controller reports it on, and the
        ''' current settings are read so digitec starts from what the device holds.
        ''' </summary>
        Private Sub ThreadTaskTECCollect()
            finish = False
            Dim ret As Boolean
            ret = digitec.GetEEPROMWRITEENABLE(digitec.eepromwriteenable)
            If digitec.eepromwriteenable Then
                digitec.eepromwriteenable = 0
                ret = digitec.SetEEPROMWRITEENABLE(digitec.eepromwriteenable)
            End If
            ret = getconfiguration()

            Dim stopwatch As New System.Diagnostics.Stopwatch : stopwatch.Reset()
            running = True
            Do
                ' Each tick lasts about one second: the work, then a wait for the remainder.
                stopwatch.Reset() : stopwatch.Start()
                If Not pause Then
                    updating = True
                    ' Order matters: calcsetto reads previoustemps before updateprevious adds this
                    ' tick's reading, and calcstatus then judges stability including it. A new
                    ' target is sent only when both temperatures are in range and calcsetto
                    ' accepts the probe reading.
                    digitec.collectdata()
                    If digitec.temperrors = 0 Then
                        If digitec.calcsetto Then digitec.SetFIXEDESIREDCONTROL(digitec.setto)
                    End If
                    digitec.updateprevious()
                    digitec.calcstatus()
                    ' The probe value is rounded to two decimals, e.g. 21.4567 becomes 21.46; the
                    ' chamber value is copied as is.
                    pol.temps(0) = Math.Round(digitec.tempdegc(0) * 100) / 100
                    pol.temps(1) = digitec.tempdegc(1)
                    ' Logging runs before the settings push, so a pending setoffsets request shows
                    ' as a "Setup changed" row in the file.
                    If config.service.recordtempdata Then recordtempdatatocard()
                    ' A failed push leaves setoffsets set, so it is retried, and logged again, on
                    ' every tick until it succeeds.
                    If setoffsets Then
                        If setconfiguration() Then
                            setoffsets = False
                        Else
                            syslog.add(classsyslog.types.errors, "Error occurred setting the TEC settings.")
                        End If
                    End If
                    updating = False
                End If
                ' Waits in 50 ms slices so that finish is noticed within about 50 ms instead of a
                ' full second.
                While (stopwatch.ElapsedMilliseconds < 1000) And Not finish
                    System.Threading.Thread.Sleep(50)
                End While
            Loop Until finish
            running = False
        End Sub
        ''' <summary>
        ''' Appends one row per call to an hourly CSV under Logs\Temperature Control\yyyy\MM\dd,
        ''' creating each folder level as needed. Every exception is caught here, so a logging
        ''' problem cannot end the polling loop.
        ''' </summary>
        Private Sub recordtempdatatocard()
            Dim headerneeded As Boolean = True
            Dim datestr As String
            Dim dirstr As String = "\SDMemory\ADP600\User\Logs" : Dim filePath As String
            Dim datetimenow As DateTime = Now
            Static writeinnextrow As Boolean = False
            Try
                If Not System.IO.Directory.Exists(dirstr) Then System.IO.Directory.CreateDirectory(dirstr)

                dirstr &= "\Temperature Control"
                If Not System.IO.Directory.Exists(dirstr) Then System.IO.Directory.CreateDirectory(dirstr)

                'year
                dirstr &= "\" & datetimenow.ToString("yyyy")
                If Not System.IO.Directory.Exists(dirstr) Then System.IO.Directory.CreateDirectory(dirstr)
                'month
                dirstr &= "\" & datetimenow.ToString("MM")
                If Not System.IO.Directory.Exists(dirstr) Then System.IO.Directory.CreateDirectory(dirstr)
                'day
                dirstr &= "\" & datetimenow.ToString("dd")
                If Not System.IO.Directory.Exists(dirstr) Then System.IO.Directory.CreateDirectory(dirstr)

                filePath = dirstr & "\" & datetimenow.ToString("yyyyMMddHH") & " TempControl.csv"

                If System.IO.File.Exists(filePath) Then headerneeded = False
                Dim txtfile As System.IO.StreamWriter = Nothing
                ' Opening is tried at most four times, with a 333 ms pause after each of the first
                ' three failures, before a log entry is written and the row is skipped.
                Dim cnt As Integer = 4
                Do
                    Try
                        txtfile = New System.IO.StreamWriter(filePath, True)
                    Catch ex As Exception
                        cnt -= 1 : If cnt > 0 Then System.Threading.Thread.Sleep(333)
                    End Try
                Loop Until (txtfile IsNot Nothing) Or cnt <= 0

                If txtfile Is Nothing Then
                    syslog.add(classsyslog.types.errors, "Unable to write to file " & filePath & ".")
                    Exit Sub
                End If
                ' A settings block comes before the data when the file is new or a settings change
                ' is pending. It is a row with the four PID terms and both input offsets, followed
                ' by the column headings.
                If writeinnextrow Or setoffsets Or headerneeded Then
                    writeinnextrow = False
                    If setoffsets Then
                        datestr = Now.ToString("dd/MM/yy HH:mm:ss") & ",Setup changed,"
                    Else
                        datestr = Now.ToString("dd/MM/yy HH:mm:ss") & ",Started up,"
                    End If
                    For i = 0 To 3
                        datestr &= digitec.pidconfig(i).ToString & ","
                    Next
                    datestr &= digitec.input1offset.ToString & ","
                    datestr &= digitec.input2offset.ToString
                    txtfile.WriteLine(datestr)
                    txtfile.WriteLine("Time,TPCHAMBER,TPPROBE,status,setpoint,setto,settonudge,settonudgecount")

                End If
                With digitec
                    datestr = Now.ToString("dd/MM/yy HH:mm:ss") & ","
                    ' Columns match the heading: TPCHAMBER is tempdegc(1) to two decimals, and
                    ' TPPROBE is tempdegc(0) unformatted. Every row ends with a trailing comma.
                    datestr &= .tempdegc(1).ToString("0.00") & ","
                    datestr &= .tempdegc(0).ToString & ","
                    datestr &= .status.ToString & ","
                    datestr &= .setpoint.ToString & ","
                    datestr &= .setto.ToString & ","
                    datestr &= .settonudge.ToString & ","
                    datestr &= .settonudgecount.ToString & ","
                    txtfile.WriteLine(datestr)
                End With
                txtfile.Close()
            Catch ex As Exception

            End Try
        End Sub
    End Class

    Partial Public Class classDigiTEC
        Public status As statuses = statuses.notready
        Public setpoint As Single = 20.0F
        ''' <summary>
        ''' Index 0 holds the probe reading (INPUT2) and index 1 the chamber reading (INPUT1). Both
        ''' start at -99, outside the -10 to 130 range that collectdata accepts.
        ''' </summary>
        Public tempdegc(2) As Single
        Public temperrors As Integer = 0
        Public power, alarms As Integer
        Public output As Single

        ''' <summary>
        ''' Target sent to the controller, in hundredths of a degree Celsius, kept between 500 and
        ''' 4600 by calcsetto. settonudge is an accumulated correction in the same units, and
        ''' settonudgecount paces how often it may change.
        ''' </summary>
        Public setto As Integer
        Public settonudge As Integer = 0
        Public settonudgecount As Integer = 0
        ''' <summary>
        ''' In degrees: a reading within this of the setpoint counts as on target, and half of it is
        ''' the steadiness limit for nudging.
        ''' </summary>
        Public ticktol As Single = 0.2
        Public input1offset As Single = 0
        Public input2offset As Single = 0
        Public pidconfig(3) As Single
        Public Const PIDCONFIG_PROPORTION As Integer = 0
        Public Const PIDCONFIG_INTEGRAL As Integer = 1
        Public Const PIDCONFIG_DERIVATIVE As Integer = 2
        Public Const PIDCONFIG_DEADBAND As Integer = 3
        Public eepromwriteenable As Integer
        Public heatmultiplier As Single
        Public coolmultiplier As Single
        Private Const TECADDRESS As Byte = &H0

        ''' <summary>
        ''' Index 0 is used when cooling (probe above target) and index 1 when heating; calcsetto
        ''' applies them to setto.
        ''' </summary>
        Public ptoffset() As Integer = {-165, -165}
        Public ptaggr() As Integer = {192, 192}
        ''' <summary>
        ''' History with the newest sample in column 0: row 0 is the probe, row 1 the chamber, and
        ''' row 2 setto converted to degrees. Columns 0 to 239 are used.
        ''' </summary>
        Public previoustemps(3, 240) As Single
        Public noofprevioustemps As Integer = 0
        Public Sub New()
            status = statuses.notready
            tempdegc(1) = -99 : tempdegc(0) = -99
        End Sub
        ''' <summary>
        ''' Reads chamber temperature, power state (switching output on if it is off), alarms, probe
        ''' temperature and output power, stopping at the first failed read. temperrors is then
        ''' rebuilt as a bitmask whether or not the reads succeeded: bit 0 for a probe reading
        ''' outside -10 to 130 °C, bit 1 for the chamber. Example: probe 135 and chamber 25 give 1;
        ''' both out of range give 3.
        ''' </summary>
        Public Function collectdata() As Boolean
            Dim ret As Boolean
            ret = GetINPUT1(tempdegc(1))
            If ret Then
                ret = GetPOWEROFFON(power)
                If power <> 1 Then
                    power = 1
                    ret = SetPOWERONOFF(power)
                End If
            End If
            If ret Then ret = GetALARMSTATUS(alarms)
            If ret Then ret = GetINPUT2(tempdegc(0))
            If ret Then ret = GetPOWEROUTPUT(output)

            temperrors = 0
            For i = 0 To 1
                If (tempdegc(i) < -10) Or (tempdegc(i) > 130) Then temperrors += 2 ^ i
            Next
            Return ret
        End Function
        ''' <summary>
        ''' Shifts every history column one place older, losing the old value in column 239, then
        ''' stores this tick's readings in column 0. noofprevioustemps counts filled columns, up to
        ''' 239.
        ''' </summary>
        Public Sub updateprevious()
            Const noofpreviouus As Integer = 239
            For i = noofpreviouus To 1 Step -1
                previoustemps(0, i) = previoustemps(0, i - 1)
                previoustemps(1, i) = previoustemps(1, i - 1)
                previoustemps(2, i) = previoustemps(2, i - 1)
            Next

            previoustemps(0, 0) = tempdegc(0)
            previoustemps(1, 0) = tempdegc(1)
            previoustemps(2, 0) = digitec.setto / 100

            If digitec.noofprevioustemps < noofpreviouus Then digitec.noofprevioustemps += 1
        End Sub
        ''' <summary>
        ''' Derives setto from the selected method's set temperature and the probe reading. It
        ''' returns False, leaving setto unchanged, when the probe reads below 3 °C.
        ''' </summary>
        Public Function calcsetto() As Boolean
            Dim i, mintemp, diff, ptindex As Integer
            Dim aggr As Single

            mintemp = globals.methods.items(globals.methods.selected).settemp * 100
            ' The static initialiser runs only once, so psettemp carries the previous setpoint
            ' across calls. A change sets settonudgecount to -10, which delays the next nudge
            ' check by about 20 calls.
            Static psettemp As Single = globals.methods.items(globals.methods.selected).settemp
            setpoint = globals.methods.items(globals.methods.selected).settemp
            If psettemp <> setpoint Then settonudgecount = -10
            psettemp = setpoint

            If tempdegc(0) >= 3 Then
                'Need to bound mintemp between 5 degrees Celsius and 46 degrees Celsius
                '(500 and 4600) to stop the aggregation uncontrollable.
                If mintemp < 500 Then
                    mintemp = 500
                ElseIf mintemp > 4600 Then
                    mintemp = 4600
                End If
                ' diff is the probe error in hundredths of a degree, positive when the probe is
                ' warmer than the target.
                diff = tempdegc(0) * 100 - mintemp
                'Use positive offset and aggregation if diff is possitive (case of cooling)
                'Otherwise use negative offset and aggregation in case of heating.
                If diff > 0 Then
                    ptindex = 0
                Else
                    ptindex = 1
                End If
                ' Amplifies the error by 1 + aggr/64, then applies the offset. Example with
                ' defaults: target 25.00 (mintemp 2500) and probe 25.50 give diff 50, plus
                ' 192*50/64 = 150, so 200. Then setto = 2500 - 200 - 165 = 2135, which aims the
                ' controller below target to pull the probe down.
                diff += digitec.ptaggr(ptindex) * diff / 64
                setto = mintemp - diff
                setto += digitec.ptoffset(ptindex)

                'Since the TEC controller has a finite resolution
                'we need to produce more measurements close to the
                'desired setting to ameliorate this. 
                Dim recentchambertemps, recentprobetemps As Single()
                ReDim recentchambertemps(9) : ReDim recentprobetemps(9)
                ' When the count reaches 10, the last ten chamber and probe history samples are
                ' checked. If each set spans less than ticktol/2 (0.1 °C), the remaining probe
                ' error is added to settonudge, clamped to ±1000, and the count restarts. Example:
                ' target 2500 with the probe steady at 24.80 adds 20. If the readings are not
                ' steady, the count stays at 10, so the check repeats on every call.
                If settonudgecount = 10 Then
                    For i = 0 To 9
                        recentchambertemps(i) = previoustemps(1, i)
                        recentprobetemps(i) = previoustemps(0, i)
                    Next
                    Dim chamberdelta, probedelta As Single
                    chamberdelta = Math.Abs(recentchambertemps.Max - recentchambertemps.Min)
                    probedelta = Math.Abs(recentprobetemps.Max - recentprobetemps.Min)
                    If chamberdelta < (ticktol / 2) And _
                        probedelta < (ticktol / 2) Then
                        settonudge += mintemp - CInt(tempdegc(0) * 100)
                        If settonudge < -1000 Then
                            settonudge = -1000
                        ElseIf settonudge > 1000 Then
                            settonudge = 1000
                        End If
                        settonudgecount = 0
                    End If
                Else
                    settonudgecount += 1
                End If
                setto += settonudge

                'Need to double check that setto is bounded. If recalib
                'is run then setto is unbounded
                If setto < 500 Then
                    setto = 500
                ElseIf setto > 4600 Then
                    setto = 4600
                End If
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Sets status from the last five probe readings: stable if all are within ticktol of the
        ''' setpoint, otherwise unstable. A notready status set by a setpoint change persists until
        ''' stability is reached. With five or fewer history samples, status is left as it was, and
        ''' any temperature error overrides everything with errors.
        ''' </summary>
        Public Sub calcstatus()
            Dim i, withintolcount As Integer
            withintolcount = 0

            If methods.items.Count = 0 Then
                status = statuses.notready
                Exit Sub
            End If

            setpoint = globals.methods.items(globals.methods.selected).settemp
            ' priorsetpoint starts at 0, so the first call with a non-zero setpoint counts as a
            ' setpoint change.
            Static priorsetpoint As Double
            Dim resetflags As Boolean = False
            If Math.Round(setpoint, 2) <> Math.Round(priorsetpoint, 2) Then
                status = statuses.notready
                priorsetpoint = setpoint
                resetflags = True
            End If

            If noofprevioustemps > 5 Then
                For i = 0 To 4
                    If Math.Abs(previoustemps(0, i) - setpoint) < digitec.ticktol Then withintolcount += 1
                Next
                If withintolcount = 5 Then
                    status = statuses.stable
                    ' Once the probe is stable after a temperature change, with autocalib enabled,
                    ' doneafterstabilised is set in optics.autozero; it stays set until an
                    ' unstable tick clears it.
                    If config.service.autocalib <> 0 And (optics.autozero And autozeroitems.hit_tempchange) <> 0 And Not ((optics.autozero And autozeroitems.doneafterstabilised) <> 0) Then optics.autozero = optics.autozero Or autozeroitems.doneafterstabilised
                Else
                    If status <> statuses.notready Then status = statuses.unstable
                    ' A setpoint change records hit_tempchange, and each unstable tick clears
                    ' doneafterstabilised so it can be raised again at the next stable point.
                    If resetflags Then optics.autozero = optics.autozero Or autozeroitems.hit_tempchange
                    optics.autozero = optics.autozero And Not autozeroitems.doneafterstabilised
                End If
            End If
            If temperrors > 0 Then status = statuses.errors
        End Sub
        ''' <summary>
        ''' Checks that the controller answers a power-state read. On failure it purges both driver
        ''' buffers, waits 500 ms and tries once more, returning the second result.
        ''' </summary>
        Public Function IsAnyBodyThere() As Boolean
            Dim ret As D2XX_mod.FT_STATUS
            Dim powerstate As Integer = 0
            IsAnyBodyThere = GetPOWEROFFON(powerstate)
            If IsAnyBodyThere = False Then
                ret = D2XX_mod.FT_Purge(ftdi_tec_handle, D2XX_mod.FT_PURGE_RX Or D2XX_mod.FT_PURGE_TX)
                System.Threading.Thread.Sleep(500)
                IsAnyBodyThere = GetPOWEROFFON(powerstate)
            End If
        End Function
        ''' <summary>
        ''' Each reading is fetched through GetSingle with its own two-character parameter code.
        ''' </summary>
        Public Function GetINPUT1(ByRef temp As Single) As Boolean
            Return GetSingle("01", temp)
        End Function
        Public Function GetINPUT2(ByRef temp As Single) As Boolean
            Return GetSingle("06", temp)
        End Function
        Public Function GetINPUT1OFFSET(ByRef offset As Single) As Boolean
            Return GetSingle("5a", offset)
        End Function
    End Class
End Module
