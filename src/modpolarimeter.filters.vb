' Provides device and data helpers for the polarimeter module. classDigiTEC reads and writes
' numeric settings of a controller reached through the D2XX handle ftdi_tec_handle. Every getter
' and setter goes through SendCommand, which frames the command with an address and checksum,
' retries error replies and returns the raw reply for the getters to trim and parse as hex.
' classDigiFilters builds the filter list from the instrument model, or loads it from the filters
' table of a local SQL database, and saveall writes it back. classPol and classscandata are plain
' data holders, and classresult gathers one measurement's method copy, readings, statistics and
' identity strings, then summarises and prints them.
Partial Public Module modpolarimeter

    Partial Public Class classDigiTEC
        Public Enum statuses As Byte
            notready = 0
            startingup = 1
            unstable = 2
            stable = 3
            errors = 4
        End Enum
        ''' <summary>
        ''' Each of these one-line getters sends a fixed two-character command code to address 0 and
        ''' lets GetSingle turn the hex reply into a value divided by 100; the result is False when
        ''' the link times out or the reply can't be parsed.
        ''' </summary>
        Public Function GetINPUT2OFFSET(ByRef offset As Single) As Boolean
            GetINPUT2OFFSET = GetSingle("5b", offset)
        End Function
        Public Function GetPROPORTIONALBANDWIDTH(ByRef p As Single) As Boolean
            GetPROPORTIONALBANDWIDTH = GetSingle("51", p)
        End Function
        Public Function GetINTEGRALGAIN(ByRef i As Single) As Boolean
            GetINTEGRALGAIN = GetSingle("52", i)
        End Function
        Public Function GetDERIVATIVEGAIN(ByRef d As Single) As Boolean
            GetDERIVATIVEGAIN = GetSingle("53", d)
        End Function
        Public Function GetDEADBAND(ByRef d As Single) As Boolean
            GetDEADBAND = GetSingle("59", d)
        End Function
        Public Function GetHEATMULTIPLIER(ByRef d As Single) As Boolean
            GetHEATMULTIPLIER = GetSingle("5c", d)
        End Function
        Public Function GetCOOLMULTIPLIER(ByRef d As Single) As Boolean
            GetCOOLMULTIPLIER = GetSingle("5d", d)
        End Function
        ''' <summary>
        ''' Shared decoder for settings stored as hundredths. The reply is trimmed to its data
        ''' field, read as a 32-bit hex integer and divided by 100. For example, a data field of
        ''' 000004b0 becomes 1200 and then 12.0, and ffffff9c parses as -100 (two's complement) and
        ''' becomes -1.0, which matches what the setters write with ToString("x8").
        ''' </summary>
        Public Function GetSingle(ByVal command As String, ByRef value As Single) As Boolean
            Dim reply As String = ""
            Dim success As Boolean = SendCommand(0, command, reply)
            Dim temp As Int32
            ' SendCommand can return True with an empty reply after repeated error replies, so the
            ' length test is what turns that case into a failure here.
            If success AndAlso reply.Length > 2 Then
                ' The reply keeps the first character received and ends with the "^" terminator;
                ' this drops the leading character, and the next line drops the "^" plus the two
                ' characters before it, leaving only the data field.
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    temp = Int32.Parse(reply, System.Globalization.NumberStyles.HexNumber)
                    ' Integer division is not used: temp / 100 is floating-point, so 1234 gives
                    ' 12.34 rather than 12.
                    value = temp / 100
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If
            GetSingle = success
        End Function
        ''' <summary>
        ''' Same trim as GetSingle but without scaling; the data field is converted with a "&amp;H"
        ''' prefix, so the caller gets the raw integer the controller returned.
        ''' </summary>
        Public Function GetPOWEROFFON(ByRef power As Int32) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String

            command = "46"
            success = SendCommand(0, command, reply)
            If success AndAlso reply.Length > 2 Then
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    power = CInt("&H" & reply)
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If

            GetPOWEROFFON = success
        End Function
        ''' <summary>
        ''' Reads command 02 and expresses it as a percentage of 511. A data field of 1ff (511)
        ''' gives 100, and ff (255) gives about 49.9.
        ''' </summary>
        Public Function GetPOWEROUTPUT(ByRef output As Single) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String
            Dim temp As Int32

            command = "02"
            success = SendCommand(0, command, reply)
            If success AndAlso reply.Length > 2 Then
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    temp = Int32.Parse(reply, System.Globalization.NumberStyles.HexNumber)
                    output = temp / 511 * 100
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If

            GetPOWEROUTPUT = success
        End Function
        ''' <summary>
        ''' Returns the raw alarm word unscaled, so individual bits are left for the caller to test.
        ''' </summary>
        Public Function GetALARMSTATUS(ByRef alarms As Int32) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String

            command = "05"
            success = SendCommand(0, command, reply)
            If success AndAlso reply.Length > 2 Then
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    alarms = CInt("&H" & reply)
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If

            GetALARMSTATUS = success
        End Function
        Public Function GetEEPROMWRITEENABLE(ByRef enable As Int32) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String

            command = "4c"
            success = SendCommand(0, command, reply)
            If success AndAlso reply.Length > 2 Then
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    enable = CInt("&H" & reply)
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If


            GetEEPROMWRITEENABLE = success
        End Function
        ''' <summary>
        ''' Unlike the hundredths getters, this value is parsed as hex but not divided, so it pairs
        ''' with SetFIXEDESIREDCONTROL, which also writes the raw integer.
        ''' </summary>
        Public Function GetFIXEDESIREDCONTROL(ByRef temp As Int32) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String

            command = "50"
            success = SendCommand(0, command, reply)
            If success AndAlso reply.Length > 2 Then
                reply = reply.Substring(1)
                reply = reply.Substring(0, reply.Length - 3)
                Try
                    temp = Int32.Parse(reply, System.Globalization.NumberStyles.HexNumber)
                Catch ex As Exception
                    success = False
                End Try
            Else
                success = False
            End If


            GetFIXEDESIREDCONTROL = success
        End Function
        ''' <summary>
        ''' temp is ByRef but only read; the command is 1c followed by the value as eight lowercase
        ''' hex digits, so 250 is sent as 1c000000fa.
        ''' </summary>
        Public Function SetFIXEDESIREDCONTROL(ByRef temp As Int32) As Boolean
            Dim reply As String = ""
            Dim command As String

            command = "1c" & temp.ToString("x8")
            SetFIXEDESIREDCONTROL = SendCommand(0, command, reply)
        End Function
        ''' <summary>
        ''' Each of these setters scales its Single by 100 and sends it as eight hex digits after a
        ''' fixed command code. It returns only whether SendCommand saw a reply, not whether the
        ''' controller accepted the value.
        ''' </summary>
        Public Function SetINPUT1OFFSET(ByVal offset As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            ' Single times Integer stays Single, and CInt rounds to the nearest integer (ties to
            ' even). For example, 1.25 gives 125, which is written as 0000007d, and -0.5 gives
            ' -50, which is written as ffffffce.
            calcval = CInt(offset * 100I)
            command = "26" & calcval.ToString("x8")
            SetINPUT1OFFSET = SendCommand(0, command, reply)
        End Function
        Public Function SetINPUT2OFFSET(ByVal offset As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(offset * 100I)
            command = "27" & calcval.ToString("x8")
            SetINPUT2OFFSET = SendCommand(0, command, reply)
        End Function
        Public Function SetPROPORTIONALBANDWIDTH(ByVal p As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(p * 100I)
            command = "1d" & calcval.ToString("x8")
            SetPROPORTIONALBANDWIDTH = SendCommand(0, command, reply)
        End Function
        Public Function SetINTEGRALGAIN(ByVal i As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(i * 100I)
            command = "1e" & calcval.ToString("x8")
            SetINTEGRALGAIN = SendCommand(0, command, reply)
        End Function
        Public Function SetDERIVATIVEGAIN(ByVal d As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(d * 100I)
            command = "1f" & calcval.ToString("x8")
            SetDERIVATIVEGAIN = SendCommand(0, command, reply)
        End Function
        Public Function SetDEADBAND(ByVal d As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(d * 100I)
            command = "25" & calcval.ToString("x8")
            SetDEADBAND = SendCommand(0, command, reply)
        End Function
        Public Function SetHEATMULTIPLIER(ByVal d As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(d * 100I)
            command = "0c" & calcval.ToString("x8")
            SetHEATMULTIPLIER = SendCommand(0, command, reply)
        End Function
        Public Function SetCOOLMULTIPLIER(ByVal d As Single) As Boolean
            Dim reply As String = ""
            Dim command As String
            Dim calcval As Int32

            calcval = CInt(d * 100I)
            command = "0d" & calcval.ToString("x8")
            SetCOOLMULTIPLIER = SendCommand(0, command, reply)
        End Function
        ''' <summary>
        ''' The enable flag is sent unscaled, as eight hex digits after command 34.
        ''' </summary>
        Public Function SetEEPROMWRITEENABLE(ByVal enable As Int32) As Boolean
            Dim reply As String = ""
            Dim command As String

            command = "34" & enable.ToString("x8")
            SetEEPROMWRITEENABLE = SendCommand(0, command, reply)
        End Function
        ''' <summary>
        ''' This is the only setter that coordinates with digiTECCollect. When collection is
        ''' running, it raises the pause flag and waits 500 ms before the command is written.
        ''' </summary>
        Public Function SetPOWERONOFF(ByVal power As Int32) As Boolean
            Dim reply As String = ""
            Dim success As Boolean
            Dim command As String

            If digiTECCollect.running Then
                digiTECCollect.pause = True
                System.Threading.Thread.Sleep(500)
            End If

            command = "2d" & power.ToString("x8")
            success = SendCommand(0, command, reply)

            ' The pause flag is cleared in every case, including when collection was not running
            ' and was never paused here.
            digiTECCollect.pause = False
            SetPOWERONOFF = success
        End Function
        ''' <summary>
        ''' Sends one framed command and gathers the reply one byte at a time until "^" arrives. The
        ''' return value reflects only whether a reply ended before the 1000 ms timeout. An error
        ''' reply (shorter than nine characters, or eight X characters after the first one) is
        ''' purged and the command is re-sent, with at most two sends in all. If both replies are
        ''' errors, the result is True with reply left empty, which callers detect through the
        ''' reply's length.
        ''' </summary>
        Private Function SendCommand(ByVal address As Byte, ByVal command As String, ByRef reply As String) As Boolean
            Dim ReadBuf(10) As Byte
            Dim WriteBuf() As Byte
            Dim WriteString As String = ""
            Dim command_string As String
            Dim sum As Int32
            Dim BytesReturned As Int32
            Dim BytesWritten As Long
            Dim ftStatus As D2XX_mod.FT_STATUS
            Dim i As Integer
            Dim RxBytes As Int32
            Dim timetaken As New Stopwatch
            Dim rxtimeout As Boolean
            Dim skipfirst As Boolean
            Dim responded As Boolean
            Dim retriesneeded As Integer = 0
            Dim sendok As Boolean

            '''construct command first
            command_string = "*" & address.ToString("x2")
            command_string += command
            ' The frame is "*", the address as two hex digits, the command, the checksum as two
            ' hex digits, and a carriage return. The checksum covers everything after "*". For
            ' address 0 and command 05, the sum of "0005" is 48+48+48+53 = 197, so the frame is
            ' *0005c5 followed by CR.
            sum = CalcChecksumTC3625(command_string.Substring(1))
            command_string = command_string & sum.ToString("x2") & Chr(13)

            WriteBuf = System.Text.Encoding.ASCII.GetBytes(command_string)

            ' A timeout ends this loop at once without a retry; only error replies cause another
            ' send.
            Do
                ''
                '' Send command
                ''
                ftStatus = D2XX_mod.FT_WriteStream(ftdi_tec_handle, WriteBuf, WriteBuf.Length, BytesWritten)

                ''
                '' Wait for reply
                ''
                timetaken.Reset()
                timetaken.Start()
                rxtimeout = False
                skipfirst = True
                ' Clearing the last byte read keeps a "^" left over from a previous attempt from
                ' ending the wait immediately.
                ReadBuf(0) = &H0
                Do
                    ftStatus = D2XX_mod.FT_GetStatus(ftdi_tec_handle, RxBytes, BytesReturned, i)
                    If RxBytes > 0 Then
                        ' The first poll that finds bytes waiting reads nothing and only clears
                        ' the flag, so reading starts on the next pass. No byte is discarded by
                        ' this step.
                        If skipfirst Then
                            skipfirst = False
                        Else
                            ftStatus = D2XX_mod.FT_Read(ftdi_tec_handle, ReadBuf, 1, BytesReturned)
                            reply += Chr(ReadBuf(0))
                        End If

                    Else

                        System.Threading.Thread.Sleep(10)
                    End If
                    ' The 1000 ms limit is measured from this attempt's send; while no bytes are
                    ' waiting, the loop sleeps 10 ms between polls.
                    If timetaken.ElapsedMilliseconds > 1000 Then
                        rxtimeout = True

                    End If
                Loop Until Chr(ReadBuf(0)) = "^" Or rxtimeout
                If Not rxtimeout Then

                    sendok = False
                    ' Any reply under nine characters, "^" included, is treated as an error reply
                    ' rather than as data.
                    If reply.Length < 9 Then
                        'command returned errors, but still sending correctly
                        sendok = True
                    ElseIf reply.Substring(1, 8) = "XXXXXXXX" Then
                        'command returned errors, but still sending correctly
                        sendok = True
                    Else
                        responded = True
                    End If

                    ' Before the retry, the reply is cleared so the next attempt doesn't append to
                    ' it, and after a 100 ms pause the receive buffer is purged to drop any stray
                    ' bytes.
                    If sendok Then
                        responded = False
                        reply = ""
                        retriesneeded += 1
                        System.Threading.Thread.Sleep(100)
                        ftStatus = D2XX_mod.FT_Purge(ftdi_tec_handle, D2XX_mod.FT_PURGE_.FT_PURGE_RX)

                    End If

                Else
                    'exiting due to timeout
                    responded = True
                End If

            Loop Until responded Or retriesneeded >= 2


            ' retriesneeded reaching 2 also ends the loop with rxtimeout False, so exhausted
            ' retries still report True.
            SendCommand = Not rxtimeout
        End Function
        ''' <summary>
        ''' Sums the ASCII codes of the string and keeps the low byte. For example, "0005" sums to
        ''' 197, which fits a byte and is returned as 197.
        ''' </summary>
        Private Function CalcChecksumTC3625(ByVal data As String) As Int32
            Dim i As Integer
            Dim a As Int32
            a = 0

            For i = 0 To data.Length - 1
                a += Asc(data.Substring(i, 1))
            Next i

            CalcChecksumTC3625 = a And 255
        End Function
    End Class

        ''' <summary>
        ''' Holds the list of filters available on the instrument. selected is an index into items,
        ''' and initialise sets it back to 0.
        ''' </summary>
        Public Class classDigiFilters


            Public selected As Integer = 0
            Public items As New List(Of classDigiFilter)
            ''' <summary>
            ''' One filter entry. wavelength is an Integer, so the Single passed to either
            ''' constructor is rounded when stored.
            ''' </summary>
            Public Class classDigiFilter
                Public wavelength As Integer
                Public title As String 'optional
                Public position As Integer
                Public steps As Integer
                ''' <summary>
                ''' Used by load to take every field as stored in the filters table.
                ''' </summary>
                Public Sub New(ByVal _wavelength As Single, ByVal _title As String, ByVal _position As Integer, ByVal _steps As Integer)
                    wavelength = _wavelength
                    title = _title
                    position = _position
                    steps = _steps
                End Sub
                ''' <summary>
                ''' Fills title, position and steps from a fixed table of known wavelengths. Any
                ''' other value stops in the debugger and leaves those three fields at their
                ''' defaults (Nothing, 0, 0).
                ''' </summary>
                Public Sub New(ByVal _wavelength As Single)
                    wavelength = _wavelength
                    Select Case wavelength
                        Case 589
                            title = "sodium"
                            position = 0
                            steps = 400
                        Case 882
                            title = ""
                            position = -100
                            steps = 500
                        Case 880
                            title = ""
                            position = -100
                            steps = 500
                        Case 633
                            title = ""
                            position = -150
                            steps = 500
                        Case 546
                            title = "mercury e (green)"
                            position = -25
                            steps = 500
                        Case 436
                            title = ""
                            position = -50
                            steps = 400
                        Case 405
                            title = ""
                            position = -100
                            steps = 500
                        Case 365
                            title = ""
                            position = -125
                            steps = 600
                        Case 325
                            title = ""
                            position = -150
                            steps = 800
                        Case Else
                            Debugger.Break()
                    End Select
                End Sub
                Public Enum outputmodes
                    columnsonly
                    dataonly
                    columndata
                End Enum
                ''' <summary>
                ''' Builds the text saveall hands to the database. For 589, columnsonly gives the
                ''' column list, dataonly gives 589,'sodium',0,400, and any other mode gives
                ''' wavelength=589,title='sodium',position=0,steps=400.
                ''' </summary>
                Public Function output(ByVal outputmode As outputmodes) As String
                    Dim temp As String
                    If outputmode = outputmodes.columnsonly Then
                        temp = "wavelength,title,position,steps"
                    ElseIf outputmode = outputmodes.dataonly Then
                        temp = wavelength.ToString & ","
                        temp = temp & "'" & title.ToString & "'" & ","
                        temp = temp & position.ToString & ","
                        temp &= steps.ToString
                    Else
                        temp = "wavelength=" & wavelength.ToString & ","
                        temp = temp & "title='" & title.ToString & "'" & ","
                        temp = temp & "position=" & position.ToString & ","
                        temp = temp & "steps=" & steps.ToString
                    End If
                    output = temp
                End Function
            End Class

            ''' <summary>
            ''' Reads the filters table into items, first bringing an older table up to date. The
            ''' database is opened at the start and the DB_Open(False) call at the end is its paired
            ''' closing call.
            ''' </summary>
            Public Sub load()
                Dim m_dbArray(10, 10) As String
                Dim columncount As Int32 = 0
                Dim rowcount As Int32 = 0

                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "<sensor-db-password>")


                Dim metadatatable(20) As String

                Dim res As Boolean

                ' Reads the filters table's column names from information_schema into
                ' metadatatable; the "steps" check below depends on this list.
                res = SQL.Get_Column("column_name", "information_schema.columns", metadatatable, "", "table_name='filters'")
                ' The upgrade runs only when the column lookup succeeds and "steps" is not among
                ' the names. It adds the column, sets every row to 200, then recomputes steps per
                ' wavelength from scanfactor.
                If res AndAlso Not metadatatable.Contains("steps") Then
                    'update to new version of filters database
                    res = SQL.Insert_Column("filters", "steps", "smallint")
                    If res Then
                        res = SQL.Set_Text_Generic("steps", "filters", "", "200")
                        'updates to new database
                        res = SQL.Get_Table("filters", m_dbArray, columncount, rowcount, "", "wavelength,scanfactor", "")
                        Dim j As Integer
                        For i As Integer = 0 To rowcount - 1
                            'original values are in stepbehaviour in new version it will be steps
                            j = CInt((CSng(m_dbArray(1, i)) * 200.0F + 200.0F))
                            res = SQL.Set_Text_Generic("steps", "filters", "wavelength=" & m_dbArray(0, i).ToString, j.ToString)
                        Next
                    End If
                End If

                ''Open Filter wheel database and reading filter settings to filters global
                res = SQL.Get_Table("filters", m_dbArray, columncount, rowcount, "", "wavelength,title,position,steps", "")
                ' items is emptied before the rows are added, so a repeated load replaces the list
                ' rather than extending it. The array is indexed as (column, row) in the order of
                ' the requested columns.
                items.Clear()
                For i As Integer = 0 To rowcount - 1
                    items.Add(New classDigiFilter(CSng(m_dbArray(0, i)), m_dbArray(1, i), CInt(m_dbArray(2, i)), CInt(m_dbArray(3, i))))
                Next

                SQL.DB_Open(False, "", "")

            End Sub
            ''' <summary>
            ''' Replaces the whole filters table with the current items: it deletes every row, then
            ''' inserts one row per item using the column list and data string from output.
            ''' </summary>
            Public Sub saveall()
                Dim m_dbArray(10, 10) As String
                Dim columncount As Int32 = 0
                Dim rowcount As Int32 = 0

                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "<sensor-db-password>")

                Dim res As Boolean

                ''Open Filter wheel database and writing filter settings from filters global
                SQL.Delete_All("filters")
                For i As Integer = 0 To items.Count - 1
                    res = SQL.Add_To_Table("filters", items(i).output(modpolarimeter.classDigiFilters.classDigiFilter.outputmodes.columnsonly), items(i).output(modpolarimeter.classDigiFilters.classDigiFilter.outputmodes.dataonly))
                Next

                SQL.DB_Open(False, "", "")

            End Sub
            ''' <summary>
            ''' Rebuilds items from the instrument model. Each wavelength has a list of models; a
            ''' filter is added when globals.instrument.model is in that wavelength's list.
            ''' Wavelengths named in customconfig, a comma-separated list such as "633,365", have
            ''' two extra model names appended to their lists first.
            ''' </summary>
            Public Sub initialise(Optional ByVal customconfig As String = "")
                Dim ADS688() As String = {"ADS622"}
                Dim ADS690() As String = {"ADS620"}
                Dim ADP633() As String = {"ADP663"}
                Dim ADP589() As String = {"ADP610", "ADP620", "ADP622", "ADP640", "ADP650", "ADP660", "ADP663", "ADS610", "ADS620", "ADS622"}
                Dim ADP546() As String = {"ADP620", "ADP640", "ADP650", "ADP660", "ADP663"}
                Dim ADP436() As String = {"ADP640", "ADP650", "ADP660", "ADP663"}
                Dim ADP405() As String = {"ADP640", "ADP650", "ADP660", "ADP663"}
                Dim ADP365() As String = {"ADP622", "ADP650", "ADP660", "ADP663"}
                Dim ADP325() As String = {"ADP660"}

                items.Clear()

                ' The config only widens the model lists; it never adds a filter by itself. Items
                ' are always added in the fixed order 589, 882, 880, 633, 546, 436, 405, 365, 325,
                ' whatever order the config uses.
                If customconfig <> "" Then
                    Dim customconfigsplit() As String = customconfig.Split(","c)
                    If customconfigsplit.Contains("882") Then
                        add690filter(ADS688)
                    End If

                    If customconfigsplit.Contains("880") Then
                        add690filter(ADS690)
                    End If

                    If customconfigsplit.Contains("633") Then
                        add690filter(ADP633)
                    End If

                    If customconfigsplit.Contains("589") Then
                        add690filter(ADP589)
                    End If

                    If customconfigsplit.Contains("546") Then
                        add690filter(ADP546)
                    End If

                    If customconfigsplit.Contains("436") Then
                        add690filter(ADP436)
                    End If

                    If customconfigsplit.Contains("405") Then
                        add690filter(ADP405)
                    End If

                    If customconfigsplit.Contains("365") Then
                        add690filter(ADP365)
                    End If

                    If customconfigsplit.Contains("325") Then
                        add690filter(ADP325)
                    End If
                End If

                'ADP589 contains ADP6xx all the others only contain a few of the models so we can rely on config file for those
                If ADP589.Contains(globals.instrument.model) Then
                    ' The numeric argument must be one of the wavelengths the single-argument
                    ' constructor knows, or its fields stay unset.
                    items.Add(New classDigiFilter(589))
                End If

                If ADS688.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(882))
                End If

                If ADS690.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(880))
                End If

                If ADP633.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(633))
                End If

                If ADP546.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(546))
                End If

                If ADP436.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(436))
                End If

                If ADP405.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(405))
                End If

                If ADP365.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(365))
                End If

                If ADP325.Contains(globals.instrument.model) Then
                    items.Add(New classDigiFilter(325))
                End If

                ' The rebuilt list is written straight to the database, replacing whatever load
                ' would have read.
                saveall()

                selected = 0

            End Sub
            ''' <summary>
            ''' Grows the passed array by two and writes the two extra model names into the new last
            ''' slots. For example, a one-element list is resized to three elements, and indices 1
            ''' and 2 are filled. ByRef is required so the caller's variable receives the resized
            ''' array.
            ''' </summary>
            Private Sub add690filter(ByRef filters() As String)
                ReDim Preserve filters(filters.Count + 1)
                filters(filters.Count - 2) = "ADP690"
                filters(filters.Count - 1) = "ADS690"
            End Sub

            ''' <summary>
            ''' Maps a nominal integer wavelength to the Single value used in calculations. For
            ''' example, 436 gives 435.82 and 883 gives 882.6; a value not listed, such as 700,
            ''' comes back unchanged as 700.
            ''' </summary>
            Public Function wavelensingle(ByVal wavelenin As Integer) As Single
                Select Case wavelenin
                    Case 325
                        wavelensingle = 325.773
                    Case 365
                        wavelensingle = 365.398
                    Case 405
                        wavelensingle = 405.009
                    Case 436
                        wavelensingle = 435.82
                    Case 546
                        wavelensingle = 546.2271
                    Case 578
                        wavelensingle = 578.385
                    Case 587
                        wavelensingle = 587.0
                    Case 589
                        wavelensingle = 589.44
                    Case 633
                        wavelensingle = 632.991
                    Case 880
                        wavelensingle = 880
                    Case 882
                        wavelensingle = 882.0
                    Case 883
                        wavelensingle = 882.6
                    Case Else
                        wavelensingle = wavelenin
                End Select
            End Function
            ''' <summary>
            ''' Linear search from the start of items; the first match wins. When nothing matches,
            ''' index ends at items.Count and the result is False.
            ''' </summary>
            Public Function searchwavelength(ByVal wavelength As Integer, ByRef index As Integer) As Boolean
                index = 0

                Do While index < items.Count AndAlso items(index).wavelength <> wavelength
                    index += 1
                Loop
                searchwavelength = index < items.Count
            End Function
            ''' <summary>
            ''' Same search as searchwavelength but returns only the index. A missing wavelength
            ''' returns items.Count, for example 3 for a three-item list, so callers must
            ''' range-check the result before indexing.
            ''' </summary>
            Public Function returnwavelengthindex(ByVal wavelength As Integer) As Integer
                Dim index As Integer = 0
                Do While index < items.Count AndAlso items(index).wavelength <> wavelength
                    index += 1
                Loop
                returnwavelengthindex = index
            End Function
            ''' <summary>
            ''' Returns the wavelengths as strings in list order, for example {"589", "546"}.
            ''' Joining with commas and dropping the last comma before splitting yields exactly one
            ''' entry per item.
            ''' </summary>
            Public Function available() As String()
                Dim temp As String = ""
                For Each item As classDigiFilter In items
                    temp &= item.wavelength.ToString & ","
                Next
                temp = temp.Substring(0, temp.Length - 1)
                Return temp.Split(",")
            End Function
        End Class

        ''' <summary>
        ''' Plain holder of polarimeter readings and identity values; it has no methods, and od
        ''' starts at -9999 while every other field starts at its type default.
        ''' </summary>
        Public Class classPol
        'marked when a polcmd is placed into buffer
        Public polbuf As Integer

        Public level As Single 'Intensity I currently working at
        Public cvled As Single
        Public phase As Single
        Public phaseavg As Single
        Public degree As Single
        Public reading As Single
        Public temps(2) As Single
        Public leveldb As Single
        Public absod As Single

        'Safe /Last needed OD value calculated
        Public od As Single = -9999 'polariserror
        Public odz As Single
        Public motorv As Single
        Public motorfluc As Single
        Public phasefreq As Single

        Public serial As String
        Public version As String
        Public pcb As Integer
        Public mainpcbvers As Integer
        Public detector As Integer
        Public probeconst As Integer
        Public probetype As Integer 'currently only supports analogue prob  = 1
        Public probevariant As Integer
        Public vledsp As Single
        Public vledspfc As Single 'single point span value
        Public spancu As Double
        Public spanfc As Double
        Public ledcurrent As Int32
        Public wavconst As Single

        Public running As Boolean
        Public defaultrequested As Boolean 'set by user give value from pick form to modtimer. Value from PIC form not known

        Public polsetled As Boolean

    End Class

    ''' <summary>
    ''' Holds one scan: three rows of 1001 points, plus three- and six-element auxiliary arrays.
    ''' </summary>
    Public Class classscandata

    Public datapoints(2, 1000) As Integer
    Public datam(2) As Integer
    Public dataq(5) As Integer
    ''' <summary>
    ''' Copies element by element into this object's own arrays rather than assigning the source's
    ''' arrays. Later changes to source therefore don't show up here. The loop bounds must be kept
    ''' in step with the array declarations above.
    ''' </summary>
    Public Sub copycontents(ByRef source As classscandata)
        For i As Integer = 0 To 2
            For j As Integer = 0 To 1000
                datapoints(i, j) = source.datapoints(i, j)
            Next
        Next
        For i As Integer = 0 To 2
            datam(i) = source.datam(i)
        Next
        For i As Integer = 0 To 5
            dataq(i) = source.dataq(i)
        Next
    End Sub

End Class

Partial Public Class classresult
        Public i As Int64

        Public saved As Byte
        '0 = this is the last result and has not been saved
        '1 = this result has been saved and there is no new result
        '2 = this result has not been saved and that was been a sequence of measurement
        Public batch As String = "-"
        Public user As String = "-"

        ''' <summary>
        ''' Resets the shared modpolarimeter.result, not the instance it is called on, to its
        ''' default save state with "-" for user and batch.
        ''' </summary>
        Public Sub clear()
            modpolarimeter.result.saved = classresult.actions.none
            modpolarimeter.result.user = "-"
            modpolarimeter.result.batch = "-"
        End Sub

    ''' <summary>
    ''' Seven constants (indices 0–6); the full constructor copies the caller's array into them, so
    ''' that array may hold at most seven entries.
    ''' </summary>
    Public eqconsts(6) As Double 'conversion constants for converting detector counts to measured reading

    Public readtype As readtypes 'transmission or optical rotation
    Public errors As String = ""
    Public detectionparamters As String = ""
    Public lastzero As String
    Public lastspan As String
    Public software As String
    Public serialno As String
    Public scaleid As String
    Public tcid As String
    Public servicestatus As String

    Public method As classmethods.classmethod 'must be public, decode called within it
    Public average As classreading

    Public source As List(Of classreading)

    ''' <summary>
    ''' Five slots; the full constructor fills four of them using classstat.stat_paramters, and the
    ''' STATS_ constants give the indices 0 to 3.
    ''' </summary>
    Public stats(4) As classstat
    Public Const STATS_READING As Integer = 0
    Public Const STATS_TEMPPROBE As Integer = 1
    Public Const STATS_TEMPCHAMBER As Integer = 2
    Public Const STATS_ANGLE As Integer = 3

    ''' <summary>
    ''' Joins every source reading, formatted with its own number format, into one comma-separated
    ''' string. For example, two readings give "a,b", and an empty list gives "no measurement
    ''' calculated". source must have been created, which only the full constructor does here.
    ''' </summary>
    Public Function sourcesummary() As String
        Dim temp As String = ""
        For index As Integer = 0 To source.Count - 1
            temp = temp & formatreading(source(index).reading, source(index).numformat) & ","
        Next
        If temp.Length > 0 Then
            temp = temp.Substring(0, temp.Length - 1)
        Else
            temp = "no measurement calculated"
        End If
        sourcesummary = temp
    End Function

    ''' <summary>
    ''' Captures one measurement's context. It records software and serial identity, and takes the
    ''' last zero and span dates from the calibration for the currently selected method's
    ''' wavelength. It then creates fresh reading, method, list and stat objects, stores batch and
    ''' user, and copies the constants.
    ''' </summary>
    Public Sub New(ByVal sourcemethod As classmethods.classmethod, ByVal _eqconsts() As Double, Optional ByVal _batch As String = "-", Optional ByVal _user As String = "-")
        software = instrument.software(True, False, False)
        serialno = instrument.serialno
        lastzero = optics.newcalib.returncalibwavelen(globals.methods.items(globals.methods.selected).wavelength).current_zero_date_regional()
        lastspan = optics.newcalib.returncalibwavelen(globals.methods.items(globals.methods.selected).wavelength).current_span_date_regional()
        Me.average = New classresult.classreading
        Me.method = New classmethods.classmethod
        ' The method is copied into a new object through copycontents rather than referenced, so
        ' later edits to sourcemethod don't change this result.
        globals.methods.copycontents(sourcemethod, Me.method)
        Me.source = New List(Of classresult.classreading)
        Me.stats(classstat.stat_paramters.reading) = New classresult.classstat
        Me.stats(classstat.stat_paramters.tempprobe) = New classresult.classstat
        Me.stats(classstat.stat_paramters.tempchamber) = New classresult.classstat
        Me.stats(classstat.stat_paramters.angle) = New classresult.classstat
        Me.batch = _batch
        Me.user = _user
        For i As Integer = 0 To UBound(_eqconsts)
            Me.eqconsts(i) = _eqconsts(i)
        Next
    End Sub

    ''' <summary>
    ''' Sets only identity and service status; average, method, source and stats stay Nothing, so
    ''' sourcesummary and printresult need them assigned first.
    ''' </summary>
    Public Sub New()
        software = instrument.software(True, False, False)
        serialno = instrument.serialno
        servicestatus = "-,-"
    End Sub

    ''' <summary>
    ''' Prints the averaged reading. A network printer connection is opened first and closed at the
    ''' end, and each other printer type skips both steps.
    ''' </summary>
    Public Sub printresult(ByRef printer As Byte, ByRef printeripaddress As System.Net.IPAddress) 'just doing printer
        Dim d As String = formatreading(Me.average.reading, Me.average.numformat)
        Dim time As New Stopwatch
        Dim printstring As New Text.StringBuilder
        If printer = classconfig.classrecord.printertype.network Then
            opennetworkprinterconnection(printeripaddress)

        End If

        'printing sample number
        If printheader = 0 Or config.service.alwaysprintheader <> 0 Then
            ' The header prints on the first print while the shared printheader counter is 0, or
            ' every time when alwaysprintheader is set; the counter is then incremented.
            print24columnheader(True, Me, printer)
            printheader += 1
        End If

        print24columndata(Me, printer)

        ' Two blank lines go out before the form feed only when the zebra printer setting is off
        ' and alwaysprintheader is on.
        If config.service.usezebraprinter <> 0 Then
        Else
            If config.service.alwaysprintheader <> 0 Then
                sendstringtoprinter(vbCrLf & vbCrLf, printer)
            End If
        End If

        sendformfeedtoprinter(printer)

        If printer = classconfig.classrecord.printertype.network Then
            closenetworkprinterconnection()

        End If
    End Sub


End Class
End Module
