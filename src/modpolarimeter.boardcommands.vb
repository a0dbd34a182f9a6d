' Runs polarimeter board commands over an FTDI serial link. The diagnostics routine waits for any
' full reading to stop, purges the device, and sends a self-test command. It then collects the
' bracketed reply one byte at a time and checks each reported value against fixed limits, setting
' one failure bit per line. The classGalraVel methods each build a bracketed ASCII command and
' send it through the communications funnel at the end of the file. The funnel writes the command,
' waits for a chosen terminator byte, and after a timeout purges the device and tries again. All
' of this code shares ftdi_pol_handle and the module-level galravel, galravelfullread and
' galravelstartup objects, and records its outcome in status, reply, result and errors fields.
Imports System.Threading

Partial Module modpolarimeter

    Partial Public Class classThreadPolDiagnostics
        'Sequence of operations
        'Purge device
        'send instruction
        'read results with timeout
        'Tests data for test fail (may fail on no response from device

        Public Enum STATUSES As Byte
            ''' <summary>
            ''' ThreadTaskDiagnotics moves status from idle to waitingdata, to receivingdata when
            ''' '[' arrives, and then to finished or timedout. A finished run becomes passed or
            ''' failed. The read loop also ends if status becomes cancelled.
            ''' </summary>
            idle
            started
            waitingdata
            receivingdata
            finished
            cancelled
            timedout
            passed
            failed
        End Enum
        ''' <summary>
        ''' Sends the self-test command and reads the reply until ']' arrives or 30 seconds pass
        ''' with no byte. Results go to reply (the text to show), result (a bitmask with one bit per
        ''' failed line, bit i for spec line i) and status.
        ''' </summary>
        Public Sub ThreadTaskDiagnotics()
            Dim cmd() As Byte
            Dim txbytes As Integer
            Dim byteswritten As Long
            ' The buffer has two slots, but each FT_Read here fills only index 0.
            Dim rxbuffer(1) As Byte
            Dim replysnapshot As String = ""
            Dim rxbytes As Integer
            Dim ftstatus As FT_STATUS
            Dim lastbatches As Integer = 0
            Dim lastcharnewline As Boolean = False
            Dim rxqueue As Integer
            Dim txqueule As Integer
            Dim eventstatus As Integer
            ' These are the ASCII codes for '[' and ']', which open and close the diagnostics
            ' block.
            Dim terminator() As Byte = {91, 93}
            Dim sw As New Stopwatch
            Dim compositemsg As String = ""

            ' Sets the cancel flag on the full reading, then polls every 100 ms until it is no
            ' longer busy. There is no time limit, so the wait lasts as long as the reading keeps
            ' busy set.
            If galravelfullread.busy Then
                galravelfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until galravelfullread.busy = False
            End If

            ' "[C1]" asks for the full test when fulltest is set. Otherwise "[C]" is sent.
            Dim cmdstr As String = "[C]"
            If fulltest Then cmdstr = "[C1]"
            cmd = System.Text.Encoding.ASCII.GetBytes(cmdstr)
            ' Clears the shared outputs before the run, so a caller reading them sees no values
            ' left over from an earlier run.
            status = classThreadPolDiagnostics.STATUSES.idle
            result = 0
            reply = ""
            Thread.Sleep(250)
            ' The purge, with a pause on each side, drops stale bytes in both directions, so that
            ' only the answer to this command is read.
            ftstatus = FT_Purge(ftdi_pol_handle, FT_PURGE_RX Or FT_PURGE_TX)
            Thread.Sleep(250)
            ftstatus = FT_WriteStream(ftdi_pol_handle, cmd, cmd.Length, byteswritten)
            status = classThreadPolDiagnostics.STATUSES.waitingdata
            ' Each pass reads exactly one byte. If the queue is empty, the inner loop polls every
            ' 10 ms until a byte arrives or 30 seconds pass.
            Do
                ftstatus = FT_GetStatus(ftdi_pol_handle, rxqueue, txqueule, eventstatus)
                If rxqueue = 0 Then 'wait until at least 1 character in response
                    sw.Reset()
                    sw.Start()
                    Do
                        Debug.Print("ThreadTaskDiagnotics e")
                        Thread.Sleep(10)
                        ftstatus = FT_GetStatus(ftdi_pol_handle, rxqueue, txqueule, eventstatus)
                    Loop Until (rxqueue > 0) Or (sw.Elapsed.TotalSeconds > 30)
                End If
                ' The queue is still empty only if the 30-second wait ran out. Then the run ends
                ' as timedout and the module's measuredtimedout counter goes up by one.
                If rxqueue = 0 Then 'if still no response after timeout then quit
                    status = classThreadPolDiagnostics.STATUSES.timedout
                    measuredtimedout += 1
                Else
                    ftstatus = FT_Read(ftdi_pol_handle, rxbuffer, 1, txqueule)
                    ' Keeps replysnapshot to at most 1024 characters by dropping the oldest
                    ' character before the next one is added.
                    If replysnapshot.Length = 1024 Then replysnapshot = replysnapshot.Substring(1)
                    ' Printable bytes are added as they arrive. A LF sets a flag, and only a CR
                    ' that directly follows a LF adds a line break. A lone CR, or a CR before a
                    ' LF, adds nothing.
                    If (rxbuffer(0) <> 10) And (rxbuffer(0) <> 13) Then
                        replysnapshot &= Chr(rxbuffer(0))
                        lastcharnewline = False
                    ElseIf (rxbuffer(0) = 10) Then
                        lastcharnewline = True
                    ElseIf (rxbuffer(0) = 13) And lastcharnewline = True Then
                        replysnapshot &= vbNewLine
                        lastcharnewline = False
                    End If
                    ' A '[' starts the block and empties the snapshot, so any text before it is
                    ' thrown away. The '[' itself was already added above, so the snapshot
                    ' restarts empty.
                    If rxbuffer(0) = terminator(0) Then 'use terminator for 25 C
                        status = classThreadPolDiagnostics.STATUSES.receivingdata
                        replysnapshot = ""
                    ElseIf rxbuffer(0) = terminator(1) Then
                        '<cr><lf>Serial number..9987<cr><lf>Software version.1.2E<cr><lf>[]
                        Dim str As String = ""
                        ' Adds the instrument's serial number, model and software versions to
                        ' reply. Reply still holds the snapshot from the byte before ']'.
                        str &= vbNewLine & "Instr. (Serial / Model).. " & instrument.serialno & " / " & instrument.model
                        str &= vbNewLine & "Software (Ctrl / Appl)... " & instrument.softwareinfo.polboard.outputcodeverrev & " / " & instrument.softwareinfo.application.outputcodeverrev
                        reply &= str
                        status = classThreadPolDiagnostics.STATUSES.finished
                    ElseIf status = classThreadPolDiagnostics.STATUSES.receivingdata Then
                        reply = replysnapshot
                    Else
                        'not yet terminated
                    End If
                End If
            Loop Until (status = classThreadPolDiagnostics.STATUSES.finished) Or (status = classThreadPolDiagnostics.STATUSES.cancelled) Or (status = classThreadPolDiagnostics.STATUSES.timedout)

            If status = classThreadPolDiagnostics.STATUSES.finished Then 'if diags completed, then test against pass/fail criteria
                ' The block is split into lines at each LF and each line is trimmed. The lines
                ' line up by position with spec below, so token i is checked against spec(i).
                Dim tokens() As String = replysnapshot.Split(vbLf)
                For i As Integer = 0 To tokens.Length - 1
                    tokens(i) = Trim(tokens(i))
                Next
                ' Every label is exactly 25 characters long. The code compares the first 25
                ' characters of each line with these labels and takes the value from position 26
                ' onward, which skips one separator character.
                Dim spec() As String = {"CPU 1.2V reference.......", _
                                        "CPU 0V analog ground.....", _
                                        "CPU 3.3V analog supply...", _
                                        "CPU 1.65V battery........", _
                                        "PCB 3.3V reference.......", _
                                        "PCB 3.3V logic supply....", _
                                        "PCB ref ground (Volts)...", _
                                        "PCB 5V analogue supply...", _
                                        "PCB 12.0V supply.........", _
                                        "Lamp supply (Volts)......", _
                                        "Lamp positive sense line.", _
                                        "Lamp negative sense line.", _
                                        "Lamp voltage.............", _
                                        "Lamp on current (Amps)...", _
                                        "Lamp off current (Amps)..", _
                                        "PMT HT voltage...........", _
                                        "PMT TIA range............", _
                                        "PMT gain setting.........", _
                                        "PMT current (uA).........", _
                                        "HOME sensor position.....", _
                                        "..position change of 50..", _
                                        "Polariser step counter...", _
                                        "Polariser angle ('A).....", _
                                        "Filter limit switch......", _
                                        "Temp probe 1 (Raw).......", _
                                        "Temp probe 1 ('C)........", _
                                        "Temp probe 2 (Raw).......", _
                                        "Temp probe 2 ('C)........", _
                                        "Fans - power cycle......."}

                ' A block with fewer than 15 lines fails at once, without any line being graded or
                ' flagged.
                If tokens.Length >= 15 Then
                    For i As Integer = 0 To tokens.Length - 1
                        ' Only the first spec.Length lines (29) are graded. Any lines after that
                        ' are kept but not checked.
                        If i >= spec.Length Then Exit For
                        ' A line whose label does not match its position, or which is 26
                        ' characters or shorter, is skipped without setting a bit.
                        If tokens(i).Length > 26 AndAlso tokens(i).Substring(0, 25) = spec(i) Then
                            Dim valuestr As String = tokens(i).Substring(26)
                            If valuestr.Substring(valuestr.Length - 1, 1) = "]" Then valuestr = trimendofstring(valuestr, 1)
                            If (i = 0) AndAlso ((CSng(valuestr) < 1.1) Or (CSng(valuestr) > 1.3)) Then
                                result += 2 ^ i 'CPU 1.2V reference.......
                            ElseIf (i = 1) AndAlso ((CSng(valuestr) < -0.1) Or (CSng(valuestr) > 0.1)) Then
                                result += 2 ^ i 'CPU 0V analog ground.....
                            ElseIf (i = 2) AndAlso ((CSng(valuestr) < 3.2) Or (CSng(valuestr) > 3.4)) Then
                                result += 2 ^ i 'CPU 3.3V analog supply...
                            ElseIf (i = 3) AndAlso ((CSng(valuestr) < 1.5) Or (CSng(valuestr) > 1.8)) Then
                                result += 2 ^ i 'CPU 1.65V battery........
                            ElseIf (i = 4) AndAlso ((CSng(valuestr) < 3.2) Or (CSng(valuestr) > 3.4)) Then
                                result += 2 ^ i 'PCB 3.3V reference.......
                            ElseIf (i = 5) AndAlso ((CSng(valuestr) < 3.2) Or (CSng(valuestr) > 3.4)) Then
                                result += 2 ^ i 'PCB 3.3V logic supply....
                            ElseIf (i = 6) AndAlso ((CSng(valuestr) < 0.03) Or (CSng(valuestr) > 0.09)) Then
                                result += 2 ^ i 'PCB ref ground (Volts)...
                            ElseIf (i = 7) AndAlso ((CSng(valuestr) < 4.75) Or (CSng(valuestr) > 5.25)) Then
                                result += 2 ^ i 'PCB 5V analogue supply...
                            ElseIf (i = 8) AndAlso ((CSng(valuestr) < 10) Or (CSng(valuestr) > 13)) Then
                                result += 2 ^ i 'PCB 12.0V supply.........
                            ElseIf (i = 9) AndAlso ((CSng(valuestr) < 5.8) Or (CSng(valuestr) > 6.4)) Then
                                result += 2 ^ i 'Lamp supply (Volts)......
                            ElseIf (i = 13) AndAlso ((CSng(valuestr) < 1.5) Or (CSng(valuestr) > 1.9)) Then
                                result += 2 ^ i 'Lamp on current (Amps)...
                            ElseIf (i = 14) AndAlso ((CSng(valuestr) < 0) Or (CSng(valuestr) > 0.1)) Then
                                result += 2 ^ i 'Lamp off current (Amps)..
                            ElseIf (i = 15) AndAlso ((CSng(valuestr) < 100) Or (CSng(valuestr) > 1300)) Then
                                result += 2 ^ i 'PMT HT voltage...........
                            ElseIf (i = 16) AndAlso ((CSng(valuestr) < 0) Or (CSng(valuestr) > 7)) Then
                                result += 2 ^ i 'PMT TIA range............
                            ElseIf (i = 17) AndAlso ((CSng(valuestr) < 0) Or (CSng(valuestr) > 255)) Then
                                result += 2 ^ i 'PMT gain setting.........
                            ElseIf (i = 19) AndAlso ((CSng(valuestr) < 0) Or (CSng(valuestr) > 4095)) Then
                                result += 2 ^ i 'HOME sensor position.....
                            ElseIf (i = 20) AndAlso ((CSng(valuestr) < 45) Or (CSng(valuestr) > 100)) Then
                                result += 2 ^ i '..position change of 50..
                            ElseIf (i = 21) AndAlso ((CSng(valuestr) < -18000) Or (CSng(valuestr) > 18000)) Then
                                result += 2 ^ i 'Polariser step counter...
                            ElseIf (i = 22) AndAlso ((CSng(valuestr) < -90) Or ((CSng(valuestr) > 90))) Then
                                result += 2 ^ i 'Polariser angle ('A).....
                            ElseIf (i = 23) AndAlso Not (valuestr.Contains("Detected")) Then
                                result += 2 ^ i 'Filter limit switch......
                            End If
                        End If
                        ' Adds a visible marker to each line whose bit is set in result.
                        If result And 2 ^ i Then
                            tokens(i) += "  *** FAILED ***"
                        End If
                    Next
                    ' On a pass, reply keeps the received text plus the instrument lines. On a
                    ' failure, reply is rebuilt from the graded lines alone, so those added
                    ' instrument lines are not in it.
                    If result = 0 Then
                        status = classThreadPolDiagnostics.STATUSES.passed
                    Else
                        status = classThreadPolDiagnostics.STATUSES.failed
                        reply = String.Join(vbNewLine, tokens)
                    End If
                Else
                    status = classThreadPolDiagnostics.STATUSES.failed
                End If
            Else
                ' A run that timed out or was cancelled ends as failed, with result still 0.
                status = classThreadPolDiagnostics.STATUSES.failed
            End If
        End Sub
    End Class

    Partial Public Class classGalraVel
        ''' <summary>
        ''' Set to notready by the constructor. CheckVitalSigns sets it to idle or to an error
        ''' state.
        ''' </summary>
        Public status As classGalraVel.statuses
        Public filters As New classDigiFilters 'records the filters the pol is currently set to
        Public lastfilename As String = ""
        Public lasttimedate As String = ""
        ''' <summary>
        ''' Starting wavelength value of 589.
        ''' </summary>
        Public lastwavelen As Integer = 589
        Public readtype As String = ""
        Public errors As String = ""
        ''' <summary>
        ''' This field and motorpulsefilter are sent together by SetMotorPhasePulse as "[u phase
        ''' pulse]".
        ''' </summary>
        Public motorphasepol As Integer = 3000
        Public motorpulsefilter As Integer = 3000
        Public Const READINGALGORITHM_STANDARD As Integer = 0
        Public Const READINGALGORITHM_POLYFIT As Integer = 1
        Public readingalgorithm As Integer = classGalraVel.READINGALGORITHM_STANDARD
        ''' <summary>
        ''' DummyStartupReading sends the six measset_ values space-separated, in the order declared
        ''' here.
        ''' </summary>
        Public measset_stepavg As Integer = 1     'global measure set 1/3 Averages: 1 3
        Public measset_spare4 As Integer = 0      'global measure set 1/3 Spare 4
        Public measset_spare5 As Integer = 0      'global measure set 1/3 Spare 5
        Public measset_acwblock As Integer = 50   'global measure set 1/3 Anti-clockwise block
        Public measset_cwblock As Integer = 30    'global measure set 1/3 Clockwise block
        Public measset_backlash As Integer = 100  'global measure set 1/3 Backlash
        Public gearteeth As Integer = 200         '(LTP revs: 80, 200, 500, 1000)
        ''' <summary>
        ''' Holds the raw argument of the last LampOffOn call, not the masked bit that was sent to
        ''' the board.
        ''' </summary>
        Public lampstatus As Byte = 0
        ''' <summary>
        ''' LampOffOn updates this field and lamponwatchdog on the galravel instance when the lamp
        ''' is switched on and no lamp failure is reported.
        ''' </summary>
        Public lastlampon As DateTime = [Now]
        Public lamponwatchdog As DateTime = [Now]

        Public Sub New()
            MyBase.New()

            status = classGalraVel.statuses.notready
        End Sub
        ''' <summary>
        ''' Sends "[V]" and reads up to a CR. It keeps the reply after dropping its first character
        ''' and its last three. Example: a 10-character reply leaves 6 characters. A reply shorter
        ''' than 4 characters is left as it is, and the call still returns True.
        ''' </summary>
        Public Function GetVersion(ByRef version As String) As Boolean
            '[V] response is: <garbage>ADP600::General::version 37-673.1.2D
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            version = ""
            ftret = commcommand("[V]", 13, version, timedout)
            If ftret = FT_STATUS.FT_OK And Not timedout Then
                If version.Length < 4 Then
                    ftret = FT_STATUS.FT_OK
                Else
                    version = version.Substring(1)
                    version = version.Substring(0, version.Length - 3)
                End If
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout
        End Function
        ''' <summary>
        ''' Writes "[v0]" and reads the block between '[' and ']' with a 2000 ms limit. Known error
        ''' texts map to their own statuses. Any other text containing "Error" gives
        ''' error_unrecognised, and a reply without "Error" gives idle. If the read fails or times
        ''' out, status and errors stay as they were.
        ''' </summary>
        Public Function CheckVitalSigns() As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ftret = commwrite("[v0]")
            ftret = commread(reply, 91, 93, timedout, 2000)
            If ftret = FT_STATUS.FT_OK And Not timedout Then
                If reply.Contains("Error") Then 'Error - The lamp is off'
                    If reply.Contains("Error - The lamp is off") Then
                        status = classGalraVel.statuses.error_lampfail
                    ElseIf reply.Contains("Error - The reading has been stopped") Then
                        status = classGalraVel.statuses.error_readingstopped
                        'the pol board monitors power failures & situations pol limit switch found
                    ElseIf reply.Contains("Error - Polariser wheel at end of range") Then
                        status = classGalraVel.statuses.error_polariserendofrange
                    ElseIf reply.Contains("Error - Polariser position sensor at end-of-range") Then
                        status = classGalraVel.statuses.error_polariserpositionendofrange
                    Else
                        status = classGalraVel.statuses.error_unrecognised
                    End If
                    ' The full error reply is stored, so it can be shown to the user.
                    errors = reply
                Else
                    status = classGalraVel.statuses.idle
                    errors = ""
                End If
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout
        End Function
        Public Function StepperMove(ByVal motor As Byte, ByVal movement As Integer) As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ' Example: motor 1 and movement -200 send "[R1 -200]". The call waits up to 40000 for
            ' the '>' acknowledgement, because a move can take a long time.
            ftret = commcommand("[R" & motor.ToString & " " & movement.ToString & "]", 62, reply, timedout, 40000)
            Return ftret = FT_STATUS.FT_OK And Not timedout
        End Function
        ''' <summary>
        ''' Sends "[Q]" and reads up to a CR. A reply must be longer than 5 characters. The first
        ''' two and last three characters are dropped, and then one leading space if present.
        ''' Example: a 10-character reply gives 5 characters. Output is set only on success.
        ''' </summary>
        Public Function Query(ByRef output As String) As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ftret = commcommand("[Q]", 13, reply, timedout)
            If ftret = FT_STATUS.FT_OK And Not timedout Then
                If reply = "" Then ftret = FT_STATUS.FT_IO_ERROR
                If ftret = FT_STATUS.FT_OK Then
                    If reply.Length <= 5 Then
                        ftret = FT_STATUS.FT_IO_ERROR
                    Else
                        reply = reply.Substring(2)
                        reply = reply.Substring(0, reply.Length - 3)
                    End If
                End If
                If ftret = FT_STATUS.FT_OK Then
                    If reply.Substring(0, 1) = " " Then reply = reply.Substring(1)
                    output = reply
                End If
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout
        End Function
        ''' <summary>
        ''' Splits the query text on spaces and reads the first five tokens, in order, as integers.
        ''' A missing or non-numeric token makes the call return False. Any outputs assigned before
        ''' the bad token keep their new values.
        ''' </summary>
        Public Function Query(ByRef steps As Integer, ByRef pmtset As Integer, ByRef resistor As Integer, ByRef pot0 As Integer, ByRef signal As Integer) As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            If Query(reply) Then ftret = FT_STATUS.FT_OK Else ftret = FT_STATUS.FT_IO_ERROR
            If ftret = FT_STATUS.FT_OK Then
                Dim tokens() As String = reply.Split(" ")
                Try
                    steps = CInt(tokens(0))
                    pmtset = CInt(tokens(1))
                    resistor = CInt(tokens(2))
                    pot0 = CInt(tokens(3))
                    signal = CInt(tokens(4))
                Catch ex As Exception
                    ftret = FT_STATUS.FT_IO_ERROR
                End Try
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout
        End Function
        ''' <summary>
        ''' Sends "[H]" and reads replies ending in ']' or '&gt;', waiting up to 240000 for each.
        ''' The loop keeps reading until a reply contains "Error", a reply contains "&lt;h1", or a
        ''' read fails.
        ''' </summary>
        Public Function HomeMechanical(ByRef reply As String) As Boolean
            Const TERMINATOR1 As Byte = Asc("]")
            Const TERMINATOR2 As Byte = Asc(">") 'acknowledgement when warming up
            Dim response As String
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim lastcharcode As Integer
            Dim terminators() As Byte = {TERMINATOR1, TERMINATOR2}
            response = ""
            lastcharcode = 0
            Dim finished As Boolean = False
            ' With no device open, the call does nothing and reports success.
            If ftdi_pol_handle = 0 Then Return True
            reply = ""
            ftret = commwrite("[H]")
            If ftret = FT_STATUS.FT_OK Then
                Do
                    ftret = commread(response, terminators, timedout, 240000)
                    If ftret = FT_STATUS.FT_OK Then
                        ' An error reply is copied into reply, and that makes the function return
                        ' False.
                        If response.Contains("Error") Then
                            finished = True
                            reply = response
                        ElseIf response.Contains("<h1") Then
                            finished = True 'prime warm up 1 starting set factory defaults message
                        End If
                    Else
                        finished = True
                    End If
                Loop Until finished
            End If
            ' After the "<h1" message, one more CR-terminated line is read to use up the rest of
            ' that message.
            If response.Contains("<h1") Then
                ftret = commread(response, 13, timedout, 240000)
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout And reply = ""
        End Function
        ''' <summary>
        ''' Sends "[r]" and stops after the first reply ending in ']' or '&gt;'. A reply containing
        ''' "Change" is returned in reply and makes the call return False. Any other reply counts as
        ''' an acknowledgement.
        ''' </summary>
        Public Function Rest(ByRef reply As String) As Boolean
            Const TERMINATOR1 As Byte = Asc("]")
            Const TERMINATOR2 As Byte = Asc(">") 'acknowledgement
            Dim response As String
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim lastcharcode As Integer
            Dim terminators() As Byte = {TERMINATOR1, TERMINATOR2}
            response = ""
            lastcharcode = 0
            Dim finished As Boolean = False
            If ftdi_pol_handle = 0 Then Return True
            reply = ""
            ftret = commwrite("[r]")
            If ftret = FT_STATUS.FT_OK Then
                Do
                    ftret = commread(response, terminators, timedout, 240000)
                    If ftret = FT_STATUS.FT_OK Then
                        If response.Contains("Change") Then
                            finished = True
                            reply = response
                        Else
                            finished = True 'acknowledgement
                        End If
                    Else
                        finished = True
                    End If
                Loop Until finished
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout And reply = ""
        End Function
        Public Function FansOffOn(ByVal _on As Byte) As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ' Sends "[F" plus the byte value and "]", for example "[F1]", and waits for a CR.
            ftret = commcommand("[F" & _on.ToString & "]", 13, reply, timedout)
            Return ftret = FT_STATUS.FT_OK And Not timedout

        End Function

        ''' <summary>
        ''' Only bit 0 of _on is sent, so 3 sends "[L1]". The static priorlampstatus keeps the last
        ''' argument between calls. The lamp check below runs only when the new value is 1 and
        ''' differs from that last value.
        ''' </summary>
        Public Function LampOffOn(ByVal _on As Byte) As Boolean
            Static priorlampstatus As Byte = 0
            Dim ftret As FT_STATUS
            Dim value As Byte = _on And &H1
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ftret = commcommand("[L" & value.ToString & "]", 13, reply, timedout)
            Me.lampstatus = _on
            If priorlampstatus <> _on Then 'as only a single on off status on pol board it either on or off
                If _on = 1 Then 'if lamp switching on
                    ' After switching the lamp on, the board is asked for its state. A lamp
                    ' failure makes the call return False and leaves the lamp-on times unchanged.
                    CheckVitalSigns()
                    If galravel.status = classGalraVel.statuses.error_lampfail Then
                        ftret = FT_STATUS.FT_OTHER_ERROR 'lamp nor running then avoid adding readings time
                    Else
                        galravel.lastlampon = [Now]
                        galravel.lamponwatchdog = [Now]
                    End If
                End If
            End If
            priorlampstatus = _on
            Return ftret = FT_STATUS.FT_OK And Not timedout

        End Function
        ''' <summary>
        ''' 1.Priming on completion - sends current values from settings screen
        ''' 2.When settings written to instrument - resends values 
        ''' </summary>
        ''' <remarks>Note if carrying out these actions during a reading need to instead 
        ''' write upon completion of the measurement.
        ''' </remarks>
        Public Function SetMotorPhasePulse() As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            Dim versionparts() As String = polversion.Split(".")
            ' The version is split on '.'. When its first and third parts match the values tested
            ' here, no command is sent and the call reports success.
            If (versionparts.Length >= 3) AndAlso ((versionparts(0) = "37-660") And (versionparts(2) = "00")) Then Return True
            ftret = commcommand("[u " & motorphasepol.ToString & " " & motorpulsefilter.ToString & "]", 13, reply, timedout, 5000)
            ' A reply that arrives but does not contain "[OK]" counts as a failure.
            If ftret = FT_STATUS.FT_OK AndAlso (Not reply.Contains("[OK]")) Then ftret = FT_STATUS.FT_IO_ERROR
            Return ftret = FT_STATUS.FT_OK And Not timedout

        End Function
        ''' <summary>
        ''' Starts a warm-up reading and counts its progress lines until the final "&lt;t" line.
        ''' With default settings the command is "&lt;M1 300 1 0 0 50 30 100" followed by a LF and
        ''' "&gt;".
        ''' </summary>
        Public Function DummyStartupReading() As Boolean
            Dim message As String = ""
            Dim finished As Boolean = False
            Dim ftret As FT_STATUS
            Dim lastcharnewline As Integer = 0
            Dim datastr As String = ""
            Dim timedout As Boolean = False
            datastr = ""
            datastr &= galravel.measset_stepavg.ToString & " "
            datastr &= galravel.measset_spare4.ToString & " "
            datastr &= galravel.measset_spare5.ToString & " "
            datastr &= galravel.measset_acwblock.ToString & " "
            datastr &= galravel.measset_cwblock.ToString & " "
            datastr &= galravel.measset_backlash.ToString
            'acknowledged by a - '<M1 300 1 3 15 5 150 90 100>'<OK>'
            ftret = commwrite("<M1 300 " & datastr & vbLf & ">")
            ' A line containing "<t", a read error or a timeout ends this loop.
            Do
                ftret = commread(message, 13, timedout, 240000)
                lastcharnewline += 1
                If message.Length > 2 Then 'i.e. longer than simple [cr]
                    ' Each "<m" line advances galravelstartup.status by one, which gives a progress
                    ' count during the warm-up reading.
                    If message.Contains("<m") Then
                        galravelstartup.status += 1
                    End If
                    If message.Contains("<t") Then
                        finished = True
                    End If
                End If
            Loop Until finished Or ftret <> FT_STATUS.FT_OK Or timedout
            Return ftret = FT_STATUS.FT_OK And Not timedout

        End Function
        ''' <summary>
        ''' Sends "[p]" and reads up to a CR. A reply must be longer than 4 characters. The first
        ''' character, the last three and one leading space are dropped, and the rest is read as an
        ''' integer. Example: an 8-character reply leaves 4 characters to parse.
        ''' </summary>
        Public Function GetPolPotValue(ByRef value As Integer) As Boolean
            Dim ftret As FT_STATUS
            Dim timedout As Boolean = False
            Dim reply As String = ""
            ftret = commcommand("[p]", 13, reply, timedout)
            If ftret = FT_STATUS.FT_OK And Not timedout Then
                If reply = "" Then ftret = FT_STATUS.FT_IO_ERROR
                If ftret = FT_STATUS.FT_OK Then
                    If reply.Length <= 4 Then
                        ftret = FT_STATUS.FT_IO_ERROR
                    Else
                        reply = reply.Substring(1)
                        reply = reply.Substring(0, reply.Length - 3)
                    End If
                End If
                If ftret = FT_STATUS.FT_OK Then
                    If reply.Substring(0, 1) = " " Then reply = reply.Substring(1)
                    Try
                        value = CInt(reply)
                    Catch ex As Exception
                        ftret = FT_STATUS.FT_IO_ERROR
                    End Try
                End If
            End If
            Return ftret = FT_STATUS.FT_OK And Not timedout

        End Function

#Region "Communications funnel"
        'this section handles all communications to the POL board over the FTDI interface
        'Note all calls to Galravel must come via here - allows displaying of current device status in screen etc.
        'Also within here must manage insufficient buffer OK.
        'also serial device should return to 'default' state on error
        Public Function commflush() As FT_STATUS
            ' Drops all bytes still waiting in the device's receive and transmit buffers.
            Return FT_Purge(ftdi_pol_handle, FT_PURGE_TX Or FT_PURGE_RX)
        End Function
        ''' <summary>
        ''' Writes the command and reads up to the terminator byte. The timeout period is passed to
        ''' commread, with 1000 as the default. Without an open handle it returns
        ''' FT_DEVICE_NOT_FOUND and sends nothing.
        ''' </summary>
        Public Function commcommand(ByVal dataout As String, ByVal terminator As Byte, ByRef datain As String, ByRef timedout As Boolean, Optional ByVal timeoutperiod As Long = 1000) As FT_STATUS
            Dim ftret As FT_STATUS
            Dim timeoutretrycount As Integer = 0
            If ftdi_pol_handle = 0 Then Return FT_STATUS.FT_DEVICE_NOT_FOUND
            Do 'do loop to handle time out
                printdevicebufferstatus(ftdi_pol_handle)
                ftret = commwrite(dataout)
                If ftret = FT_STATUS.FT_OK Then ftret = commread(datain, terminator, timedout, timeoutperiod)
                ' After a timeout, waits one second, purges both buffers and tries again. The
                ' first timeout leads to a second attempt. A second timeout ends the loop with
                ' timedout still True, and the purge status is returned.
                If timedout Then
                    System.Threading.Thread.Sleep(1000) 'the device locks up for some time after purge!!!
                    ftret = FT_Purge(ftdi_pol_handle, FT_PURGE_TX Or FT_PURGE_RX)
                    timeoutretrycount += 1
                End If
            Loop Until Not timedout Or timeoutretrycount >= 2 'if timed out can find that it returns to the starting condition
            Return ftret

        End Function
        Public Function commwrite(ByVal dataout As String) As FT_STATUS
            ' Text is encoded as ASCII, so any character outside ASCII is sent as '?'.
            Dim ascii() As Byte = System.Text.Encoding.ASCII.GetBytes(dataout)
            Dim ftret As FT_STATUS
            Dim txbytes As Integer = 0
            Dim writestatus As FT_STATUS
            If writestatus = FT_STATUS.FT_OK Then writestatus = FT_WriteStream(ftdi_pol_handle, ascii, ascii.Length, txbytes)
            ' Every write is followed by a 100 ms pause before the caller goes on to read.
            System.Threading.Thread.Sleep(100)
            Return writestatus

        End Function
        ''' <summary>
        ''' Returns the driver status and puts the number of bytes waiting to be read in rxbytes.
        ''' The transmit count and event state are not passed back.
        ''' </summary>
        Public Function commdatatoread(ByRef rxbytes As Integer) As FT_STATUS
            Dim txbytes As Integer
            Dim eventstatus As Integer
            Return FT_GetStatus(ftdi_pol_handle, rxbytes, txbytes, eventstatus)
        End Function
        ''' <summary>
        ''' Reads one byte into inbyte(0). The driver's count of bytes actually read is not passed
        ''' back, so the returned status is the only sign of whether the read worked.
        ''' </summary>
        Public Function commreadbyte(ByRef inbyte() As Byte) As FT_STATUS
            Dim rxbytes As Integer
            Return FT_Read(ftdi_pol_handle, inbyte, 1, rxbytes)
        End Function
#End Region

    End Class
End Module
