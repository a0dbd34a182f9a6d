' Builds, stores and reloads a polarimeter result made of several scans and their averaged
' reading. calcaverage rebuilds the average from the scans in source and then rebuilds the
' statistics, and recalc re-derives every scan from the current method before averaging. output
' gives either a column list or a matching value list, which savetodatabase inserts as one row.
' loadfromdatabase selects the same columns and passes the tab-split row to fromstring, whose
' fixed indexes must stay aligned with the column order in output. The database helpers open the
' results store and close it afterwards; loadfromdatabase and noofsavedresults can leave it open
' through keepopen until closedatabase is called.
Imports System.Xml.Serialization
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Activator
Imports System.Runtime.InteropServices

Partial Public Module modpolarimeter

    Partial Public Class classresult

        ''' <summary>
        ''' Replaces average with a new reading built from the scans in source. recalcmisc False
        ''' keeps the previous misc values, newtimestamp False keeps the previous time and date, and
        ''' calcnumformat False keeps the previous number format. If average was Nothing, the kept
        ''' values are defaults. source must hold at least one scan, because with zero scans every
        ''' 0/0 division gives NaN.
        ''' </summary>
        Public Sub calcaverage(ByVal recalcmisc As Boolean, ByVal newtimestamp As Boolean, ByVal calcnumformat As Boolean)
            'average over all scans
            Dim tempsum(6) As Double
            Dim miscsum(6) As Double
            ' Keeps the old misc values so they survive the replacement of average when recalcmisc
            ' is False.
            Dim miscsave(6) As Double
            ' These saved fields must be read before average is replaced further down, or they
            ' would be lost.
            Dim averagesave As String
            Dim vdatesave As String
            Dim datenumsave As Date
            Dim datformatsave As Integer

            ' Equation codes for which misc(0) is averaged through its formatted string, like the
            ' reading, rather than as the raw value.
            Dim recalcmiscoptions As Byte() = {&H66, &H6B, &H67, &H69, &H6A}

            If average IsNot Nothing Then
                averagesave = average.time
                vdatesave = average.vdate
                datenumsave = average.datenum
                datformatsave = average.numformat
            End If

            errors = ""


            If average IsNot Nothing Then
                For l As Integer = 0 To 5
                    miscsave(l) = average.misc(l)
                Next
            End If
            ' A fresh reading, so any field of average not set later in this method goes back to
            ' its default.
            average = New classreading

            Dim sum As Double = 0

            For l As Integer = 0 To 5
                tempsum(l) = 0
                miscsum(l) = 0
            Next

            For j As Integer = 0 To source.Count - 1
                ' Each reading is turned into text with its own number format and implicitly
                ' converted back, so the sum uses displayed, rounded values. For example, if that
                ' format keeps three decimals, 12.34567 adds 12.346.
                sum = sum + source(j).reading.ToString(globals.dformToStringFormat(source(j).numformat))
                For l As Integer = 0 To 5
                    ' Temperatures are rounded the same way, to the method's temperature
                    ' resolution, before they are summed.
                    tempsum(l) = tempsum(l) + source(j).temp(l).ToString(method.resoltempstring)
                    If recalcmisc = True Then
                        ' Only index 0 uses the formatted value, and only when the method's
                        ' equation code is in the list above.
                        If recalcmiscoptions.Contains(CByte(method.scaleequation)) And l = 0 Then
                            miscsum(l) = miscsum(l) + source(j).misc(0).ToString(dformToStringFormat(source(j).numformat))
                        Else
                            miscsum(l) = miscsum(l) + source(j).misc(l)
                        End If
                    End If
                Next
            Next


            ' A plain mean of the rounded readings. For example, three scans of 10.001, 10.003 and
            ' 10.002 give 10.002.
            average.reading = sum / source.Count

            For l As Integer = 0 To 5
                average.temp(l) = tempsum(l) / source.Count
                If recalcmisc = True Then
                    average.misc(l) = miscsum(l) / source.Count
                Else
                    average.misc(l) = miscsave(l)
                End If
            Next
            ' The format is worked out from the method and the new average, so it must run after
            ' the reading and temperatures are set.
            If calcnumformat = True Then
                average.numformat = globals.calcdform(method, average)
            Else
                average.numformat = datformatsave
            End If

            average.od = pol.od
            average.equation = method.scaleequation

            If newtimestamp = True Then
                Dim timenow As Date = Now
                ' Builds a zero-padded 24-hour time, for example 09:05:07.
                average.time = timenow.Hour.ToString("00") + ":" + timenow.Minute.ToString("00") + ":" + timenow.Second.ToString("00")
                average.vdate = timenow.ToString(config.datetime.dateformatstring)
                average.datenum = timenow
            Else
                average.time = averagesave
                average.vdate = vdatesave
                average.datenum = datenumsave
            End If

            ' Any recalculation marks the result as unsaved, so a later save is needed to store
            ' it.
            saved = statuses.unsaved

            ' Only measurements are checked against the method limits. Zero and span readings
            ' clear the limit fields and record the current calibration date for the method's
            ' wavelength; any other read type goes to the span branch.
            If readtype = readtypes.measurement Then
                optics.checklimits(average, method)
            Else
                average.limitcount = 0
                average.limlo = 0
                average.limhi = 0
                If readtype = readtypes.zero Then
                    lastzero = optics.newcalib.returncalibwavelen(method.wavelength).current_zero_date_regional
                Else
                    lastspan = optics.newcalib.returncalibwavelen(method.wavelength).current_span_date_regional
                End If
            End If

            ' The four statistics are built from Me after the average and the scans are final, so
            ' they reflect this pass.
            stats(classstat.stat_paramters.reading) = New classstat(Me, classstat.stat_paramters.reading)
            stats(classstat.stat_paramters.tempprobe) = New classstat(Me, classstat.stat_paramters.tempprobe)
            stats(classstat.stat_paramters.tempchamber) = New classstat(Me, classstat.stat_paramters.tempchamber)
            stats(classstat.stat_paramters.angle) = New classstat(Me, classstat.stat_paramters.angle)

            ' The phase is averaged separately, as an unrounded mean over the scans.
            average.workings.phase = 0

            For j As Integer = 0 To source.Count - 1
                average.workings.phase = average.workings.phase + source(j).workings.phase
            Next
            average.workings.phase = average.workings.phase / source.Count
        End Sub
        ''' <summary>
        ''' Copies another result into this one. The method, the average and each scan are copied
        ''' into newly created objects, so changing the copy does not touch the readings of
        ''' sourceresult; stats are not copied.
        ''' </summary>
        Public Sub copycontents(ByVal sourceresult As classresult)

            Me.i = sourceresult.i
            Me.readtype = sourceresult.readtype
            Me.saved = sourceresult.saved
            Me.batch = sourceresult.batch
            Me.user = sourceresult.user
            Me.software = sourceresult.software
            Me.lastzero = sourceresult.lastzero
            Me.lastspan = sourceresult.lastspan
            Me.serialno = sourceresult.serialno
            Me.scaleid = sourceresult.scaleid
            Me.tcid = sourceresult.tcid

            ' Copies element by element into the existing array, so sourceresult.eqconsts needs at
            ' least as many elements as Me.eqconsts.
            For j As Integer = 0 To UBound(Me.eqconsts)
                Me.eqconsts(j) = sourceresult.eqconsts(j)
            Next

            Me.method = New classmethods.classmethod()
            ' Here the source method receives the call and the new method is the argument, unlike
            ' the reading copies below.
            sourceresult.method.copycontents(Me.method)

            Me.average = New classreading
            Me.average.copycontents(sourceresult.average)

            Me.source = New List(Of classreading)

            Dim sourcetemp As classreading

            For j As Integer = 0 To sourceresult.source.Count - 1
                sourcetemp = New classreading
                sourcetemp.copycontents(sourceresult.source(j))
                Me.source.Add(sourcetemp)
            Next
        End Sub
        ''' <summary>
        ''' Recomputes each scan's degree workings and reading from the current method, then
        ''' averages with misc and number format recalculated but the old timestamp kept. The
        ''' readtype parameter hides the field of the same name.
        ''' </summary>
        Public Sub recalc(ByVal readtype As classresult.readtypes)
            For Each scan As classreading In Me.source
                scan.workings.calcdegree(Me.method)
                scan.calcreading(Me.method, readtype)
            Next
            Me.calcaverage(True, False, True)
        End Sub

        ''' <summary>
        ''' columnsonly lists the 113 columns of the full row, and dataonly gives the values in the
        ''' same order for an insert. columnsonlycompact lists 24 of those columns for faster reads.
        ''' With includeindex False the i value is left out, so the values no longer line up with a
        ''' column list that starts with i.
        ''' </summary>
        Public Function output(ByVal outputmode As outputmodes, Optional ByVal includeindex As Boolean = True, Optional ByVal delimiter As String = ",") As String
            Dim result As String = ""
            If outputmode = outputmodes.columnsonly Then
                result = "i,reading,numformat,temp_0,temp_1,temp_2,temp_3,temp_4,misc_0,misc_1,misc_2,misc_3,misc_4,batch,[user],"
                result = result + "time,date,selectedmethod,selectedmethodname,selectedscale,selectedtc,equation,limitcount,limlo,limhi,"
                result = result + "secreading,selectedsecscale,selectedsectc,secnumformat,tubelength,od,stabstat,"
                result = result + "eqconsts_0,eqconsts_1,eqconsts_2,eqconsts_3,eqconsts_4,eqconsts_5,eqconsts_6,"
                result = result + "meqconsts_0,meqconsts_1,meqconsts_2,meqconsts_3,meqconsts_4,meqconsts_5,scans,"
                ' Chr(48 + i) is the digit character, giving sourcetime_0 to sourcetime_9 and the
                ' matching read, temp and dform names.
                For i As Byte = 0 To 9
                    result = result + "sourcetime_" + Chr(48 + i) + ",sourceread_" + Chr(48 + i) + ",sourcetemp_" + Chr(48 + i) + ",sourcedform_" + Chr(48 + i) + ","
                Next
                result = result + "wavelength,settemp,lastzero,lastspan,software,stddevread,stddevtemp,tempformat,range,multiplication," + _
                                                                "stab_mode,stab_parameter,stab_value,stab_noof," + _
                                                                "limits_0_parameter,limits_0_lower,limits_0_upper,limits_1_parameter,limits_1_lower,limits_1_upper," + _
                                                                "comment,secmode,serialno,selectedscaleid,selectedtcid,readtype,servicestatus"
            ElseIf outputmode = outputmodes.columnsonlycompact Then
                result = "i,reading,numformat,temp_0,temp_1,temp_2,temp_3,temp_4,batch,[user],"
                result = result + "time,date,selectedmethodname,selectedscale,selectedtc,tubelength,od,scans,"
                result = result + "wavelength,settemp,tempformat,range,multiplication,readtype"
            ElseIf outputmode = outputmodes.dataonly Then
                If includeindex = True Then result = i.ToString + delimiter
                result = result + average.reading.ToString + delimiter
                result = result + average.numformat.ToString + delimiter
                For j As Byte = 0 To 4
                    result = result + average.temp(j).ToString + delimiter
                Next
                For j As Byte = 0 To 4
                    result = result + average.misc(j).ToString + delimiter
                Next
                ' Text values are wrapped in single quotes and passed through SQL.FormatString,
                ' while numbers are written bare.
                result = result + "'" + SQL.FormatString(batch) + "'" + delimiter
                result = result + "'" + SQL.FormatString(user) + "'" + delimiter
                result = result + "'" + average.time + "'" + delimiter
                result = result + "'" + average.vdate + "'" + delimiter
                ' The selectedmethod column holds the index that methods.findindex returns for the
                ' method name, not the name itself.
                result = result + methods.findindex(method.name).ToString + delimiter
                result = result + "'" + SQL.FormatString(method.name) + "'" + delimiter
                result = result + "'" + SQL.FormatString(method.scale) + "'" + delimiter
                result = result + "'" + SQL.FormatString(method.tc) + "'" + delimiter
                result = result + method.scaleequation.ToString + delimiter
                result = result + average.limitcount.ToString + delimiter
                result = result + average.limlo.ToString + delimiter
                result = result + average.limhi.ToString + delimiter
                result = result + average.secreading.ToString + delimiter
                result = result + "'" + SQL.FormatString(method.secscale) + "'" + delimiter
                result = result + "'" + SQL.FormatString(method.sectc) + "'" + delimiter
                result = result + average.secnumformat.ToString + delimiter
                result = result + method.tubelength.ToString + delimiter
                result = result + average.od.ToString + delimiter
                result = result + "'-'" + delimiter

                ' Writes seven result constants and then six method constants, matching
                ' eqconsts_0..6 and meqconsts_0..5.
                For j As Byte = 0 To 6
                    result = result + eqconsts(j).ToString + delimiter
                Next
                For j As Byte = 0 To 5
                    result = result + method.eqconsts(j).ToString + delimiter
                Next
                result = result + method.scans.ToString + delimiter
                ' Always writes ten scan groups so the value count stays fixed. For example, with
                ' three scans, groups 3 to 9 are four zeros each.
                For j As Byte = 0 To 9
                    If j < source.Count Then
                        result = result + "'" + source(j).time + "'" + delimiter
                        result = result + source(j).reading.ToString + delimiter
                        result = result + source(j).temp(0).ToString + delimiter
                        result = result + source(j).numformat.ToString + delimiter
                    Else
                        result = result + "0" + delimiter
                        result = result + "0" + delimiter
                        result = result + "0" + delimiter
                        result = result + "0" + delimiter
                    End If
                Next
                result = result + method.wavelength.ToString + delimiter
                result = result + method.settemp.ToString + delimiter
                result = result + "'" + SQL.FormatString(lastzero) + "'" + delimiter
                result = result + "'" + SQL.FormatString(lastspan) + "'" + delimiter
                result = result + "'" + SQL.FormatString(software) + "'" + delimiter

                ' stats must already exist, from calcaverage or fromstring, before the data row is
                ' built.
                result = result + Me.stats(classstat.stat_paramters.reading).stddev.ToString + delimiter
                result = result + Me.stats(classstat.stat_paramters.tempprobe).stddev.ToString + delimiter
                result = result + method.resoltemp.ToString + delimiter
                result = result + method.range.ToString + delimiter
                result = result + method.multi.ToString + delimiter
                result = result + method.stability.mode.ToString + delimiter
                result = result + method.stability.parameter.ToString + delimiter
                result = result + method.stability.value.ToString + delimiter
                result = result + method.stability.noof.ToString + delimiter
                ' Exactly two limit slots are written. Limits beyond the second are dropped, and
                ' missing ones are written as three zeros.
                For j As Byte = 0 To 1
                    If j < method.limits.items.Count Then
                        result = result + CType(method.limits.items(j).parameter, Byte).ToString + delimiter
                        result = result + method.limits.items(j).lower.ToString + delimiter
                        result = result + method.limits.items(j).upper.ToString + delimiter
                    Else
                        result = result + "0" + delimiter
                        result = result + "0" + delimiter
                        result = result + "0" + delimiter
                    End If
                Next
                result = result + "'-'" + delimiter
                result = result + CInt(method.secmode).ToString + delimiter

                result = result + "'" + SQL.FormatString(serialno) + "'" + delimiter
                ' The id columns take scaleid and tcid from the method, not from the result's own
                ' scaleid and tcid fields.
                result = result + "'" + SQL.FormatString(method.scaleid.ToString) + "'" + delimiter
                result = result + "'" + SQL.FormatString(method.tcid.ToString) + "'" + delimiter
                result = result + CInt(readtype).ToString + delimiter
                result = result + "'" + servicestatus + "'"
            End If

            Return result
        End Function
        ''' <summary>
        ''' Gives one value per line in a fixed order, so a receiver that reads by position depends
        ''' on this order. E6 writes scientific notation, for example 12.5 becomes 1.250000E+001.
        ''' </summary>
        Public Function outputresulttoserial() As String
            Dim output As String
            output = average.reading.ToString("E6") + vbNewLine
            output = output + average.numformat.ToString + vbNewLine
            output = output + average.od.ToString("0.0") + vbNewLine
            output = output + method.tubelength.ToString("E6") + vbNewLine
            output = output + "-" + vbNewLine 'correction
            For j As Byte = 0 To 5
                ' Writes the average reading's six constants, not the result's eqconsts array used
                ' by output.
                output = output + average.eqconsts(j).ToString("0.0") + vbNewLine
            Next
            output = output + "0" + vbNewLine 'peltier
            ' Writes only temperatures 0 to 3 and misc 0 to 4.
            For j As Byte = 0 To 3
                output = output + average.temp(j).ToString(method.resoltempstring) + vbNewLine
            Next
            output = output + method.wavelength.ToString + vbNewLine
            For j As Byte = 0 To 4
                output = output + average.misc(j).ToString("E6") + vbNewLine
            Next
            output = output + batch + vbNewLine
            output = output + user + vbNewLine
            output = output + average.time + vbNewLine
            output = output + config.datetime.datestrformat(average.vdate) + vbNewLine
            output = output + method.name + vbNewLine
            output = output + method.scale + vbNewLine
            output = output + method.tc + vbNewLine
            output = output + average.limitcount.ToString + vbNewLine
            output = output + average.limlo.ToString + vbNewLine
            output = output + average.limhi.ToString + vbNewLine

            Return output
        End Function
        ''' <summary>
        ''' Opens the results store and uses the current row count as the new index; for example,
        ''' with five rows stored the new row gets i = 5. It then inserts the full column list with
        ''' the matching values and closes the store.
        ''' </summary>
        Public Function savetodatabase() As Boolean
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
            Me.i = SQL.Count("results", "i", "")
            SQL.Add_To_Table("results", Me.output(outputmodes.columnsonly, True, ","), Me.output(outputmodes.dataonly, True, ","))
            ' Marks the object held in result as saved to the database.
            result.saved = statuses.saved_to_database
            SQL.DB_Open(False, "", "")
        End Function
        ''' <summary>
        ''' Opens the store, removes every row of the results table and closes it again.
        ''' </summary>
        Public Function clearall() As Boolean
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
            SQL.Delete_All("results")
            SQL.DB_Open(False, "", "")
        End Function
        ''' <summary>
        ''' Returns the distinct dates that have saved results, at most 366 of them, sorted
        ''' chronologically and reformatted for display. An empty table gives an empty array.
        ''' </summary>
        Public Function recorddates(ByVal newestfirst As Boolean) As String()
            Const baseSize As Short = 2000
            Dim temptable(1, baseSize) As String
            Dim columncount As Integer = 0
            Dim i As Integer
            Dim success As Boolean
            Dim records As String()
            Dim dateslimit As Integer = 0
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
            ' dateslimit is used afterwards as the number of dates read into the first row of
            ' temptable.
            success = SQL.Get_Table("results", temptable, columncount, dateslimit, "", "DISTINCT date", "")
            SQL.DB_Open(False, "", "")
            If dateslimit > 366 Then dateslimit = 366
            ReDim records(dateslimit - 1)
            Dim dates((dateslimit - 1)) As Date
            For i = 0 To dateslimit - 1
                ' Stored dates are parsed with the stored date format and the invariant culture; a
                ' value that does not match that format throws.
                dates(i) = Date.ParseExact(temptable(0, i), config.datetime.dateformatstring, CultureInfo.InvariantCulture)
            Next
            ' Sorting as Date values rather than text gives real calendar order whatever the
            ' stored format is. The reverse then puts the newest date first.
            Array.Sort(dates)
            If newestfirst = True Then
                Array.Reverse(dates)
            End If
            For i = 0 To dateslimit - 1
                records(i) = dates(i).ToString(config.datetime.currentdateformat)
            Next
            Return records
        End Function
        ''' <summary>
        ''' Reads row i into this result. The column list from output decides which fields come
        ''' back, full or compact, and fromstring maps them by position. keepopen True leaves the
        ''' store open for repeated loads until closedatabase is called. The parameter i hides the
        ''' field; the field is set from column 0 in fromstring.
        ''' </summary>
        Public Function loadfromdatabase(ByVal i As Int64, ByVal fulldata As Boolean, Optional ByVal keepopen As Boolean = False) As Boolean
            Dim singledata As String = ""
            Dim dataarray As String()
            If average Is Nothing Then average = New classreading
            If method Is Nothing Then method = New classmethods.classmethod
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
            If fulldata = True Then
                SQL.Get_Text_Generic(output(outputmodes.columnsonly, True, ","), "results", "i=" + i.ToString, singledata)
            Else
                SQL.Get_Text_Generic(output(outputmodes.columnsonlycompact, True, ","), "results", "i=" + i.ToString, singledata)
            End If

            ' The fields of the returned row are split on tab characters, so their order must
            ' match the column list passed above.
            dataarray = singledata.Split(vbTab)
            fromstring(dataarray, fulldata)
            If keepopen = False Then SQL.DB_Open(False, "", "")
        End Function

        Public Sub closedatabase()
            SQL.DB_Open(False, "", "")
        End Sub
        ''' <summary>
        ''' With both filters the criteria are joined with and, with one filter only that filter is
        ''' used, and with neither the empty criteria count every row.
        ''' </summary>
        Public Function noofsavedresults(Optional ByVal keepopen As Boolean = False, Optional ByVal filterdate As String = "", Optional ByVal filterusername As String = "") As Long
            'returns the number of results matching the filtering conditions
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
            Dim sqlcriteria As String = ""
            If filterusername <> "" And filterdate <> "" Then
                sqlcriteria = "[user]='" + SQL.FormatString(filterusername) + "' and date='" + SQL.FormatString(filterdate) + "'"
            ElseIf filterusername <> "" Then
                sqlcriteria = "[user]='" + SQL.FormatString(filterusername) + "'"
            ElseIf filterdate <> "" Then
                sqlcriteria = sqlcriteria + " date='" + SQL.FormatString(filterdate) + "'"
            End If
            Dim result As Long = SQL.Count("results", "i", sqlcriteria)
            If keepopen = False Then SQL.DB_Open(False, "", "")
            Return result
        End Function
        ''' <summary>
        ''' Fills a display row: date, time, batch, user, formatted reading and probe temperature.
        ''' The optical density is optional, and the last cell holds either the method name or
        ''' scale, tc and wavelength. The array needs 7 elements, or 8 when includeod is True.
        ''' </summary>
        Public Sub tostringarray(ByRef stringarray As String(), ByVal includeod As Boolean)
            Dim ptr As Integer = 6
            stringarray(0) = config.datetime.datestrformat(average.vdate)
            stringarray(1) = average.time
            stringarray(2) = batch
            stringarray(3) = user
            stringarray(4) = globals.formatreading(average.reading, average.numformat)
            stringarray(5) = average.temp(0).ToString(method.resoltempstring)
            If includeod = True Then
                stringarray(6) = average.od.ToString("0.0")
                ptr = 7
            End If
            ' ptr is 6 without the optical density and 7 with it, so the method cell always comes
            ' last.
            If methods.usemethods Then
                stringarray(ptr) = method.name
            Else
                stringarray(ptr) = method.scale + " " + method.tc + " " + method.wavelength.ToString
            End If
        End Sub
        ''' <summary>
        ''' Parses a row whose indexes follow the column order of output: 113 fields when fulldata
        ''' is True, otherwise the 24 compact ones. Columns 17, 21, 31, 106, 109 and 110 of the full
        ''' row are not read back. Apart from the guarded reading and misc values, any field that
        ''' does not convert throws.
        ''' </summary>
        Public Sub fromstring(ByRef stringarray As String(), ByVal fulldata As Boolean)
            If average Is Nothing Then average = New classreading
            If method Is Nothing Then method = New classmethods.classmethod
            ' Creates empty statistics when they are missing, so the standard deviations below
            ' have an object to hold them.
            For i As Integer = 0 To 3
                If stats(i) Is Nothing Then stats(i) = New classstat
            Next
            'If fulldata is set, then stringarray containes complete data, otherwise it has only 24 items selected for optimized download
            Me.i = Convert.ToInt64(stringarray(0))
            Try
                average.reading = Convert.ToSingle(stringarray(1))
            Catch ex As Exception
                ' An unreadable reading becomes 999999 instead of stopping the load.
                average.reading = 999999
            End Try
            average.numformat = Convert.ToInt16(stringarray(2))
            For j As Int16 = 0 To 4
                average.temp(j) = Convert.ToSingle(stringarray(3 + j))
            Next
            If fulldata = True Then
                For j As Int16 = 0 To 4
                    Try
                        ' A misc value that does not convert is skipped and keeps its previous
                        ' content.
                        average.misc(j) = Convert.ToSingle(stringarray(8 + j))
                    Catch ex As Exception
                    End Try
                Next
                Me.batch = stringarray(13)
                Me.user = stringarray(14)
                average.time = stringarray(15)
                average.vdate = stringarray(16)
                ' Rebuilds datenum from the stored date and time text.
                convertdatestrtodate(average.vdate + " " + average.time, average.datenum)

                method.name = stringarray(18)
                method.scale = stringarray(19)
                method.tc = stringarray(20)

                average.limitcount = Convert.ToByte(stringarray(22))
                average.limlo = Convert.ToByte(stringarray(23))
                average.limhi = Convert.ToByte(stringarray(24))
                average.secreading = Convert.ToSingle(stringarray(25))
                method.secscale = stringarray(26)
                method.sectc = stringarray(27)
                average.secnumformat = Convert.ToInt16(stringarray(28))
                method.tubelength = stringarray(29)
                average.od = Convert.ToSingle(stringarray(30))
                average.peltierstatus = 0
                For j As Int16 = 0 To 6
                    eqconsts(j) = CSng(stringarray(32 + j))
                Next
                For j As Int16 = 0 To 5
                    method.eqconsts(j) = stringarray(39 + j)
                Next
                method.scans = Convert.ToInt16(stringarray(45))
                ' Scan groups are read only for j below the stored scan count, and at most ten.
                ' For example, j = 2 uses fields 54 to 57.
                If source Is Nothing Then source = New List(Of classreading)
                source.Clear()
                For j As Int16 = 0 To 9
                    If j < method.scans Then
                        Dim sourcetemp As New classreading
                        sourcetemp.time = stringarray(46 + j * 4)
                        sourcetemp.reading = stringarray(47 + j * 4)
                        sourcetemp.temp(0) = stringarray(48 + j * 4)
                        sourcetemp.numformat = stringarray(49 + j * 4)
                        source.Add(sourcetemp)
                    End If
                Next
                method.wavelength = Convert.ToInt16(stringarray(86))
                method.settemp = Convert.ToSingle(stringarray(87))
                lastzero = stringarray(88)
                lastspan = stringarray(89)
                software = stringarray(90)

                Me.stats(classstat.stat_paramters.reading).stddev = Convert.ToSingle(stringarray(91))
                Me.stats(classstat.stat_paramters.tempprobe).stddev = Convert.ToSingle(stringarray(92))

                method.resoltemp = Convert.ToByte(stringarray(93))
                method.range = Convert.ToByte(stringarray(94))
                method.multi = Convert.ToSingle(stringarray(95))
                method.stability.mode = Convert.ToByte(stringarray(96))
                method.stability.parameter = Convert.ToByte(stringarray(97))
                method.stability.value = Convert.ToSingle(stringarray(98))
                method.stability.noof = Convert.ToInt16(stringarray(99))
                method.limits.items.Clear()
                ' Limit items are rebuilt from triples starting at field 100, one for each stored
                ' limit.
                For j As Int16 = 0 To average.limitcount - 1
                    If j < average.limitcount Then
                        Dim limititem As New classmethods.classmethod.classlimits.classlimititem
                        limititem.parameter = Convert.ToByte(stringarray(100 + j * 3))
                        limititem.lower = Convert.ToSingle(stringarray(101 + j * 3))
                        limititem.upper = Convert.ToSingle(stringarray(102 + j * 3))
                        method.limits.items.Add(limititem)
                    End If
                Next

                method.secmode = Convert.ToByte(stringarray(107))
                serialno = stringarray(108)
                readtype = CInt(stringarray(111))
                servicestatus = stringarray(112)
                method.loadpicture(False)
            Else
                ' Compact layout: fields 8 to 23 follow the columnsonlycompact order, after i,
                ' reading, numformat and five temperatures.
                batch = stringarray(8)
                user = stringarray(9)
                average.time = stringarray(10)
                average.vdate = stringarray(11)
                convertdatestrtodate(average.vdate + " " + average.time, average.datenum)
                method.name = stringarray(12)
                method.scale = stringarray(13)
                method.tc = stringarray(14)
                method.tubelength = stringarray(15)
                average.od = Convert.ToSingle(stringarray(16))
                method.scans = Convert.ToInt16(stringarray(17))
                method.wavelength = Convert.ToInt16(stringarray(18))
                method.settemp = Convert.ToSingle(stringarray(19))
                method.resoltemp = Convert.ToByte(stringarray(20))
                method.range = Convert.ToByte(stringarray(21))
                method.multi = Convert.ToSingle(stringarray(22))
                readtype = CInt(stringarray(23))
            End If
        End Sub
    End Class


End Module
