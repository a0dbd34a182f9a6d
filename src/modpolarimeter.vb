' Runs polarimeter readings on a background thread over an FTDI D2XX link. classThreadPolMeasure
' formats its scan parameters into a bracketed "[M ...]" command and sends it. It then parses the
' returned byte stream into bracketed frames, storing each scan's points and turning each
' completed scan into an angle reading. calcdega computes that angle: it finds the minimum with
' findlowestvalue, checks the curve's shape with validatedata, and then either fits a quadratic
' with polycalc or pairs points across the minimum with interpolate and averages them after a
' StdDev outlier filter. Readings collect in newrip and are copied into result when the sensor
' sends its final frame. classThreadPolDiagnostics only starts its diagnostics thread when no run
' is in progress.
Imports System.Threading
Imports AnalysisWCF_Mobile_VB
Imports System.Data
Imports System.Data.SqlServerCe
Imports ADP600.NetworkInterface
Imports System.Linq
Partial Public Module modpolarimeter

    Partial Public Class classThreadPolMeasure
        ''' <summary>
        ''' Progress of the current run, written by the measuring thread. The read loop ends when it
        ''' becomes finished, cancelled or failed.
        ''' </summary>
        Public status As STATUSES
        ''' <summary>
        ''' Number of scans requested. It is the first number in the command; scani counts the scans
        ''' completed so far and is the first index into datapoints and datam.
        ''' </summary>
        Public scann As Integer = 1
        Public scani As Integer = 0
        ''' <summary>
        ''' steps, stepavg, spare4, spare5, acwblock, cwblock and backlash are sent in that order
        ''' after scann. With the defaults the command is "[M1 300 1 0 0 50 30 100]".
        ''' </summary>
        Public steps As Integer = 300
        Public stepavg As Integer = 1
        Public spare4 As Integer = 0
        Public spare5 As Integer = 0
        Public acwblock As Integer = 50
        Public cwblock As Integer = 30
        Public backlash As Integer = 100
        ''' <summary>
        ''' Copied into each new classresult and passed to calcreading, so it decides how every
        ''' scan's reading is calculated.
        ''' </summary>
        Public readtype As readtypes
        ''' <summary>
        ''' When True, each completed scan triggers frmMeasDisp.UpdateSource, unless the status is
        ''' already failed.
        ''' </summary>
        Public updatesource As Boolean
        ''' <summary>
        ''' Cleared at the start of each attempt. Sensor error frames are appended to it, and on
        ''' failure it is copied into galravel.errors and result.errors.
        ''' </summary>
        Public errors As String = ""
        ''' <summary>
        ''' The values are ordered, and the "n" frame handler compares them with "&lt;" so that
        ''' status only moves forward. collecting and response share the value 4, so they compare
        ''' equal.
        ''' </summary>
        Public Enum STATUSES As Byte
            idle = 0
            changefilter = 1
            sendm = 2
            waitingdata = 3
            collecting = 4
            response = 4
            calculating = 5
            finished = 6
            cancelled = 7
            failed = 8
        End Enum
        Public Enum readtypes As Byte
            measurement = 0
            zero = 1
            span = 2
        End Enum
        Public phase As Double
        ''' <summary>
        ''' Read on every pass of the read loop and reset to False at the start of each attempt.
        ''' Setting it makes the thread send the stop byte once.
        ''' </summary>
        Public cancel As Boolean
        ''' <summary>
        ''' Starts a run with whatever the fields already hold. Unlike the overload, it does not
        ''' reset status, so use setonly or direct assignment first.
        ''' </summary>
        Sub start()
            Dim measure As New Thread(AddressOf Me.ThreadTaskMeasure)
            ' A background thread does not keep the process alive if the application exits
            ' mid-reading.
            measure.IsBackground = True
            measure.Start()
        End Sub
        ''' <summary>
        ''' The fields are assigned before measure.Start because the thread reads them when it
        ''' builds the command. Resetting status to idle here clears a finished or failed state left
        ''' by an earlier run.
        ''' </summary>
        Sub start(ByVal _scann As Integer, ByVal _steps As Integer, ByVal _stepavg As Integer, ByVal _spare4 As Integer, ByVal _spare5 As Integer, ByVal _acwblock As Integer, ByVal _cwblock As Integer, ByVal _backlash As Integer, ByVal _updatesource As Boolean, ByVal _readtype As readtypes)
            Dim measure As New Thread(AddressOf Me.ThreadTaskMeasure)
            measure.IsBackground = True
            Me.status = STATUSES.idle
            Me.scann = _scann
            Me.steps = _steps
            Me.stepavg = _stepavg
            Me.spare4 = _spare4
            Me.spare5 = _spare5
            Me.acwblock = _acwblock
            Me.cwblock = _cwblock
            Me.backlash = _backlash
            Me.updatesource = _updatesource
            Me.readtype = _readtype
            Me.steps = _steps
            measure.Start()

        End Sub
        ''' <summary>
        ''' Stores the same parameters as the start overload but neither starts a thread nor touches
        ''' status. It is meant to be followed by the parameterless start.
        ''' </summary>
        Sub setonly(ByVal _scann As Integer, ByVal _steps As Integer, ByVal _stepavg As Integer, ByVal _spare4 As Integer, ByVal _spare5 As Integer, ByVal _acwblock As Integer, ByVal _cwblock As Integer, ByVal _backlash As Integer, ByVal _updatesource As Boolean, ByVal _readtype As readtypes)
            Me.scann = _scann
            Me.steps = _steps
            Me.stepavg = _stepavg
            Me.spare4 = _spare4
            Me.spare5 = _spare5
            Me.acwblock = _acwblock
            Me.cwblock = _cwblock
            Me.backlash = _backlash
            Me.updatesource = _updatesource
            Me.readtype = _readtype
            Me.steps = _steps
        End Sub
        ''' <summary>
        ''' The outer loop repeats only when retryrun is set by a polariser error, which is allowed
        ''' once. The inner loop reads one byte per pass and acts only when a closing bracket
        ''' completes a frame.
        ''' </summary>
        Sub ThreadTaskMeasure()
            Dim buffersize As Integer
            Dim calcfailed As Boolean = False
            Dim frametype As Char
            Dim eventstatus As Integer
            Dim num As Integer
            Dim measurecommand As String

            buffersize = 0
            Dim ftstatus As FT_STATUS
            ' A two-element buffer: frames are read one byte at a time, and two bytes are read
            ' after the "t" frame.
            Dim bytes(1) As Byte
            Dim readdatabuffer As String = ""
            Dim rxqueue As Integer, byteswritten As Long
            Dim tp As Integer
            Dim stopped As Boolean = False

            Dim measurereading1 As New classresult.classreading
            Dim retryed As Boolean = False
            ' Frames open with '<' or '[' and close with '>' or ']'. Either pair is accepted.
            Dim bracketstart() As Byte = {&H3C, &H5B}
            Dim bracketend() As Byte = {&H3E, &H5D}
            ' Times the wait for incoming bytes, which is limited to 240 seconds before the run is
            ' marked failed.
            Dim timer As Stopwatch = New Stopwatch
            Dim boardversion As String = ""
            Dim framefields As String() = {}
            Dim datast As String() = {}
            Dim retryrun As Boolean = False
            ' Cleared so that the query made during raw-data recording starts empty for this run.
            result.detectionparamters = ""

            Do
                retryrun = False
                Me.cancel = False
                ' A new classresult is built on each attempt from the selected method and result's
                ' constants, batch and user. Readings from an abandoned attempt are therefore not
                ' carried into a retry.
                newrip = New classresult(globals.methods.items(globals.methods.selected), result.eqconsts, result.batch, result.user)
                newrip.readtype = readtype
                measurecommand = "[M" & scann.ToString() & " " & steps.ToString() & " " & stepavg.ToString() & " " & spare4.ToString() & " " & spare5.ToString _
                                                            & " " & acwblock.ToString() & " " & cwblock.ToString() & " " & backlash.ToString() & "]"

                ' The command is plain ASCII, one byte per character.
                Dim bytestowrite() As Byte = System.Text.Encoding.ASCII.GetBytes(measurecommand)
                Me.status = classThreadPolMeasure.STATUSES.idle
                Me.errors = ""
                measurederrors = 0
                Thread.Sleep(250)
                ' Purging both FTDI queues before the version check and the command stops leftover
                ' bytes from an earlier exchange from being parsed as frames.
                ftstatus = FT_Purge(ftdi_pol_handle, FT_PURGE_.FT_PURGE_RX Or FT_PURGE_.FT_PURGE_TX)
                ' If the version query fails, the thread shows a popup and exits the whole
                ' routine. status stays idle and no failure is recorded.
                If galravel.GetVersion(boardversion) = False Then
                    globals.msgpopup.showdialogicons("System Message", "Instrument was unable to establish communication with the sensor.", "OK", 9, False, False, False, 25, 0, 0, 0)
                    Exit Sub
                End If
                Thread.Sleep(250)
                ftstatus = FT_WriteStream(ftdi_pol_handle, bytestowrite, bytestowrite.Length, byteswritten)
                ' datapointcount and scani index the datapoints array, so both restart at zero for
                ' every attempt.
                datapointcount = 0
                scani = 0

                Me.status = STATUSES.waitingdata
                Do
                    ' The stopped flag makes sure the escape byte (27) is written only once, even
                    ' though the cancel flags stay set while the loop keeps reading the sensor's
                    ' reply.
                    If (galravelfullread.cancel Or cancel) And Not stopped Then
                        ReDim bytestowrite(0)
                        bytestowrite(0) = 27
                        FT_Write(ftdi_pol_handle, bytestowrite, 1, byteswritten)
                        stopped = True
                    End If
                    ' In D2XX the first output of FT_GetStatus is the receive-queue byte count,
                    ' which lands in rxqueue.
                    ftstatus = FT_GetStatus(ftdi_pol_handle, rxqueue, tp, eventstatus)
                    ' When the receive queue is empty, the loop polls every 10 ms until a byte
                    ' arrives or 240 seconds pass.
                    If rxqueue = 0 Then
                        timer.Reset()
                        timer.Start()
                        Do
                            Thread.Sleep(10)
                            ftstatus = FT_GetStatus(ftdi_pol_handle, rxqueue, tp, eventstatus)
                        Loop Until rxqueue > 0 Or timer.Elapsed.TotalSeconds > 240
                    End If
                    ' Still empty after the wait means a timeout, and setting status to failed
                    ' ends the read loop.
                    If rxqueue = 0 Then
                        status = classThreadPolMeasure.STATUSES.failed
                        errors = "Error - Sensor failed to respond."
                        measuredtimedout += 1
                    Else

                        ftstatus = FT_Read(ftdi_pol_handle, bytes, 1, tp)

                        ' The buffer is capped at 100 characters by dropping the oldest one, so a
                        ' stream without brackets cannot grow it without limit.
                        If readdatabuffer.Length = 100 Then readdatabuffer = readdatabuffer.Substring(1)
                        readdatabuffer &= Chr(bytes(0))

                        ' An opening bracket restarts the buffer, which discards any bytes that
                        ' arrived between frames.
                        If bracketstart.Contains(bytes(0)) Then readdatabuffer = Chr(bytes(0))
                        If bracketend.Contains(bytes(0)) Then
                            ' Removes one space after the opening bracket before the brackets are
                            ' stripped. For example "[ n 12 345]" becomes "[n 12 345]" and then "n
                            ' 12 345".
                            If readdatabuffer.Substring(1, 1) = " " Then readdatabuffer = readdatabuffer.Substring(0, 1) & readdatabuffer.Substring(2)
                            readdatabuffer = readdatabuffer.Substring(1, readdatabuffer.Length() - 2)
                            ' For "e" frames the third character is the error number. "[e 3]"
                            ' becomes "e 3", giving 3, which is ignored like 4; any other number
                            ' is appended to errors and counted.
                            If readdatabuffer.Substring(0, 1) = "e" Then
                                num = readdatabuffer.Substring(2, 1)
                                If num <> 3 And num <> 4 Then
                                    errors &= readdatabuffer
                                    measurederrors += 1
                                End If
                            Else
                                If readdatabuffer.Length() > 2 Then
                                    If readdatabuffer.Substring(0, 1) = " " Then
                                        readdatabuffer = readdatabuffer.Substring(1)
                                    End If
                                End If
                                If readdatabuffer.Length() > 0 Then
                                    ' The first character selects the handler, and the rest holds
                                    ' the space-separated fields. For "n 12 345", frametype is "n"
                                    ' and framefields is {"12", "345"}.
                                    frametype = readdatabuffer.Substring(0, 1)
                                    readdatabuffer = readdatabuffer.Substring(1)
                                    If readdatabuffer.Length() > 2 Then
                                        If readdatabuffer.Substring(0, 1) = " " Then
                                            readdatabuffer = readdatabuffer.Substring(1)
                                        End If
                                    End If

                                    ' framefields is replaced only when the payload contains a space.
                                    ' Otherwise it keeps the previous frame's fields.
                                    If readdatabuffer.Contains(" ") Then framefields = readdatabuffer.Split(" ")
                                Else
                                    ' An empty payload gets Chr(0), which matches no case, so the
                                    ' frame is ignored.
                                    frametype = Chr(0)
                                End If

                                Select Case frametype
                                    Case "n"
                                        ' A data point moves status from waitingdata to collecting
                                        ' on the first point but never moves it backwards.
                                        If Me.status < STATUSES.collecting Then Me.status = STATUSES.collecting
                                        ' Points beyond galravelmeasure.steps are counted but not
                                        ' stored.
                                        If datapointcount < galravelmeasure.steps Then
                                            ' Field 0 is stored in column 0 (position) and field 1
                                            ' in column 1 (value). If a field does not convert,
                                            ' Continue Do skips the frame without advancing
                                            ' datapointcount.
                                            Try
                                                datapoints(scani, 0, datapointcount) = CInt(framefields(0))
                                            Catch ex As Exception
                                                Continue Do
                                            End Try
                                            Try
                                                datapoints(scani, 1, datapointcount) = CInt(framefields(1))
                                            Catch ex As Exception
                                                Continue Do
                                            End Try
                                        End If
                                        datapointcount += 1

                                    ' An "m" frame ends a scan: it stores the frame's two fields
                                    ' in datam, then turns the collected points into one reading.
                                    Case "m"

                                        datam(scani, 0) = CInt(framefields(0))
                                        datam(scani, 1) = CInt(framefields(1))
                                        ' Each scan gets its own reading object built from
                                        ' newrip's constants. measurereading1 keeps the last
                                        ' scan's reading for recordmeasuredata after the "t"
                                        ' frame.
                                        measurereading1 = New classresult.classreading(newrip.eqconsts)
                                        measurereading1.workings.newdata()
                                        If config.service.recordrawdata Then
                                            recordrawdata(scani)
                                        End If
                                        ' calcdega writes the angle into workings.phase by
                                        ' reference. Only on success is the reading converted,
                                        ' added to the statistics, and appended to newrip.source.
                                        If calcdega(datapoints, scani, galravelmeasure.steps, measurereading1.workings.phase) Then
                                            measurereading1.workings.calcdegree(newrip.method)
                                            measurereading1.calcreading(newrip.method, readtype)
                                            statsreadings.recordreading(measurereading1.workings.phase)
                                            newrip.source.Add(measurereading1)
                                        Else
                                            ' calcfailed marks a calculation failure. The cancel
                                            ' sends the stop byte, and the resulting cancelled or
                                            ' t outcome is reported as failed.
                                            calcfailed = True
                                            errors = "Error - Failed to calculate reading."
                                            galravelfullread.cancel = True
                                        End If

                                        ' The form is refreshed after every scan, including a scan
                                        ' whose calculation failed, as long as status has not
                                        ' reached failed.
                                        If updatesource And Me.status <> classThreadPolMeasure.STATUSES.failed Then frmMeasDisp.UpdateSource()

                                        ' datapointcount is reset only while more scans remain.
                                        ' With scann = 2, the first "m" gives scani = 1 and resets
                                        ' the count; the second gives scani = 2 and leaves it
                                        ' unchanged.
                                        scani += 1

                                        If scani < scann Then datapointcount = 0


                                    ' The "t" frame is the final frame. Its two fields go into
                                    ' datat, and the two bytes that follow it are consumed from
                                    ' the stream.
                                    Case "t"
                                        datat(0) = CInt(framefields(0))
                                        datat(1) = CInt(framefields(1))
                                        ftstatus = FT_Read(ftdi_pol_handle, bytes, 2, tp)
                                        If calcfailed Then
                                            status = STATUSES.failed
                                        Else

                                            ' The attempt's readings are copied into result and
                                            ' averaged only when every scan calculated. Raw-data
                                            ' recording then queries detection parameters and
                                            ' stores the last reading.
                                            result.copycontents(newrip)
                                            result.calcaverage(True, True, True)
                                            If config.service.recordrawdata Then
                                                galravel.Query(result.detectionparamters)
                                                recordmeasuredata(measurereading1)
                                            End If
                                            ' status passes through calculating to finished on the
                                            ' same thread, and the success counter is increased.
                                            status = STATUSES.calculating

                                            status = STATUSES.finished
                                            measuredok += 1
                                        End If

                                    ' The leading "E" was consumed as frametype, so the messages
                                    ' are matched without it, as "rror - ...".
                                    Case "E"
                                        If readdatabuffer.Contains("rror - The reading has been stopped") Then
                                            status = STATUSES.cancelled
                                        ElseIf readdatabuffer.Contains("rror - Polariser") And Not retryed Then
                                            Dim rt As String = ""
                                            galravel.Rest(rt)
                                            retryed = True
                                            ' retryrun ends the read loop and repeats the outer
                                            ' loop, which builds a fresh newrip and resends the
                                            ' command.
                                            retryrun = True
                                        ElseIf readdatabuffer.Contains("rror - ") Then
                                            ' Any other sensor error fails the run and keeps the
                                            ' full message, with its "E" restored, in errors.
                                            status = STATUSES.failed
                                            Me.errors = "E" & readdatabuffer

                                        End If


                                End Select

                            End If

                        End If
                    End If

                Loop Until (status = classThreadPolMeasure.STATUSES.finished) Or status = classThreadPolMeasure.STATUSES.cancelled Or status = classThreadPolMeasure.STATUSES.failed Or retryrun
                ' Only a cancellation that follows a calculation failure becomes failed. A
                ' cancellation requested through the cancel flags stays cancelled.
                If calcfailed And status = classThreadPolMeasure.STATUSES.cancelled Then
                    status = STATUSES.failed
                End If
                ' On failure the thread stamps the time, optionally records an empty reading, and
                ' pushes the error text to galravel and result. A "Sample too dark" error also
                ' sets galravel's specific status.
                If Me.status = STATUSES.failed Then
                    galravel.lasttimedate = Now.ToString("dd/MM/yy HH:mm:ss")
                    If config.service.recordrawdata Then
                        recordmeasuredata(New classresult.classreading)
                    End If
                    galravel.errors = Me.errors
                    If Me.errors = "Error - Sample too dark" Then galravel.status = classGalraVel.statuses.error_sampletoodark
                    result.errors = Me.errors
                    result.saved = classresult.actions.error_detected
                End If
            Loop Until retryrun = False
        End Sub

        ''' <summary>
        ''' Returns True with the angle in dega, in degrees. It returns False, leaving dega
        ''' unchanged, when the minimum is at index 0 or the data fail validatedata. It also returns
        ''' False when the polynomial fit fails, when either side finds no matching points, or when
        ''' a side's result falls outside ±90.
        ''' </summary>
        Public Function calcdega(ByRef testdata(,,) As Integer, scan As Integer, ByRef datapointn As Integer, ByRef dega As Single) As Boolean

            Dim lowestpos As Integer = findlowestvalue(testdata, scan, datapointn)
            Dim halfwidth As Integer
            Dim up As Integer
            Dim down As Integer
            Dim centre As Integer
            Dim x1 As Integer
            Dim x0 As Integer
            Dim y0 As Integer
            Dim y1 As Integer
            Dim samplevalue As Integer
            Dim position As Integer
            Dim bestposition As Integer
            Dim smallestrise As Integer
            Dim rise As Integer
            Dim notfound As Boolean
            Dim ok As Boolean
            Dim divisor As Single
            Dim measured As Double
            Dim interpolated As Single
            Dim pointmeasured As Single
            Dim measureda() As Double = {}
            Dim searchdirection As scandirections
            Dim windowdirection As scandirections
            Dim searchfirst As Boolean

            Dim counted, count As Integer
            counted = 0
            searchfirst = True
            divisor = 1.25
            measureda = {}
            ' Exit Function returns the Boolean default, False, so a minimum at the first point or
            ' an empty scan is reported as a failed calculation.
            If lowestpos = 0 Then Exit Function
            If Not validatedata(testdata, scan, datapointn) Then Exit Function
            Dim timeracl As New Stopwatch
            Dim midpointsum As Double

            timeracl.Start()
            ' The polynomial path fits a quadratic and takes its vertex as the angle. For y = 100
            ' - 20x + 2x², the vertex is at x = 20/(2·2) = 5 steps, which is then scaled by
            ' degreesperstep.
            If galravel.readingalgorithm = classGalraVel.READINGALGORITHM_POLYFIT Then
                Dim eqn(5) As Double
                ' polycalc reads points from index 1 to UBound, so the data are copied one place
                ' to the right. UBound(tdata, 2) equals datapointn, which makes every point count.
                Dim tdata(2, datapointn) As Double
                For loopp As Integer = 0 To datapointn - 1
                    tdata(0, loopp + 1) = testdata(scan, 0, loopp)
                    tdata(1, loopp + 1) = testdata(scan, 1, loopp)
                Next
                ok = polycalc(tdata, 3, eqn)
                If ok Then
                    dega = (-eqn(1) / (eqn(2) * 2)) * galravel.degreesperstep
                End If
                Return ok
            End If
            ' Side 0 scans a window right of the minimum and side 1 a window left of it. With
            ' lowestpos 100 and datapointn 300, side 0 uses halfwidth 200/1.25/2 = 80 around
            ' centre 200 (120..280), and side 1 uses 40 around 50 (10..90).
            For side As Integer = 0 To 1
                If side = 1 Then
                    windowdirection = scandirections.left
                    halfwidth = lowestpos / divisor / 2
                    centre = lowestpos / 2
                Else
                    windowdirection = scandirections.right
                    halfwidth = (datapointn - lowestpos) / divisor / 2
                    centre = lowestpos + (datapointn - lowestpos) / 2
                End If
                measureda = {}
                counted = 0
                midpointsum = 0
                ' For each sample in the window, the matching value is searched on the other
                ' flank, starting one step from the minimum and moving away from it.
                searchdirection = windowdirection * -1
                ' count starts at centre minus windowdirection·halfwidth and moves by
                ' windowdirection each pass until it leaves the down..up range.
                count = (centre) - windowdirection * halfwidth
                up = centre + halfwidth
                down = centre - halfwidth
                Do Until count < down Or count > up
                    samplevalue = testdata(scan, 1, count)
                    position = lowestpos + searchdirection
                    ' 4095 is a sentinel: if no segment brackets samplevalue, smallestrise keeps
                    ' it and the sample is skipped.
                    smallestrise = 4095
                    notfound = False
                    ' Positions stay between 1 and datapointn - 1, so position - 1 is always a
                    ' valid index for the segment.
                    Do Until position <= 0 Or position > datapointn - 1 Or notfound = True
                        ' A segment qualifies when samplevalue lies between its two end values, in
                        ' either order. Among qualifying segments, the one with the smallest rise
                        ' is kept.
                        If (samplevalue >= testdata(scan, 1, position) And samplevalue <= testdata(scan, 1, position - 1)) Or (samplevalue >= testdata(scan, 1, position - 1) And samplevalue <= testdata(scan, 1, position)) Then
                            rise = Math.Abs(testdata(scan, 1, position) - testdata(scan, 1, position - 1))
                            If rise < smallestrise Then
                                bestposition = position
                                smallestrise = rise
                            End If
                        End If
                        position = position + searchdirection
                    Loop
                    If smallestrise <> 4095 Then
                        x0 = testdata(scan, 0, bestposition - 1)
                        x1 = testdata(scan, 0, bestposition)
                        y0 = testdata(scan, 1, bestposition - 1)
                        y1 = testdata(scan, 1, bestposition)
                        ' interpolate gives the x on the other flank where the curve equals
                        ' samplevalue. The midpoint is x - (x - xi)/2 = (x + xi)/2; for x = 150
                        ' and xi = 50, that is 100.
                        interpolated = interpolate(x0, x1, y0, y1, samplevalue)
                        pointmeasured = testdata(scan, 0, count) - ((testdata(scan, 0, count) - interpolated) / 2)
                        midpointsum = midpointsum + pointmeasured
                        counted = counted + 1
                        ' measureda is filled from index 1, leaving index 0 unused. StdDev and the
                        ' filter loop below both start at 1 to match.
                        ReDim Preserve measureda(counted)
                        measureda(counted) = pointmeasured
                    End If


                    count = count + windowdirection
                Loop
                timeracl.Stop()
                If counted > 0 Then
                    Dim average As Double = midpointsum / counted
                    ' Midpoints more than 2.5 standard deviations from the mean are dropped. With
                    ' average 100 and deviation 2, only values from 95 to 105 are kept.
                    Dim deviation As Double = StdDev(measureda, average)
                    Dim avglow As Double = average - (deviation * 2.5)
                    Dim avghigh As Double = average + (deviation * 2.5)
                    Dim filteredaverage As Double
                    Dim keptcount As Integer = 0
                    Dim keptsum As Double = 0
                    For loopp As Integer = 1 To counted
                        If measureda(loopp) <= avghigh And measureda(loopp) >= avglow Then
                            keptsum += measureda(loopp)
                            keptcount = keptcount + 1
                        End If
                    Next
                    filteredaverage = keptsum / keptcount


                    ' The right side (side 0) sets measured in degrees. The left side's result is
                    ' then averaged with it.
                    If side = 0 Then
                        measured = filteredaverage * galravel.degreesperstep
                    Else
                        measured = (measured + filteredaverage * galravel.degreesperstep) / 2
                    End If

                    ' Each side's result, and the combined one, must lie within ±90 degrees, or
                    ' the whole calculation fails.
                    If measured < -90 Then Return False
                    If measured > 90 Then Return False
                Else
                    Return False
                End If
                ' dega is written after each side, so after side 1 it holds the average of both
                ' sides.
                dega = measured
            Next
            Return True
        End Function
        ''' <summary>
        ''' Sample standard deviation of elements 1 to UBound, with n - 1 in the denominator and
        ''' sums kept in Single. For 98, 100 and 102 around 100, the sum is 8, divided by 2 gives 4,
        ''' and the result is 2.
        ''' </summary>
        Private Function StdDev(ByVal Arr As Double(), average As Double) As Double

            Dim counter As Integer
            Dim avg As Single
            Dim lowerBound As Long
            Dim upperBound As Long
            Dim count As Long
            Dim sum As Single
            lowerBound = LBound(Arr) + 1
            upperBound = UBound(Arr)
            count = 0
            avg = average
            For counter = lowerBound To upperBound
                count = count + 1
                sum = sum + ((Arr(counter) - avg) ^ 2)
            Next
            StdDev = Math.Sqrt(sum / (count - 1))
        End Function

        ''' <summary>
        ''' Least-squares polynomial fit with terms coefficients, up to six. It accumulates power
        ''' sums into normal equations, eliminates them in triangular slot order, and
        ''' back-substitutes. Coefficients are written to constants(0..5) in ascending power, so
        ''' constants needs at least six elements. Any exception returns False.
        ''' </summary>
        Private Function polycalc(ByRef data(,) As Double, ByVal terms As Integer, ByRef constants() As Double, Optional ByVal resultanalysisdata() As Double = Nothing) As Boolean

            Dim A(21) As Double
            Dim B As Double
            Dim C(21) As Double
            Dim D As Double
            Dim Ex(21) As Double
            Dim F As Double
            Dim G(21) As Double
            Dim H As Double
            Dim I(21) As Double
            Dim J As Double
            Dim K(21) As Double
            Dim L As Double
            Dim M As Double
            Dim N As Integer
            Dim points As Integer
            Dim x As Integer
            Dim y As Integer
            Dim pivot As Double
            Dim O2(21) As Double
            Dim O3(21) As Double
            Dim O8(21) As Double
            ' Points are read from columns 1 to UBound of the second dimension. Row 0 holds x and
            ' row 1 holds y; column 0 is never read.
            points = UBound(data, 2)
            Dim p As Integer
            Try
                ' The fit needs at least as many points as terms and more than one point.
                If points >= (terms) And points > 1 And points > 1 Then
                    x = 0
                    Do
                        A(x) = 0
                        C(x) = 0
                        Ex(x) = 0
                        G(x) = 0
                        I(x) = 0
                        K(x) = 0
                        O2(x) = 0
                        O3(x) = 0
                        O8(x) = 0
                        x += 1
                    Loop Until x = 22

                    ' O3(k) holds Σx^(k-1) for powers 0 to 2(terms-1), and O2(k) holds Σy·x^(k-1).
                    ' For terms = 3, O3(1..5) is n, Σx, Σx², Σx³, Σx⁴.
                    For x = 1 To points
                        For y = 0 To (terms - 1) * 2
                            O3(y + 1) = O3(y + 1) + (data(0, x) ^ y)
                        Next
                        For y = 0 To terms - 1
                            O2(y + 1) = O2(y + 1) + (data(1, x) * (data(0, x) ^ y))
                        Next

                    Next
                    ' M is the first slot of the bottom row in a triangular layout. For terms = 3,
                    ' M = 1 - 1.5 + 4.5 = 4, and the rows land in slots 6, 5 and 4; for terms = 6,
                    ' M = 16 and the last slot is 21.
                    M = (1 - (terms / 2) + ((terms ^ 2) / 2))

                    For x = 1 To terms
                        O8(terms + M - x) = O2(x)
                        A(terms + M - x) = O3(x)
                        C(terms + M - x) = O3(x + 1)
                        Ex(terms + M - x) = O3(x + 2)
                        G(terms + M - x) = O3(x + 3)
                        I(terms + M - x) = O3(x + 4)
                        K(terms + M - x) = O3(x + 5)
                    Next
                    ' Each pass builds slot M from slot M + p scaled by pivot minus slot N,
                    ' removing one unknown. p and N change only at 15, 10, 6, 3 and 1 and
                    ' otherwise keep their earlier values.
                    Do While (M > 1)
                        M -= 1
                        If M = 15 Then
                            p = 5
                            N = 21
                        End If
                        If M = 10 Then
                            p = 4
                            N = 15
                        End If
                        If M = 6 Then
                            p = 3
                            N = 10
                        End If
                        If M = 3 Then
                            p = 2
                            N = 6
                        End If
                        If M = 1 Then
                            p = 1
                            N = 3
                        End If

                        If p = 5 Then pivot = (K(N) / K(M + p))
                        If p = 4 Then pivot = (I(N) / I(M + p))
                        If p = 3 Then pivot = (G(N) / G(M + p))
                        If p = 2 Then pivot = (Ex(N) / Ex(M + p))
                        If p = 1 Then pivot = (C(N) / C(M + p))

                        O8(M) = (O8(M + p) * pivot) - O8(N)
                        A(M) = (A(M + p) * pivot) - A(N)
                        C(M) = (C(M + p) * pivot) - C(N)
                        Ex(M) = (Ex(M + p) * pivot) - Ex(N)
                        G(M) = (G(M + p) * pivot) - G(N)
                        I(M) = (I(M + p) * pivot) - I(N)

                    Loop
                    B = 0
                    D = 0
                    F = 0
                    H = 0
                    ' Back-substitution goes upwards from slot 1. L is the constant, J the linear
                    ' and B the quadratic term, and higher terms stay 0 unless terms allows them.
                    L = (O8(1) / A(1))
                    J = (O8(3) - (L * A(3))) / C(3)
                    If terms > 2 Then B = (O8(6) - (J * C(6)) - (L * A(6))) / Ex(6)
                    If terms > 3 Then D = (O8(10) - (B * Ex(10)) - (J * C(10)) - (L * A(10))) / G(10)
                    If terms > 4 Then F = (O8(15) - (D * G(15)) - (B * Ex(15)) - (J * C(15)) - (L * A(15))) / I(15)
                    If terms > 5 Then H = (O8(21) - (F * I(21)) - (D * G(21)) - (B * Ex(21)) - (J * C(21)) - (L * A(21))) / K(21)
                    constants(0) = L
                    constants(1) = J
                    constants(2) = B
                    constants(3) = D
                    constants(4) = F
                    constants(5) = H
                    polycalc = True
                Else
                    polycalc = False
                End If
            Catch exc As Exception
                polycalc = False
            End Try

        End Function
        ''' <summary>
        ''' Returns the index of the first smallest value in row 1 over 0 to count-1; ties keep the
        ''' earliest index. A count of 0 returns 0.
        ''' </summary>
        Public Function findlowestvalue(ByVal array(,,) As Integer, ByVal scan As Integer, ByVal count As Integer) As Integer
            Dim x As Integer
            Dim lowest As Integer
            Dim val As Integer
            For x = 0 To count - 1
                If x = 0 Or array(scan, 1, x) < val Then
                    lowest = x
                    val = array(scan, 1, x)
                End If
            Next


            Return lowest
        End Function


        ''' <summary>
        ''' Linear interpolation for the x where y equals knowny. For x0 = 10, x1 = 20, y0 = 100, y1
        ''' = 200 and knowny = 150, loc = 0.5 and the result is 15. A flat segment returns its
        ''' midpoint instead of dividing by zero.
        ''' </summary>
        Public Function interpolate(ByVal x0 As Integer, ByVal x1 As Integer, ByVal y0 As Integer, ByVal y1 As Integer, ByVal knowny As Integer) As Single

            Dim diffx As Double
            Dim diffy As Double
            Dim loc As Double
            Dim retfloat As Single
            diffx = (x1 - x0)
            diffy = (y1 - y0)
            If diffy <> 0 Then
                loc = (knowny - y0) / diffy
                retfloat = (diffx * loc) + x0
            Else
                retfloat = x0 + (diffx / 2)
            End If
            Return retfloat
        End Function
        ''' <summary>
        ''' Accepts a scan only if it dips in the middle: the middle window's sum must be below both
        ''' outer sums. With 300 points, pos2 = 99, and the windows start at 0, 99 and 198, each 100
        ''' points long.
        ''' </summary>
        Public Function validatedata(ByRef testdata(,,) As Integer, scan As Integer, ByRef datapointn As Integer) As Boolean

            Dim pos2 As Integer = Math.Floor(datapointn / 3) - 1
            Dim firstthirdsum As Long = 0
            Dim middlethirdsum As Long = 0
            Dim lastthirdsum As Long = 0
            For i As Integer = 0 To pos2
                firstthirdsum += testdata(scan, 1, i)
                middlethirdsum += testdata(scan, 1, i + pos2)
                lastthirdsum += testdata(scan, 1, i + (pos2 * 2))
            Next

            Return firstthirdsum > middlethirdsum And middlethirdsum < lastthirdsum
        End Function

    End Class
    Partial Public Class classThreadPolDiagnostics
        ''' <summary>
        ''' Tracks the diagnostics thread. start refuses to launch while it is neither idle nor at
        ''' or past finished.
        ''' </summary>
        Public status As STATUSES
        Public result As Long = 0
        Public reply As String = ""
        Public fulltest As Boolean = False
        Public Sub New()
            Me.status = classThreadPolDiagnostics.STATUSES.idle
        End Sub
        ''' <summary>
        ''' fulltest is stored even when a run is refused. On refusal the method returns False, and
        ''' the thread object created here is never started.
        ''' </summary>
        Function start(ByVal _fulltest As Boolean) As Boolean
            Dim diag As New Thread(AddressOf Me.ThreadTaskDiagnotics)
            fulltest = _fulltest
            If Me.status = classThreadPolDiagnostics.STATUSES.idle Or Me.status >= classThreadPolDiagnostics.STATUSES.finished Then
                ' status is set to started before the thread runs, so a second call made
                ' immediately afterwards is refused.
                Me.status = classThreadPolDiagnostics.STATUSES.started
                diag.IsBackground = True
                diag.Start()
                Return True
            Else
                Return False
            End If
        End Function
    End Class
End Module
