' Turns a raw phase measurement into a scaled polarimeter reading and exports saved results from
' the results database to a CSV file on a USB disk. classworkingdata.calcdegree must run first: it
' corrects the raw phase step by step and stores each stage, ending in degree.
' classreading.calcreading then converts workings.degree into reading through the method's scale
' equation and copies time, date and temperatures from workings. Several steps read module-level
' state (methods.selected, the module-level result, pol, config) rather than their arguments, so
' the selected method and the shared result object must be set up before these calls. limlo and
' limhi hold limit failures as bit masks, which the limitfailed functions test.
Imports System.Data.SqlServerCe
Imports Microsoft.WindowsCE.Forms
Imports ADP600.globals

Partial Public Module modpolarimeter


    Partial Public Class classresult

        ''' <summary>
        ''' Returns True when any limit of the selected method that checks this parameter failed in
        ''' the module-level result's average, not in this instance. With an empty limits list the
        ''' loop does not run and the result is False.
        ''' </summary>
        Public Function limitfailed(ByVal parameter As classmethods.classmethod.classlimits.parameters) As Boolean
            Dim result As Boolean = False
            Dim limitno As Byte
            For limitno = 1 To methods.items(methods.selected).limits.items.Count
                If methods.items(methods.selected).limits.items(limitno - 1).parameter = parameter Then
                    ' The bit tested is the limit's position in the list, so a match on the third
                    ' limit (limitno 3) tests mask 4 in both limlo and limhi.
                    If (modpolarimeter.result.average.limlo And (1 << (limitno - 1))) <> 0 Or (modpolarimeter.result.average.limhi And (1 << (limitno - 1))) <> 0 Then
                        result = True
                    End If
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Writes _noofsavedresults rows to a new results.csv and reports progress on picprogress.
        ''' Exactly one USB disk must be present; zero or several disks show a dialog and return
        ''' False without writing. Any failure to create the writer, write a line or close the file
        ''' shows dialog 282 and returns False. True is returned only when the single-disk branch
        ''' finishes with no failure.
        ''' </summary>
        Public Function exporttousb(ByRef picprogress As PictureBox, ByVal filterdate As String, ByVal _noofsavedresults As Long, ByRef picboxIcon As PictureBox) As Boolean
            Dim usbroot As String = ""
            Dim Success As Boolean = False
            Dim failed As Boolean = False
            Dim usbfile As System.IO.StreamWriter = Nothing
            Dim resultno As Integer
            Dim line As String
            Dim scanno As Integer
            Dim resultindex As Integer = 0

            picprogress.Visible = True
            drawprogress(picprogress, picboxIcon, lang.names(130))
            If colourandconnect.usbdisk.noofusbdisks(True) = 1 Then
                If colourandconnect.usbdisk.singleusbdiskname(usbroot) = True Then
                    ' The folder is the disk root, the instrument serial number, "Exported
                    ' Results" and the current time to the second, so exports made in different
                    ' seconds land in separate folders.
                    Dim usbdirectoryResults As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(usbroot & "\" & instrument.serialno & "\Exported Results\" & Now.ToString("yyMMdd_HHmmss"))
                    syslog.add(classsyslog.types.information, "Results exported to USB (" & usbdirectoryResults.FullName & ")")
                    If usbdirectoryResults.Exists = False Then
                        Try
                            usbdirectoryResults.Create()
                        Catch exp As Exception
                            Success = False
                        End Try
                    End If
                    Try
                        ' If the folder could not be created, opening the file here throws and
                        ' sets failed, which skips the header and the row loop.
                        usbfile = New System.IO.StreamWriter(usbdirectoryResults.FullName & "\results.csv")
                    Catch exp As Exception
                        failed = True
                    End Try
                    If failed = False Then
                        If filterdate <> "" Then
                            ' The database is opened only for the filtered lookup; the
                            ' DB_Open(False) call after the loop runs either way.
                            DB_Open(True, "\SDMemory\ADP600\Databases\results.sdf", "YOUR_DATABASE_PASSWORD")
                            ' Quotes are doubled for the SQL literal. With no filter date resultindex
                            ' stays 0, so the export starts from index 0.
                            resultindex = Min("results", "i", "date=" & "'" & filterdate.Replace("'", "''") & "'")
                        End If

                        ' The header has 8 fixed columns followed by 10 time, 10 reading and 10
                        ' temperature columns, 38 in all, matching the rows built below.
                        line = "Index,Date,Time,Batch,Operator,Reading,Temp,Settings,"
                        For scanno = 0 To 9
                            line = line & "Scan_" & (scanno + 1).ToString("00") & "_Time,"
                        Next
                        For scanno = 0 To 9
                            line = line & "Scan_" & (scanno + 1).ToString("00") & "_Reading,"
                        Next
                        For scanno = 0 To 9
                            line = line & "Scan_" & (scanno + 1).ToString("00") & "_Temp,"
                        Next

                        ' Each column is written with a trailing comma, so the last one is removed
                        ' before the line is written.
                        line = line.Substring(0, line.Length - 1)
                        Try
                            usbfile.WriteLine(line)
                        Catch exp As Exception
                            failed = True
                        End Try
                    End If
                    resultno = 0
                    ' Rows are read by consecutive index from resultindex upward, one per result. The
                    ' loop stops at the first failed write.
                    Do While resultno < _noofsavedresults And failed = False
                        drawprogress(picprogress, picboxIcon, lang.names(231) & (resultno + 1).ToString & lang.names(88) & _noofsavedresults.ToString)
                        ' Loads the row at resultindex into the module-level result, whose average
                        ' and source fields fill the columns below.
                        result.loadfromdatabase(resultindex, True, False)
                        ' Batch and operator are wrapped in double quotes so that commas inside
                        ' them stay within one CSV column.
                        line = resultindex.ToString & "," & config.datetime.datestrformat(result.average.vdate) & "," & result.average.time & ",""" & result.batch & """,""" & result.user & """," & formatreading(result.average.reading, result.average.numformat) & "," & result.average.temp(0).ToString(result.method.resoltempstring()) & ","

                        ' The Settings column is the method name when methods are in use.
                        ' Otherwise it is the scale with ° replaced by an apostrophe, then the tc
                        ' name inside quotes, followed by the wavelength and the scan count after
                        ' the closing quote in the same column.
                        If methods.usemethods <> 0 Then
                            line = line & """" & result.method.name & ""","
                        Else
                            line = line & """" & result.method.scale.Replace("°", "'") & " " & result.method.tc & """ " & result.method.wavelength.ToString & " " & result.method.scans.ToString & ","
                        End If
                        ' There are always 10 columns per group; with method.scans = 3, columns 1
                        ' to 3 hold scan values and columns 4 to 10 hold "-".
                        For scanno = 0 To 9
                            If scanno < result.method.scans Then
                                line = line & result.source(scanno).time & ","
                            Else
                                line = line & "-,"
                            End If
                        Next
                        For scanno = 0 To 9
                            If scanno < result.method.scans Then
                                line = line & formatreading(result.source(scanno).reading, result.source(scanno).numformat) & ","
                            Else
                                line = line & "-,"
                            End If
                        Next
                        For scanno = 0 To 9
                            If scanno < result.method.scans Then
                                line = line & result.source(scanno).temp(0).ToString(result.method.resoltempstring()) & ","
                            Else
                                line = line & "-,"
                            End If
                        Next
                        line = line.Substring(0, line.Length - 1)
                        Try
                            usbfile.WriteLine(line)
                        Catch exp As Exception
                            failed = True
                        End Try
                        ' The index advances by one for every row, whether or not a result existed
                        ' at the previous index.
                        resultindex = resultindex + 1

                        resultno = resultno + 1
                    Loop

                    ' Closing flushes the buffered lines, so a failure here also counts as a
                    ' failed export.
                    Try
                        usbfile.Close()
                        syslog.add(classsyslog.types.information, "Saved results exported to USB.")
                    Catch exp As Exception
                        failed = True
                    End Try
                    DB_Open(False, "", "")
                    ' Success is set even if a write failed; the failed check below resets it to
                    ' False.
                    Success = True
                Else
                    failed = True
                End If
            ElseIf colourandconnect.usbdisk.noofusbdisks(True) = 0 Then
                ' No USB disk was found.
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(218, 1), "", 1, False, False, False)
            Else
                ' More than one USB disk is present, so the target is ambiguous and nothing is
                ' written.
                msgpopup.showdialog(lang.dialogs(9), lang.dialogsnext(224, 2), "", 1, False, False, False)
            End If
            If failed Then
                msgpopup.showdialog(lang.dialogs(9), lang.dialogs(282), "", 9, False, False, False)
                Success = False
            End If
            picprogress.Visible = False
            Return Success
        End Function

        ''' <summary>
        ''' Holds one reading: its timestamp, scaled value, format, temperatures, limit flags and
        ''' equation constants, plus the working data it was derived from. The constructors fix the
        ''' array sizes (temp and misc hold 6 elements, eqconsts holds 7), and copycontents relies
        ''' on those sizes.
        ''' </summary>
        Public Class classreading

            Public workings As classworkingdata
            Public time As String
            Public vdate As String
            Public datenum As Date
            Public reading As Double
            Public numformat As Integer
            Public peltierstatus As Byte
            Public temp() As Single
            Public od As Single
            Public misc() As Double
            Public equation As Byte
            ''' <summary>
            ''' limlo and limhi are bit masks of failed low and high limits, tested by limitfailed.
            ''' </summary>
            Public limitcount As Byte = 0
            Public limlo As Byte = 0
            Public limhi As Byte = 0
            Public secreading As Double
            Public secnumformat As Integer
            Public eqconsts() As Single
            Public scandata As classscandata

            Public Sub New()
                ReDim temp(5)
                ReDim misc(5)
                ReDim eqconsts(6)
                workings = New classworkingdata()
                scandata = New classscandata()
            End Sub

            ''' <summary>
            ''' Copies indexes 0 to UBound(_eqconsts) - 1, converting each to Single; for a
            ''' 7-element input (UBound 6), indexes 0 to 5 are copied and eqconsts(6) stays 0.
            ''' </summary>
            Public Sub New(ByVal _eqconsts() As Double)
                ReDim temp(5)
                ReDim misc(5)
                ReDim eqconsts(6)
                workings = New classworkingdata()
                scandata = New classscandata()
                Dim Constno As Integer
                For Constno = 0 To UBound(_eqconsts) - 1
                    eqconsts(Constno) = _eqconsts(Constno)
                Next
            End Sub

            Public Function rdate() As String
                Return config.datetime.datestrformat(vdate)
            End Function

            ''' <summary>
            ''' Bits 4 to 6 of numformat hold a count that is increased by one, while the low 4 bits
            ''' are kept. For example, numformat 35: (35 And 112) &gt;&gt; 4 = 2, plus 1 = 3,
            ''' shifted back = 48, OR (35 And 15) = 3 gives 51. Bits above 6 are dropped.
            ''' </summary>
            Public Function numformatextradp() As Integer
                Dim extradp As Byte

                extradp = (numformat And 112) >> 4
                extradp = extradp + 1
                extradp = extradp << 4
                Return (numformat And 15) Or extradp
            End Function

            ''' <summary>
            ''' Unlike classresult.limitfailed, this uses the parameter value itself as the bit
            ''' position, not the position of a matching limit.
            ''' </summary>
            Public Function limitfailed(ByVal parameter As classmethods.classmethod.classlimits.parameters) As Boolean
                Dim result As Boolean = False
                ' Bit parameter of limlo or limhi is tested; for example parameter 2 tests mask 4.
                ' Any nonzero And result counts as True.
                If (limlo And (1 << parameter)) Or (limhi And (1 << parameter)) Then
                    result = True
                End If
                Return result
            End Function

            ''' <summary>
            ''' Copies element by element and through the nested copycontents calls, so this reading
            ''' keeps its own arrays and objects instead of sharing the source's. The source arrays
            ''' must be at least as large as the ones set up by the constructors.
            ''' </summary>
            Public Sub copycontents(ByRef source As classreading)
                Dim index As Integer

                workings.copycontents(source.workings)
                time = source.time
                vdate = source.vdate
                datenum = source.datenum
                reading = source.reading
                numformat = source.numformat
                peltierstatus = source.peltierstatus
                For index = 0 To 5
                    temp(index) = source.temp(index)
                Next
                od = source.od
                For index = 0 To 5
                    misc(index) = source.misc(index)
                Next
                equation = source.equation
                limitcount = source.limitcount
                limlo = source.limlo
                limhi = source.limhi
                secreading = source.secreading
                secnumformat = source.secnumformat
                For index = 0 To 6
                    eqconsts(index) = source.eqconsts(index)
                Next
                scandata.copycontents(source.scandata)
            End Sub

            ''' <summary>
            ''' Expects workings.degree, workings.time, workings.vdate and workings.tempdegc to be
            ''' filled already, normally by newdata and calcdegree. A zero read only scales degree.
            ''' Other reads branch on the method's scale equation and use eqconsts. When a divisor
            ''' would be zero, 9999999.0 is stored as the reading.
            ''' </summary>
            Public Sub calcreading(ByVal methodselected As classmethods.classmethod, ByVal readtype As classresult.readtypes)
                Dim concentration As Single, power As Single, density As Single, fraction As Single
                Dim termno As Integer
                Dim indexemul() As Integer
                Dim a() As Single, sugarconsts() As Single
                Dim dform As Integer
                Dim scalefactor As Double

                sugarconsts = New Single() {-0.0003642283, -4.591232E-06, 4.586383E-08, -1.425886E-10}
                a = New Single() {384.588, 141.97, 12.6678, 51.7883, _
                -37.3002, 998.203}
                indexemul = New Integer() {1, 1, 2, 2, 3, 3, _
                4, 0, 1, 1, _
                2, 2, 3, 3}

                ' dform comes from the module's selected method, not from methodselected, and is
                ' taken before reading is changed.
                dform = calcdform(methods.items(methods.selected), Me)
                If readtype = classresult.readtypes.zero Then
                    ' For these equation numbers a zero read keeps the corrected degree unscaled.
                    If methodselected.scaleequation() = 102 Or methodselected.scaleequation() = 107 Or methodselected.scaleequation() = 103 Or methodselected.scaleequation() = 104 Or methodselected.scaleequation() = 105 Or methodselected.scaleequation() = 106 Then
                        reading = workings.degree
                    ElseIf methodselected.scaleequation() = 101 Then
                        reading = workings.degree * AtoZ(methodselected.wavelength)
                    Else
                        reading = optics.rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                    End If
                ElseIf methodselected.scaleequation() = 102 Then
                    ' Formatting with the dform string and parsing back keeps only the digits that
                    ' format shows, so misc(0) holds the displayed degree; the reading below still
                    ' divides by the unrounded degree.
                    misc(0) = CDbl(workings.degree.ToString(dformToStringFormat(dform)))
                    If Not (methodselected.tubelength = 0) And Not (eqconsts(3) = 0) Then
                        ' Example: degree 6.65, eqconsts(3) = 10 and tubelength 1 give 6.65 / (0.1
                        ' * 1) = 66.5.
                        reading = workings.degree / (eqconsts(3) / 100 * methodselected.tubelength)
                    Else
                        reading = 9999999.0
                    End If
                ElseIf methodselected.scaleequation() = 107 Then
                    misc(0) = CDbl(workings.degree.ToString(dformToStringFormat(dform)))
                    If Not (methodselected.tubelength = 0) And Not (eqconsts(3) = 0) Then
                        ' Same as the branch above with an extra factor (100 - eqconsts(4)) / 100;
                        ' eqconsts(4) = 5 scales the divisor by 0.95.
                        reading = workings.degree / (eqconsts(3) / 100 * ((100 - eqconsts(4)) / 100) * methodselected.tubelength)
                    Else
                        reading = 9999999.0
                    End If
                ElseIf methodselected.scaleequation() = 103 Then
                    misc(0) = CDbl(workings.degree.ToString(dformToStringFormat(dform)))
                    If Not (methodselected.tubelength = 0) And Not (eqconsts(2) = 0) Then
                        ' Here eqconsts(2) is used as given, without the division by 100 of the
                        ' branches above.
                        reading = workings.degree / (eqconsts(2) * methodselected.tubelength)
                    Else
                        reading = 9999999.0
                    End If
                ElseIf methodselected.scaleequation() = 104 Then
                    ' config.service.purityequ picks the purity formula. With 1, the reading is
                    ' eqconsts(0) / eqconsts(3) * 100 and does not depend on the measured degree,
                    ' which is only stored in misc(0).
                    If config.service.purityequ = 1 Then
                        misc(0) = optics.rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                        reading = eqconsts(0) / eqconsts(3) * 100
                    ElseIf config.service.purityequ = 2 Then
                        misc(0) = optics.rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                        misc(5) = optics.sapurityfactorlookup(eqconsts(3)) * misc(0)
                        If eqconsts(3) <> 0 Then
                            reading = misc(5) / eqconsts(3) * 100
                        Else
                            reading = 0
                        End If
                    Else
                        ' The density is a polynomial in f = eqconsts(3) / 100: a(5) + a(0)f +
                        ' a(1)f² + a(2)f³ + a(3)f⁴ + a(4)f⁵, with the loop adding the four higher
                        ' terms. For f = 0.1 it comes to about 1038.0947.
                        scalefactor = scales.items(scales.findindex(methodselected.scale, True)).consts(2)
                        concentration = eqconsts(3)
                        fraction = concentration / 100
                        termno = 0
                        power = fraction
                        density = a(5) + a(0) * power
                        Do
                            termno = termno + 1
                            power = power * fraction
                            density = density + a(termno) * power
                        Loop Until termno = 4
                        misc(4) = density
                        ' Only misc(4) is checked before dividing; misc(1) and reading both divide
                        ' by the density.
                        misc(0) = workings.degree * AtoZ(methodselected.wavelength) * (2 / methodselected.tubelength)
                        If misc(4) <> 0 Then
                            misc(1) = misc(0) * scalefactor / misc(4) / 100
                            reading = misc(0) * scalefactor / (misc(4) * eqconsts(3))
                        Else
                            reading = 9999999.0
                        End If
                    End If
                ElseIf methodselected.scaleequation() = 105 Then
                    misc(0) = CDbl(workings.degree.ToString(dformToStringFormat(dform)))
                    If Not (methodselected.tubelength = 0) And Not (eqconsts(3) = 0) Then
                        ' Example: misc(0) = 1, tubelength 1 and eqconsts(3) = 158.874 give (10.57
                        ' - 1) / 13.71 * 100 ≈ 69.80.
                        reading = (10.57 - misc(0) / methodselected.tubelength / eqconsts(3) * 158.874) / 13.71 * 100
                    Else
                        reading = 9999999.0
                    End If
                ElseIf methodselected.scaleequation() = 106 Then
                    misc(0) = CDbl(workings.degree.ToString(dformToStringFormat(dform)))
                    ' Constants 2, 4 and 5 are taken from the method, overwriting this reading's
                    ' copies, while eqconsts(3) keeps this reading's value.
                    eqconsts(2) = methodselected.eqconsts(2)
                    eqconsts(4) = methodselected.eqconsts(4)
                    eqconsts(5) = methodselected.eqconsts(5)
                    If Not (eqconsts(3) = 0) And Not (eqconsts(4) - eqconsts(5) = 0) Then
                        ' Example: misc(0) = 2, eqconsts(2) = 10, eqconsts(3) = 1, eqconsts(4) =
                        ' 15 and eqconsts(5) = 25 give (20 - 15) / (15 - 25) * 100 = -50.
                        reading = (misc(0) * eqconsts(2) / eqconsts(3) - eqconsts(4)) / (eqconsts(4) - eqconsts(5)) * 100
                    Else
                        reading = 9999999.0
                    End If
                ElseIf methodselected.scaleequation() = 101 Then
                    reading = workings.degree * AtoZ(methodselected.wavelength)
                Else
                    reading = optics.rescaleri(workings.degree, scales.findindex(methodselected.scale, True))
                End If

                ' Writes to the module-level result, not to this reading. The status is two day
                ' counts joined by a comma, or "-,-" when nothing is overdue.
                If maintenance.serviceinspection.overdue() Then
                    result.servicestatus = maintenance.serviceinspection.daysuntilnextdue(True) & "," & maintenance.serviceinspection.daysuntilnextdue(False)
                Else
                    result.servicestatus = "-,-"
                End If

                ' calcdform is called again with reading now set, so numformat follows the final
                ' reading, whereas dform above was taken before it.
                numformat = calcdform(methods.items(methods.selected), Me)
                od = pol.od
                temp(0) = workings.tempdegc(0)
                temp(1) = workings.tempdegc(1)
                equation = methodselected.scaleequation()
                time = workings.time
                vdate = workings.vdate
            End Sub

            ''' <summary>
            ''' Takes the filter wavelength from galravel.filters.wavelensingle and divides it by
            ''' 1000. The even-power polynomial in that value gives specrot = 1 / polynomial, so the
            ''' result equals polynomial * 100 / 40.777.
            ''' </summary>
            Private Function AtoZ(ByVal intWavelength As Integer) As Single
                Dim const0 As Double, refrot As Double, const2 As Double, const4 As Double, const6 As Double, specrot As Double, microns As Double
                Dim wavelen As Double = galravel.filters.wavelensingle(intWavelength)

                const0 = -0.075047659
                const2 = 3.588221904585
                const4 = 0.0519461783
                const6 = -0.006515194377
                microns = wavelen / 1000.0
                specrot = 1.0 / (const0 + const2 * microns ^ 2 + const4 * microns ^ 4 + const6 * microns ^ 6)
                refrot = 40.777
                Return 100.0 / (specrot * refrot)
            End Function


            ''' <summary>
            ''' Holds each stage of the phase-to-degree pipeline in its own field, so intermediate
            ''' values stay available after calcdegree. The temperature arrays hold 8 elements and
            ''' consts holds 7.
            ''' </summary>
            Public Class classworkingdata
                Public time As String
                Public vdate As String
                Public datenum As Date
                Public phase As Double
                Public phasezero As Double
                Public phaseod As Double
                Public phaserange As Double
                Public phasetc As Double
                Public phasespan As Double
                Public phasemulti As Double
                Public degree As Double
                Public od As Single
                Public cancelled As Byte
                Public errorcode As Byte
                Public temprt() As Single
                Public tempdegcunscaled() As Single
                Public tempdegc() As Single
                Public consts() As Single

                Public Sub New()
                    ReDim temprt(7)
                    ReDim tempdegcunscaled(7)
                    ReDim tempdegc(7)
                    ReDim consts(6)
                End Sub

                ''' <summary>
                ''' Stamps the time as zero-padded HH:mm:ss and the date in the configured format,
                ''' and takes only the first two temperatures from pol; the other tempdegc entries
                ''' keep their previous values.
                ''' </summary>
                Public Sub newdata()
                    Dim datetime As Date
                    datetime = DateAndTime.Now
                    time = datetime.Hour.ToString("00") & ":" & datetime.Minute.ToString("00") & ":" & datetime.Second.ToString("00")
                    vdate = DateAndTime.Now.ToString(config.datetime.dateformatstring(0))
                    Me.datenum = datetime
                    tempdegc(0) = pol.temps(0)
                    tempdegc(1) = pol.temps(1)
                End Sub

                ''' <summary>
                ''' Copies values element by element into this object's own arrays, which must be at
                ''' least as large as the source loops expect (8 temperatures and 7 constants).
                ''' </summary>
                Public Sub copycontents(ByVal source As classworkingdata)
                    Dim index As Integer
                    time = source.time
                    vdate = source.vdate
                    datenum = source.datenum
                    phase = source.phase
                    phasezero = source.phasezero
                    phaseod = source.phaseod
                    phaserange = source.phaserange
                    phasetc = source.phasetc
                    phasespan = source.phasespan
                    phasemulti = source.phasemulti
                    degree = source.degree
                    od = source.od
                    cancelled = source.cancelled
                    errorcode = source.errorcode
                    For index = 0 To 7
                        temprt(index) = source.temprt(index)
                        tempdegcunscaled(index) = source.tempdegcunscaled(index)
                        tempdegc(index) = source.tempdegc(index)
                    Next
                    For index = 0 To 6
                        consts(index) = source.consts(index)
                    Next
                End Sub

                ''' <summary>
                ''' Returns c0 + c1·p + c2·p² + c3·p³, with the coefficient set picked by the
                ''' wavelength value; unlisted wavelengths use the same set as 589. For 589 and p =
                ''' 10 the result is about -4.058E-04.
                ''' </summary>
                Private Function sutc(ByVal wavelength As Integer, ByVal phaseval As Double) As Double
                    Dim suconsts(4) As Double
                    Dim x As Double, sugartc As Double

                    Select Case wavelength
                        Case 325 : suconsts = New Double() {-0.0003643362, -1.194322E-06, 3.103522E-09, -2.50993E-12}
                        Case 365 : suconsts = New Double() {-0.0003643362, -1.578755E-06, 5.423024E-09, -5.797514E-12}
                        Case 405 : suconsts = New Double() {-0.0003643362, -2.007448E-06, 8.768004E-09, -1.191875E-11}
                        Case 435 : suconsts = New Double() {-0.0003643362, -2.371661E-06, 1.223819E-08, -1.965421E-11}
                        Case 546 : suconsts = New Double() {-0.0003643362, -3.898672E-06, 3.307087E-08, -8.730676E-11}
                        Case 578 : suconsts = New Double() {-0.0003643362, -4.408957E-06, 4.229449E-08, -1.262715E-10}
                        Case 589 : suconsts = New Double() {-0.0003643362, -4.591232E-06, 4.586386E-08, -1.425888E-10}
                        Case 633 : suconsts = New Double() {-0.0003643362, -5.343493E-06, 6.212446E-08, -2.247881E-10}
                        Case 880 : suconsts = New Double() {-0.0003643362, -1.065038E-05, 2.467986E-07, -1.779891E-09}
                        Case 882 : suconsts = New Double() {-0.0003643362, -1.070063E-05, 2.491327E-07, -1.805201E-09}
                        Case 883 : suconsts = New Double() {-0.0003643362, -1.071572E-05, 2.498361E-07, -1.812852E-09}
                        Case Else : suconsts = New Double() {-0.0003643362, -4.591232E-06, 4.586386E-08, -1.425888E-10}

                    End Select
                    x = phaseval * phaseval
                    sugartc = suconsts(0) + suconsts(1) * phaseval + suconsts(2) * x
                    x = x * phaseval
                    sugartc = sugartc + suconsts(3) * x
                    Return sugartc
                End Function

                ''' <summary>
                ''' The two variants differ in order: the new one applies span before the range
                ''' offset and the temperature correction, the old one after them.
                ''' </summary>
                Public Sub calcdegree(ByVal methodselected As classmethods.classmethod)
                    If instrument.useunscaledrange = 1 Then
                        calcdegreenew(methodselected)
                    Else
                        calcdegreeold(methodselected)
                    End If
                End Sub

                ''' <summary>
                ''' Pipeline: phase plus the zero constant, plus the linearisation correction, plus
                ''' the range offset, divided by the temperature factor, times the span constant,
                ''' times the multiplier, then divided by polcal(0) = 1.
                ''' </summary>
                Public Sub calcdegreeold(ByVal methodselected As classmethods.classmethod)
                    Dim indexemul(13) As Integer, a(5) As Single, polcal(3) As Double, tc As Double
                    Dim polparamind As Integer

                    indexemul = New Integer() {1, 1, 2, 2, 3, 3, _
                    4, 0, 1, 1, _
                    2, 2, 3, 3}
                    a = New Single() {384.588, 141.97, 12.6678, 51.7883, _
                    -37.3002, 998.203}

                    'apply zero then linearisation corrections
                    phasezero = phase + optics.newcalib.returncalibwavelen(methodselected.wavelength).current_zero_const
                    phaseod = phasezero + linearisation.returnlinwavelen(methodselected.wavelength).calccorrection(phasezero)

                    'apply extended range equations
                    If phaseod < 0.0 Then
                        polparamind = 0
                    Else
                        polparamind = 7
                    End If
                    ' The equation is checked on the module's selected method, while the range
                    ' index comes from methodselected.
                    If (methods.items(methods.selected).scaleequation = 100) Then
                        phaserange = phaseod + (indexemul(methodselected.range + polparamind) * 180 - 360)
                    Else
                        phaserange = phaseod
                    End If

                    'apply temp coefficients
                    polcal(0) = 1.0
                    If methodselected.tc = "sugar" Then
                        ' The sugar coefficient is evaluated at the range-corrected phase, so it
                        ' depends on the reading itself.
                        polcal(1) = sutc(methodselected.wavelength, phaserange)
                    ElseIf methodselected.tc = "quartz" Then
                        polcal(1) = QuartzRotnAt20(galravel.filters.wavelensingle(methodselected.wavelength))
                    ElseIf methodselected.tc = "none" Then
                        polcal(1) = 0.0
                    Else
                        polcal(1) = tcs.items(tcs.findindex(methodselected.tc)).consts(0)
                    End If
                    ' The factor is 1 + coefficient * (T - 20) with T = tempdegc(0). A coefficient
                    ' of 0.0001 at 25 gives 1.0005, so a phaserange of 10 becomes about 9.995.
                    polcal(1) = 1.0 + polcal(1) * (tempdegc(0) - 20.0F)
                    phasetc = phaserange / polcal(1)

                    'apply span corrections
                    phasespan = phasetc * optics.newcalib.returncalibwavelen(methodselected.wavelength).current_span_const

                    'apply scale multiplier
                    If (methodselected.scaleequation() = 100) Or _
                        (methodselected.scaleequation() = 101) Or _
                        (methodselected.scaleequation() = 1) Then
                        ' Only scale equations 100, 101 and 1 apply the method multiplier; all
                        ' others pass phasespan through.
                        phasemulti = phasespan * methodselected.multi
                    Else
                        phasemulti = phasespan
                    End If

                    'apply reading coefficieants
                    degree = phasemulti / polcal(0)
                End Sub

                ''' <summary>
                ''' Same steps as calcdegreeold, but span is applied right after linearisation, and
                ''' degree is phasemulti with no final division.
                ''' </summary>
                Public Sub calcdegreenew(ByVal methodselected As classmethods.classmethod)
                    Dim indexemul(13) As Integer, a(5) As Single, polcal(3) As Double, tc As Double
                    Dim polparamind As Integer

                    indexemul = New Integer() {1, 1, 2, 2, 3, 3, _
                    4, 0, 1, 1, _
                    2, 2, 3, 3}
                    a = New Single() {384.588, 141.97, 12.6678, 51.7883, _
                    -37.3002, 998.203}

                    'apply zero then linearisation corrections
                    phasezero = phase + optics.newcalib.returncalibwavelen(methodselected.wavelength).current_zero_const
                    phaseod = phasezero + linearisation.returnlinwavelen(methodselected.wavelength).calccorrection(phasezero)

                    'apply span corrections
                    phasespan = phaseod * optics.newcalib.returncalibwavelen(methodselected.wavelength).current_span_const

                    'apply extended range equations
                    If phaseod < 0.0 Then
                        polparamind = 0
                    Else
                        polparamind = 7
                    End If
                    If (methods.items(methods.selected).scaleequation = 100) Then
                        phaserange = phasespan + (indexemul(methodselected.range + polparamind) * 180 - 360)
                    Else
                        phaserange = phasespan
                    End If

                    'apply temp coefficients
                    If methodselected.tc = "sugar" Then
                        polcal(1) = sutc(methodselected.wavelength, phaserange)
                    ElseIf methodselected.tc = "quartz" Then
                        polcal(1) = QuartzRotnAt20(galravel.filters.wavelensingle(methodselected.wavelength))
                    ElseIf methodselected.tc = "none" Then
                        polcal(1) = 0.0
                    Else
                        polcal(1) = tcs.items(tcs.findindex(methodselected.tc)).consts(0)
                    End If
                    ' The temperature factor divides the spanned, range-corrected phase here,
                    ' whereas the old path divides before span.
                    polcal(1) = 1.0 + polcal(1) * (tempdegc(0) - 20.0F)
                    phasetc = phaserange / polcal(1)

                    'apply scale multiplier
                    If (methodselected.scaleequation() = 100) Or _
                        (methodselected.scaleequation() = 101) Or _
                        (methodselected.scaleequation() = 1) Then
                        phasemulti = phasetc * methodselected.multi
                    Else
                        phasemulti = phasetc
                    End If

                    'apply reading coefficieants
                    degree = phasemulti
                End Sub

                ''' <summary>
                ''' Returns A + B/l + c/l² with l = Wavelength / 1000; an input of 589 gives about
                ''' 1.4391E-04. calcdegree uses the result as the temperature coefficient.
                ''' </summary>
                Private Function QuartzRotnAt20(ByVal Wavelength As Double) As Double
                    Dim A As Double = 0.0001280924
                    Dim B As Double = 0.000010852636
                    Dim c As Double = -0.00000090311692
                    Dim l As Double = Wavelength / 1000.0

                    Return A + B * l ^ -1 + c * l ^ -2
                End Function
            End Class
        End Class

        Partial Public Class classstat
            ''' <summary>
            ''' These statistics are filled by calcstats when the array constructor is used; the
            ''' empty constructor leaves them all 0.
            ''' </summary>
            Public stddev As Double
            Public mean As Double
            Public min As Double
            Public max As Double
            Public spread As Double

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Computes the statistics immediately from datain through calcstats.
            ''' </summary>
            Public Sub New(ByVal datain() As Double)
                calcstats(datain)
            End Sub

        End Class



    End Class

End Module
