''' <summary>
''' Holds the instrument's measurement methods and which one is selected, and keeps them in step
''' with a "methods" table and a few "config" lookup rows in a database opened through SQL. Each
''' classmethod carries one method's settings, including its limits and stability rule; it can
''' serialise itself to SQL value text and compare or copy itself. loadfromdatabase rebuilds the
''' whole list from the table, pausing the digiTECCollect collector while it runs. add, edit and
''' remove change the table and the in-memory list together, then repair the selected index. The
''' Functions here work on the shared methods object rather than on Me, and each opens the database
''' itself and closes it again before returning.
''' </summary>
Public Class classmethods

    ''' <summary>
    ''' Byte used as an on/off flag: zero means methods are off, and then the selection is forced to
    ''' 0.
    ''' </summary>
    Public usemethods As Byte
    ''' <summary>
    ''' In-memory copy of the methods table. Positions 0 and 1 hold the "normal" and "span" methods
    ''' that initialise creates.
    ''' </summary>
    Public items As New List(Of classmethod)
    ''' <summary>
    ''' Index into items. remove, add, initselectedmethod and loadfromdatabase keep it within range,
    ''' and hidden mode moves it to 2 or above.
    ''' </summary>
    Public selected As Byte
    ''' <summary>
    ''' When nonzero, the first two items are skipped as selectable methods, so the selection moves
    ''' to index 2 when one exists.
    ''' </summary>
    Public hidenom As Byte
    ''' <summary>
    ''' Persisted to and read from the config lookup methods_selectmeth; nothing else in this class
    ''' reads it.
    ''' </summary>
    Public selectmeth As Byte
    Public zeromode As Boolean
    Public spanmode As Boolean
    Public previousselected As Byte
    Public Const MAXMETHODS As Byte = 200

    Public Const METHODITEM_NORMAL As Byte = 0
    Public Const METHODITEM_SPAN As Byte = 1

    Public Class classmethod
        ''' <summary>
        ''' Row key in the methods table, used in the WHERE text of save and edit. add assigns it as
        ''' the table maximum plus one.
        ''' </summary>
        Public i As Long
        Public name As String
        Public scale As String
        Public tc As String
        Public settemp As Single
        Public stability As New classstability
        Public limits As New classlimits
        ''' <summary>
        ''' Declares seven elements, 0 to 6. Only 0 to 5 are written by output and read back by
        ''' loadfromdatabase.
        ''' </summary>
        Public eqconsts(6) As Single
        Public resol As Byte
        Public secmode As secomodes
        Public secscale As String
        Public sectc As String
        Public secresol As Byte
        Public multi As Single
        Public tubelength As Single
        Public range As Integer
        ''' <summary>
        ''' These defaults apply to methods built in code; loadfromdatabase overwrites them with the
        ''' stored values.
        ''' </summary>
        Public wavelength As Integer = 589
        Public scans As Integer = 1
        Public comment As String = ""
        Public resoltemp As Integer
        ''' <summary>
        ''' Optional 50×50 identifying picture, filled in by loadpicture.
        ''' </summary>
        Public idbitmap As Bitmap

        ''' <summary>
        ''' Looks up the id of the current scale text in the global scales collection; tcid does the
        ''' same with tcs.
        ''' </summary>
        Public Function scaleid() As String
            scaleid = scales.returnid(Me.scale)
        End Function
        Public Function tcid() As String
            tcid = tcs.returnid(Me.tc)
        End Function
        ''' <summary>
        ''' Returns a numeric format string. A resoltemp of 0 gives one decimal and any other value
        ''' gives two, so 20 formats as "20.0" or "20.00".
        ''' </summary>
        Public Function resoltempstring() As String
            If Me.resoltemp = 0 Then
                resoltempstring = "0.0"
            Else
                resoltempstring = "0.00"
            End If
        End Function

        ''' <summary>
        ''' Named built-in scales map to fixed codes. Any other scale takes the equation stored on
        ''' the matching scales entry, and a scale that is not found there falls back to 100.
        ''' </summary>
        Public Function scaleequation() As Integer
            Select Case scale
                Case "specif. rotation" : scaleequation = 102
                Case "specif. rotation-m" : scaleequation = 107
                Case "conc. (g/cm3)" : scaleequation = 103
                Case "purity" : scaleequation = 104
                Case "% inv sucrose" : scaleequation = 105
                Case "% change" : scaleequation = 106
                Case Else
                    If scales.findindex(scale, True) > -1 Then
                        scaleequation = scales.items(scales.findindex(scale, True)).equation
                    Else
                        scaleequation = 100
                    End If
            End Select

        End Function

        Public Enum outputmodes
            columnsonly
            dataonly
            columndata
            columnsonlycompact
            xml
        End Enum

        ''' <summary>
        ''' Looks for an image named after the method, trying method_&lt;name&gt;.png,
        ''' method_&lt;name&gt;.jpg, method-&lt;name&gt;.png and method-&lt;name&gt;.jpg in that
        ''' order. Any later match replaces an earlier one, so the last accepted file wins. Nothing
        ''' is loaded when a bitmap is already present, unless forceload is set.
        ''' </summary>
        Public Function loadpicture(Optional ByVal forceload As Boolean = False) As Boolean
            Dim picture As Bitmap
            Dim picturepath As String
            loadpicture = False
            If idbitmap Is Nothing Or forceload Then
                picturepath = "\SDMemory\ADP600\User\Pictures\method_" & name & ".png"
                If System.IO.File.Exists(picturepath) Then
                    picture = New Bitmap(picturepath)
                    ' Only exactly 50×50 images are kept; any other size is disposed at once and
                    ' the file handle is released.
                    If picture.Width = 50 And picture.Height = 50 Then
                        Me.idbitmap = picture
                    Else
                        picture.Dispose()
                    End If
                    ' The return value becomes True when a png candidate exists, even if it was
                    ' rejected for its size. A jpg match alone leaves it False.
                    loadpicture = True
                End If
                picturepath = "\SDMemory\ADP600\User\Pictures\method_" & name & ".jpg"
                If System.IO.File.Exists(picturepath) Then
                    picture = New Bitmap(picturepath)
                    If picture.Width = 50 And picture.Height = 50 Then
                        Me.idbitmap = picture
                    Else
                        picture.Dispose()
                    End If
                End If
                picturepath = "\SDMemory\ADP600\User\Pictures\method-" & name & ".png"
                If System.IO.File.Exists(picturepath) Then
                    picture = New Bitmap(picturepath)
                    If picture.Width = 50 And picture.Height = 50 Then
                        Me.idbitmap = picture
                    Else
                        picture.Dispose()
                    End If
                    loadpicture = True
                End If
                picturepath = "\SDMemory\ADP600\User\Pictures\method-" & name & ".jpg"
                If System.IO.File.Exists(picturepath) Then
                    picture = New Bitmap(picturepath)
                    If picture.Width = 50 And picture.Height = 50 Then
                        Me.idbitmap = picture
                    Else
                        picture.Dispose()
                    End If
                End If

            End If
        End Function
        ''' <summary>
        ''' Builds SQL value text in one of two forms. With includefieldnames it gives "field=value"
        ''' pairs for an UPDATE, as used by save and edit. Without it, it gives a bare value list
        ''' whose order must match the column list given to SQL.Add_To_Table in add. String fields
        ''' go through SQL.FormatString and are wrapped in single quotes.
        ''' </summary>
        Public Function output(ByVal includefieldnames As Boolean, Optional ByVal includename As Boolean = True) As String
            Dim str As String = ""
            Dim x As Byte
            Dim limit As New classlimits.classlimititem
            Dim blanklimit As New classlimits.classlimititem
            If includefieldnames Then
                If includename Then
                    str = "name='" & SQL.FormatString(name) & "',"
                End If
                str = str & "scale='" & SQL.FormatString(scale) & "',"
                str = str & "tc='" & SQL.FormatString(tc) & "',"
                str = str & "settemp=" & settemp.ToString & ","
                str = str & "resol=" & resol.ToString & ","
                str = str & "stab_mode=" & stability.mode.ToString & ","
                str = str & "stab_parameter=" & stability.parameter.ToString & ","
                str = str & "stab_value=" & stability.value.ToString & ","
                str = str & "stab_noof=" & stability.noof.ToString & ","

                ' Always emits exactly three limit slots. Missing slots get parameter notset (99)
                ' and zeros, and loadfromdatabase drops those slots again. For example, with one
                ' limit the output holds that limit followed by two 99,0,0 slots.
                For x = 0 To 2
                    If x < limits.items.Count Then
                        limit = limits.items(x)
                    Else
                        ' blanklimit is reused for every padded slot; its fields are reset each time
                        ' before they are written.
                        limit = blanklimit
                        limit.parameter = classlimits.parameters.notset
                        limit.upper = 0
                        limit.lower = 0
                    End If
                    ' Chr(x + 48) turns 0 to 2 into the digit characters "0" to "2", which builds
                    ' names such as limits_1_upper.
                    str = str & "limits_" & Chr(x + 48) & "_parameter=" & Convert.ToByte(limit.parameter).ToString & ","
                    str = str & "limits_" & Chr(x + 48) & "_upper=" & limit.upper.ToString & ","
                    str = str & "limits_" & Chr(x + 48) & "_lower=" & limit.lower.ToString & ","
                Next

                For x = 0 To 5
                    str = str & "eqconst_" & Chr(x + 48) & "=" & eqconsts(x).ToString & ","
                Next

                str = str & "secmode=" & Convert.ToByte(secmode).ToString & ","
                str = str & "secscale='" & SQL.FormatString(secscale) & "',"
                str = str & "sectc='" & SQL.FormatString(sectc) & "',"
                str = str & "secresol=" & secresol.ToString & ","

                str = str & "i=" & i.ToString & ","
                str = str & "tubelength=" & tubelength.ToString & ","
                str = str & "range=" & range.ToString & ","
                str = str & "multi=" & multi.ToString & ","
                str = str & "wavelength=" & wavelength.ToString & ","
                str = str & "scans=" & scans.ToString & ","
                str = str & "comment='" & SQL.FormatString(comment) & "',"
                str = str & "resoltemp='" & resoltemp.ToString & "',"

            Else
                If includename Then
                    str = "'" & SQL.FormatString(name) & "',"
                End If
                str = str & "'" & SQL.FormatString(scale) & "',"
                str = str & "'" & SQL.FormatString(tc) & "',"
                str = str & settemp.ToString & ","
                str = str & resol.ToString & ","
                str = str & stability.mode.ToString & ","
                str = str & stability.parameter.ToString & ","
                str = str & stability.value.ToString & ","
                str = str & stability.noof.ToString & ","

                For x = 0 To 2

                    If x < limits.items.Count Then
                        limit = limits.items(x)
                    Else
                        limit = blanklimit
                        limit.parameter = classlimits.parameters.notset
                        limit.upper = 0
                        limit.lower = 0
                    End If

                    str = str & Convert.ToByte(limit.parameter).ToString & ","
                    str = str & limit.upper.ToString & ","
                    str = str & limit.lower.ToString & ","
                Next

                For x = 0 To 5
                    str = str & eqconsts(x).ToString & ","
                Next

                str = str & Convert.ToByte(secmode).ToString & ","
                str = str & "'" & SQL.FormatString(secscale) & "',"
                str = str & "'" & SQL.FormatString(sectc) & "',"
                str = str & secresol.ToString & ","

                str = str & i.ToString & ","
                str = str & tubelength.ToString & ","
                str = str & range.ToString & ","
                str = str & multi.ToString & ","
                str = str & wavelength.ToString & ","
                str = str & scans.ToString & ","
                str = str & "'" & SQL.FormatString(comment) & "',"
                str = str & resoltemp.ToString & ","

            End If

            ' Every field is appended with a trailing comma, so the last character is cut off. The
            ' string is never empty here, because scale and later fields are always written.
            str = str.Substring(0, str.Length - 1)
            output = str
        End Function

        ''' <summary>
        ''' Short CSV line of name (optional), scale, tc, settemp, wavelength and scans. Quoting
        ''' with Chr(34) is optional, and the degree sign in the scale is replaced by an apostrophe.
        ''' </summary>
        Public Function outputcsvbasic(ByVal includename As Boolean, Optional ByVal includelastcomma As Boolean = True, Optional ByVal spaceaftercomma As String = "", Optional ByVal doublequotesaroundstrings As Boolean = False) As String
            Dim csv As String = ""
            Dim quotes As String = ""
            If doublequotesaroundstrings Then
                quotes = Chr(34)
            End If
            If includename Then
                csv = quotes & name & quotes & "," & spaceaftercomma
            End If
            csv = csv & quotes & scale.Replace("°", "'") & quotes & "," & spaceaftercomma
            csv = csv & quotes & tc & quotes & "," & spaceaftercomma
            csv = csv & settemp.ToString & "," & spaceaftercomma
            csv = csv & wavelength.ToString & "," & spaceaftercomma

            csv = csv & scans.ToString & "," & spaceaftercomma

            ' Strips the final comma. When spaceaftercomma is one character, it first strips that
            ' trailing space. With "" the line ends "…,1" instead of "…,1,".
            If Not includelastcomma Then
                csv = csv.Substring(0, csv.Length - 1)
                If spaceaftercomma.Length = 1 Then
                    csv = csv.Substring(0, csv.Length - 1)
                End If
            End If
            outputcsvbasic = csv
        End Function

        ''' <summary>
        ''' Copies every setting into dest, including the row key i. Limits are rebuilt as new
        ''' items, so dest does not share limit objects with this method. The class-level
        ''' copycontents does the same work with arguments in the order (source, destination).
        ''' </summary>
        Public Sub copycontents(ByRef dest As classmethod)
            Dim i As Integer
            Dim copy As classlimits.classlimititem
            dest.name = Me.name
            dest.resol = Me.resol
            dest.resoltemp = Me.resoltemp
            dest.scale = Me.scale
            dest.tc = Me.tc
            dest.secmode = Me.secmode
            dest.secresol = Me.secresol
            dest.secscale = Me.secscale
            dest.sectc = Me.sectc
            dest.settemp = Me.settemp
            ' Runs to UBound of dest, so all seven elements, 0 to 6, are copied. The class-level
            ' copy stops at 5.
            For i = 0 To UBound(dest.eqconsts)
                dest.eqconsts(i) = Me.eqconsts(i)
            Next
            dest.limits.items.Clear()
            For i = 0 To Me.limits.items.Count - 1
                copy = New classlimits.classlimititem
                copy.lower = Me.limits.items(i).lower
                copy.upper = Me.limits.items(i).upper
                copy.parameter = Me.limits.items(i).parameter
                dest.limits.items.Add(copy)
            Next
            dest.stability.mode = Me.stability.mode
            dest.stability.noof = Me.stability.noof
            dest.stability.parameter = Me.stability.parameter
            dest.stability.value = Me.stability.value

            dest.i = Me.i
            dest.tubelength = Me.tubelength
            dest.range = Me.range
            dest.multi = Me.multi
            dest.wavelength = Me.wavelength
            dest.scans = Me.scans
            dest.resoltemp = Me.resoltemp
            dest.comment = Me.comment
        End Sub

        ''' <summary>
        ''' Returns True as soon as any compared field differs, though every check still runs.
        ''' checkbasiconly limits the comparison to resolution, scale, tc, resoltemp and the fields
        ''' after the block. edit calls this with the full comparison.
        ''' </summary>
        Public Function different(ByRef compairedto As classmethod, Optional ByVal checkbasiconly As Boolean = False) As Boolean
            different = False
            If compairedto.resol <> Me.resol Then different = True
            If compairedto.scale <> Me.scale Then different = True
            If compairedto.tc <> Me.tc Then different = True

            If compairedto.resoltemp <> Me.resoltemp Then different = True
            If Not checkbasiconly Then
                If compairedto.name <> Me.name Then different = True
                If compairedto.secmode <> Me.secmode Then different = True
                If compairedto.secresol <> Me.secresol Then different = True
                If compairedto.secscale <> Me.secscale Then different = True
                If compairedto.sectc <> Me.sectc Then different = True
                If compairedto.settemp <> Me.settemp Then different = True
                Dim i, j As Integer
                For i = 0 To UBound(compairedto.eqconsts)
                    If compairedto.eqconsts(i) <> Me.eqconsts(i) Then different = True
                Next
                ' Limits count as different when their counts differ. Otherwise they are compared
                ' slot by slot in list order, so the same limits in another order count as
                ' different.
                If compairedto.limits.items.Count <> Me.limits.items.Count Then
                    different = True
                Else
                    For j = 0 To Me.limits.items.Count - 1
                        If compairedto.limits.items(j).lower <> Me.limits.items(j).lower Then different = True
                        If compairedto.limits.items(j).upper <> Me.limits.items(j).upper Then different = True
                        If compairedto.limits.items(j).parameter <> Me.limits.items(j).parameter Then different = True
                    Next
                End If

                If compairedto.stability.mode <> Me.stability.mode Then different = True
                If compairedto.stability.noof <> Me.stability.noof Then different = True
                If compairedto.stability.parameter <> Me.stability.parameter Then different = True
                If compairedto.stability.value <> Me.stability.value Then different = True
                If compairedto.i <> Me.i Then different = True
            End If

            ' These fields are compared in both modes, so a basic-only check still reports a
            ' change in tube length, range, multiplier, wavelength, scans or comment.
            If compairedto.tubelength <> Me.tubelength Then different = True
            If compairedto.range <> Me.range Then different = True
            If compairedto.multi <> Me.multi Then different = True
            If compairedto.wavelength <> Me.wavelength Then different = True
            If compairedto.scans <> Me.scans Then different = True
            If compairedto.comment <> Me.comment Then different = True
            If compairedto.resoltemp <> Me.resoltemp Then different = True
        End Function

        ''' <summary>
        ''' Updates this method's existing row, matched by i, with the field=value form of output.
        ''' Pass keepdbopen when the caller already holds the database open and still needs it;
        ''' loadfromdatabase does this while reading.
        ''' </summary>
        Public Function save(Optional ByVal keepdbopen As Boolean = False) As Boolean
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")

            SQL.Edit_Table("methods", Me.output(True), "i=" & Me.i.ToString)

            If Not keepdbopen Then
                SQL.DB_Open(False, "", "")
            End If
            save = True
        End Function

        ''' <summary>
        ''' Comma-separated digest of scale id, tc id, wavelength, set temperature, scans, stability
        ''' mode name and whether any limits exist. The stability mode indexes a three-entry array,
        ''' so only modes 0 to 2 can be used.
        ''' </summary>
        Public Function summary() As String
            Dim stab() As String
            ReDim stab(2)
            stab(0) = "none"
            stab(1) = "delay"
            stab(2) = "temp"
            summary = ""
            summary = scales.items(scales.findindex(Me.scale, True)).id & ","
            summary = summary & tcs.items(tcs.findindex(Me.tc)).id & ","
            summary = summary & Me.wavelength.ToString & ","
            summary = summary & Me.settemp.ToString & ","
            summary = summary & Me.scans.ToString & ","
            summary = summary & stab(Me.stability.mode) & ","
            If Me.limits.items.Count = 0 Then
                summary = summary & "none"
            Else
                summary = summary & "set"
            End If
        End Function

        ''' <summary>
        ''' Turns the stability rule into text. For example, mode STABTEMP with value 0.05, noof 5,
        ''' settemp 20 and resoltemp 0 gives "temp (within 0.05 of 20.0°C over 5 seconds)". Any
        ''' other mode gives "".
        ''' </summary>
        Public Function stabilitysummary() As String
            stabilitysummary = ""
            If Me.stability.mode = classstability.STABNONE Then
                stabilitysummary = "none"
            ElseIf Me.stability.mode = classstability.STABDELAY Then
                stabilitysummary = "delay (" & Me.stability.value.ToString & " seconds)"
            ElseIf Me.stability.mode = classstability.STABTEMP Then
                stabilitysummary = "temp (within " & Me.stability.value.ToString("0.00") & " of " & Me.settemp.ToString(Me.resoltempstring) & "°C over " & Me.stability.noof.ToString & " seconds)"
            End If
        End Function
        Public Function limitssummary() As String
            Dim text As String = ""

            Dim param() As String = {"reading", "temp", "od", "free"}
            Dim i As Integer
            If Me.limits.items.Count = 0 Then
                text = "none"
            Else
                For i = 0 To Me.limits.items.Count - 1
                    text = text & param(Me.limits.items(i).parameter) & " " & Me.limits.items(i).lower.ToString & " to " & Me.limits.items(i).upper.ToString
                    If i < Me.limits.items.Count - 1 Then
                        text = text & ", "
                    End If
                Next
            End If
            limitssummary = text
        End Function

        Public Class classlimits

            Public items As New List(Of classlimititem)

            ''' <summary>
            ''' notset (99) marks an empty limit slot in stored rows. loadfromdatabase keeps only
            ''' limits whose parameter is below this value.
            ''' </summary>
            Public Enum parameters As Byte
                reading = 0
                temp = 1
                quality = 2
                notset = 99
            End Enum

            Public Class classlimititem
                Public parameter As parameters
                Public lower As Single
                Public upper As Single
            End Class


        End Class


        ''' <summary>
        ''' The stability rule applied before a reading. mode selects none, delay or temperature,
        ''' value is the delay or tolerance, and noof is the count shown as seconds in
        ''' stabilitysummary.
        ''' </summary>
        Public Class classstability

            Public mode As Byte

            Public parameter As Byte

            Public value As Single

            Public noof As Byte

            Public Const STABNONE As Byte = 0
            Public Const STABDELAY As Byte = 1
            Public Const STABTEMP As Byte = 2

            Public Const STABPARAREAD As Byte = 0
            Public Const STABPARATEMP As Byte = 1
            Public Const STABPARAQUAL As Byte = 2
            Public Const STABPARARI As Byte = 3

            ''' <summary>
            ''' Copies all four fields from source into this instance.
            ''' </summary>
            Public Sub copy(ByVal source As classstability)
                Me.mode = source.mode
                Me.parameter = source.parameter
                Me.value = source.value
                Me.noof = source.noof
            End Sub
        End Class

        ''' <summary>
        ''' Stored in the table as its byte value through Convert.ToByte, and read back with CByte.
        ''' </summary>
        Public Enum secomodes As Byte
            none
            sec
            equal
        End Enum

    End Class

    ''' <summary>
    ''' Returns the item at methods.selected. The index must already be valid for items;
    ''' validateselectedmethod checks this.
    ''' </summary>
    Public Function selectedmethod() As classmethod
        selectedmethod = methods.items(methods.selected)
    End Function

    ''' <summary>
    ''' Clears items and rebuilds it from the methods table, then reloads the four selection
    ''' settings from config lookup rows. The result is never assigned, so callers cannot rely on
    ''' it.
    ''' </summary>
    Public Function loadfromdatabase() As Boolean
        ' Buffer of 41 columns by 201 rows that Get_Table fills. It is indexed as (column, row).
        Dim tablecontent(40, 200) As String
        Dim i As Integer
        Dim str As String = ""
        Dim rowcount As Integer
        Dim found As Boolean
        Dim tableread, colcount As Integer

        ' Stops the collector before the database is touched and waits in 500 ms steps until it
        ' reports it is no longer running. It is restarted at the end only if it was running on
        ' entry.
        Dim collectorwasrunning As Boolean = digiTECCollect.running
        If collectorwasrunning Then
            digiTECCollect.finish = True
            Do While digiTECCollect.running
                Threading.Thread.Sleep(500)
            Loop
        End If

        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        methods.items.Clear()
        tableread = SQL.Get_Table("methods", tablecontent, colcount, rowcount, "i", "*", "")
        If tableread Then
            For i = 0 To rowcount - 1
                Dim m As New classmethods.classmethod
                ' The column indices used below are fixed positions in the Get_Table result. They
                ' do not follow the field order that output and add use, so a change to the table
                ' layout must be made here too.
                m.name = tablecontent(0, i)
                m.scale = tablecontent(1, i)
                m.tc = tablecontent(2, i)
                m.settemp = CSng(tablecontent(3, i))

                m.stability.mode = CByte(tablecontent(4, i))
                m.stability.parameter = CByte(tablecontent(5, i))
                m.limits.items.Clear()
                Dim j As Integer
                Dim lim As classmethods.classmethod.classlimits.classlimititem
                ' Each of the three stored limit slots takes three columns, starting at 6. Slot j
                ' reads columns 6+3j, 7+3j and 8+3j, so slot 2 uses columns 12 to 14.
                For j = 0 To 2
                    lim = New classmethods.classmethod.classlimits.classlimititem
                    lim.parameter = CByte(tablecontent(6 + (j * 3), i))
                    lim.lower = CSng(tablecontent(7 + (j * 3), i))
                    lim.upper = CSng(tablecontent(8 + (j * 3), i))
                    ' Padded slots carry parameter 99 and are skipped, so a row saved with one
                    ' real limit loads back with a one-item list.
                    If lim.parameter < classmethod.classlimits.parameters.notset Then
                        m.limits.items.Add(lim)
                    End If
                Next


                m.stability.value = CSng(tablecontent(15, i))
                m.stability.noof = CByte(tablecontent(16, i))
                m.resol = CByte(tablecontent(17, i))
                For j = 0 To 3
                    m.eqconsts(j) = CSng(tablecontent(18 + j, i))
                Next

                m.secmode = CByte(tablecontent(22, i))
                m.secscale = tablecontent(23, i)
                m.sectc = tablecontent(24, i)
                m.secresol = CByte(tablecontent(25, i))

                m.i = CLng(tablecontent(26, i))

                m.multi = CSng(tablecontent(27, i))

                m.tubelength = CSng(tablecontent(28, i))
                m.range = CInt(tablecontent(29, i))
                m.eqconsts(4) = CSng(tablecontent(30, i))
                m.eqconsts(5) = CSng(tablecontent(31, i))
                m.wavelength = CInt(tablecontent(32, i))
                m.scans = CInt(tablecontent(33, i))
                m.comment = tablecontent(34, i)
                m.resoltemp = CInt(tablecontent(35, i))
                ' The resolution is capped at what the instrument supports. The zero and span
                ' methods always run at maximum resolution.
                If m.resol > instrument.maxresol Then
                    m.resol = instrument.maxresol
                End If
                If m.secresol > instrument.maxresol Then
                    m.secresol = instrument.maxresol
                End If
                If m.name = "zero" Or m.name = "span" Then
                    m.resol = instrument.maxresol
                End If
                ' A wavelength with no installed filter is replaced by the first filter's
                ' wavelength and written back at once. keepdbopen is passed so that the database
                ' stays open for the rest of this load.
                If Not galravel.filters.available.Contains(m.wavelength.ToString) Then
                    m.wavelength = galravel.filters.items(0).wavelength
                    m.save(True)
                End If
                If m.resol > instrument.maxresol Then
                    m.resol = instrument.maxresol
                End If
                If m.secresol > instrument.maxresol Then
                    m.secresol = instrument.maxresol
                End If
                If m.name = "zero" Or m.name = "span" Then
                    m.resol = instrument.maxresol
                End If
                ' Attempts a picture load for every method, since the list is rebuilt from
                ' scratch.
                m.loadpicture()
                methods.items.Add(m)


            Next
        End If

        ' Each setting is overwritten only when its lookup row exists; otherwise the value already
        ' in memory is kept.
        found = SQL.Get_Text_Generic("value", "config", "lookup='methods_usemethods'", str)
        If found Then
            methods.usemethods = Convert.ToByte(str)
        End If
        found = SQL.Get_Text_Generic("value", "config", "lookup='methods_selected'", str)
        If found Then
            methods.selected = Convert.ToByte(str)
        End If

        found = SQL.Get_Text_Generic("value", "config", "lookup='methods_hidenom'", str)
        If found Then
            methods.hidenom = Convert.ToByte(str)
        End If
        found = SQL.Get_Text_Generic("value", "config", "lookup='methods_selectmeth'", str)
        If found Then
            methods.selectmeth = Convert.ToByte(str)
        End If


        ' Pulls a stale selection back into range. For example, with hiding on, three items and
        ' selected 5, it becomes 2; with two items, or with hiding off, it becomes 0.
        If methods.selected >= methods.items.Count Then
            If hidenom Then
                If methods.items.Count > 2 Then
                    methods.selected = 2

                Else
                    methods.selected = 0
                End If

            Else
                methods.selected = 0
            End If
        End If
        If collectorwasrunning Then
            digiTECCollect.start()
        End If
        ' The database is closed only after the collector has been restarted.
        SQL.DB_Open(False, "", "")
    End Function

    ''' <summary>
    ''' Writes the four selection settings to their config lookup rows. The return codes are
    ''' assigned to r but never checked, and the function's result is never assigned.
    ''' </summary>
    Public Function savesettingstodatabase() As Boolean
        Dim r As Integer
        Dim str As String
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        str = methods.selectmeth.ToString
        r = SQL.Set_Text_Generic("value", "config", "lookup='methods_selectmeth'", str)
        str = methods.usemethods.ToString
        r = SQL.Set_Text_Generic("value", "config", "lookup='methods_usemethods'", str)
        str = methods.selected.ToString
        r = SQL.Set_Text_Generic("value", "config", "lookup='methods_selected'", str)

        str = methods.hidenom.ToString
        r = SQL.Set_Text_Generic("value", "config", "lookup='methods_hidenom'", str)
        SQL.DB_Open(False, "", "")
    End Function

    ''' <summary>
    ''' Linear search by exact, case-sensitive name. It returns the first match's index, or -1 when
    ''' no name matches or the list is empty.
    ''' </summary>
    Public Function findindex(ByVal methodname As String) As Integer
        Dim i As Integer = 0
        Dim found As Boolean = False
        Do
            If i = methods.items.Count Then
                found = True
            Else
                If methodname = methods.items(i).name Then
                    found = True
                Else
                    i += 1
                End If
            End If
        Loop While Not found
        If i = methods.items.Count Then
            findindex = -1
            Exit Function
        Else
            findindex = i
        End If
    End Function

    ''' <summary>
    ''' The name must exist. findindex would return -1, and items(-1) throws
    ''' ArgumentOutOfRangeException before anything is deleted.
    ''' </summary>
    Public Function remove(ByVal methodname As String) As Boolean
        Dim index As Integer = methods.findindex(methodname)
        Dim rowid As Integer
        ' The row key is read before the item is taken out of the list, because the delete needs
        ' it.
        rowid = CInt(methods.items(index).i)
        methods.items.Remove(methods.items(index))
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        SQL.Remove_From_Table("methods", "i", rowid.ToString)
        SQL.DB_Open(False, "", "")
        ' Keeps the selection on the same method. If the removed item was selected, the selection
        ' is reset; if it sat before the selection, the index shifts down by one. For example,
        ' selected 3 and removing index 1 gives 2.
        If index = methods.selected Then
            initselectedmethod()
        ElseIf index < methods.selected Then
            methods.selected -= 1
        End If
        remove = True
    End Function

    ''' <summary>
    ''' Inserts the method as a new row and appends it to items. The column list must stay in
    ''' exactly the order output(False) writes values.
    ''' </summary>
    Public Function add(ByRef newmethod As classmethod) As Boolean
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")

        ' The new key is one above the highest existing i, which overrides whatever i the caller
        ' set.
        newmethod.i = SQL.Max("methods", "i", "") + 1
        SQL.Add_To_Table("methods", "name,scale,tc,settemp,resol,stab_mode,stab_parameter,stab_value,stab_noof,limits_0_parameter,limits_0_upper,limits_0_lower,limits_1_parameter,limits_1_upper,limits_1_lower,limits_2_parameter,limits_2_upper,limits_2_lower,eqconst_0,eqconst_1,eqconst_2,eqconst_3,eqconst_4,eqconst_5,secmode,secscale,sectc,secresol,i,tubelength,range,multi,wavelength,scans,comment,resoltemp", newmethod.output(False))
        SQL.DB_Open(False, "", "")
        methods.items.Add(newmethod)
        ' With hiding on, adding a method makes index 2 available, so the selection moves off the
        ' hidden first two.
        If methods.hidenom <> 0 And methods.selected < 2 Then methods.selected = 2
        newmethod.loadpicture()
        add = True
    End Function

    ''' <summary>
    ''' Writes only when newmethod differs in any field from the stored item at methodindex. It then
    ''' copies newmethod into that list item, so the caller's object is not added to the list.
    ''' </summary>
    Public Function edit(ByRef newmethod As classmethod, ByVal methodindex As Integer) As Boolean
        If newmethod.different(methods.items(methodindex)) Then
            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")

            ' The WHERE clause uses the key of the stored item, not newmethod.i.
            SQL.Edit_Table("methods", newmethod.output(True), "i=" & methods.items(methodindex).i)
            SQL.DB_Open(False, "", "")


            ' Copies the key as well, so the list item takes newmethod's i after the update.
            methods.copycontents(newmethod, methods.items(methodindex))

        End If
        edit = True
    End Function

    ''' <summary>
    ''' Overwrites every field of destination with source's, including i. Limits are rebuilt as
    ''' fresh items, and eqconsts 0 to 5 are copied.
    ''' </summary>
    Public Sub copycontents(ByRef source As classmethod, ByRef destination As classmethod)
        Dim i As Integer
        Dim copy As New classmethod.classlimits.classlimititem
        Dim limit As classmethod.classlimits.classlimititem
        destination.i = source.i
        destination.name = source.name
        destination.scale = source.scale
        destination.tc = source.tc
        destination.settemp = source.settemp
        destination.resol = source.resol
        destination.resoltemp = source.resoltemp

        destination.stability.mode = source.stability.mode
        destination.stability.parameter = source.stability.parameter
        destination.stability.value = source.stability.value
        destination.stability.noof = source.stability.noof

        destination.limits.items.Clear()
        For Each limit In source.limits.items
            copy = New classmethod.classlimits.classlimititem
            copy.parameter = limit.parameter
            copy.lower = limit.lower
            copy.upper = limit.upper
            destination.limits.items.Add(copy)
        Next

        For i = 0 To 5
            destination.eqconsts(i) = source.eqconsts(i)
        Next

        destination.secmode = source.secmode
        destination.secscale = source.secscale
        destination.sectc = source.sectc
        destination.secresol = source.secresol
        destination.tubelength = source.tubelength
        destination.range = source.range
        destination.multi = source.multi
        destination.wavelength = source.wavelength
        destination.settemp = source.settemp
        destination.scans = source.scans
        destination.resoltemp = source.resoltemp
        destination.comment = source.comment
    End Sub

    ''' <summary>
    ''' Chooses the default selection. It is 0 unless methods are on, hiding is on and more than two
    ''' methods exist, in which case it is 2.
    ''' </summary>
    Public Sub initselectedmethod()
        If methods.usemethods Then
            If methods.hidenom = 0 Then
                methods.selected = 0
            Else
                If methods.items.Count > 2 Then
                    methods.selected = 2
                Else
                    methods.selected = 0
                End If

            End If
        Else
            methods.selected = 0
        End If
    End Sub

    ''' <summary>
    ''' Deletes every stored method, recreates the default "normal" and "span" methods in that
    ''' order, and resets all four selection settings to 0 before saving them. instrument.model must
    ''' be at least three characters long for Substring(0, 3).
    ''' </summary>
    Public Sub initialise()
        Dim m As classmethod
        SQL.DB_Open(True, "\SDMemory\ADP600\Databases\CONFIG.SDF", "CONFIG_DB_PASSWORD")
        SQL.Delete_All("methods")
        methods.items.Clear()

        m = New classmethod
        m.i = 0
        m.name = "normal"
        ' Instruments whose model starts with "adp" in any case get the angular scale; all others
        ' get the iss scale.
        If instrument.model.Substring(0, 3).ToLower = "adp" Then
            m.scale = "angular (°a)"
        Else
            m.scale = "iss (°z)"
        End If
        m.tc = "none"
        m.range = 3
        m.tubelength = 2
        m.multi = 1
        m.resoltemp = 0
        m.scans = 1
        m.wavelength = 589
        m.settemp = 20
        m.resol = 1
        m.resoltemp = 1
        m.stability.mode = classmethod.classstability.STABNONE
        m.secmode = classmethod.secomodes.none
        m.secscale = m.scale
        m.sectc = m.tc
        m.secresol = instrument.maxresol
        ' add replaces m.i with one more than the current maximum.
        methods.add(m)

        m = New classmethod
        m.i = 1
        m.name = "span"
        If instrument.model.Substring(0, 3).ToLower = "adp" Then
            m.scale = "angular (°a)"
        Else
            m.scale = "iss (°z)"
        End If
        m.tc = "none"
        m.range = 3
        m.tubelength = 2
        m.multi = 1
        m.resoltemp = 0
        m.scans = 1
        m.wavelength = 589
        m.settemp = 20
        m.resol = 1
        m.resoltemp = 1
        m.stability.mode = classmethod.classstability.STABNONE
        m.stability.parameter = 0
        ' Span carries stability parameters even though its mode is STABNONE, so they take effect
        ' only if the mode is later changed.
        m.stability.value = 0.00001
        m.stability.noof = 5
        m.secmode = classmethod.secomodes.none
        m.secscale = m.scale
        m.sectc = m.tc
        m.secresol = instrument.maxresol
        methods.add(m)

        methods.hidenom = 0
        methods.selected = 0
        methods.selectmeth = 0
        methods.usemethods = 0
        methods.savesettingstodatabase()
    End Sub

    ''' <summary>
    ''' Reports whether the current selection is allowed under the current settings. When methods
    ''' are off, only 0 is allowed. When hiding is off, any index in range is allowed. When hiding
    ''' is on, the index must be 2 or more and in range, or it must be 0 while fewer than two
    ''' methods exist. For example, hiding on with three items and selected 1 gives False.
    ''' </summary>
    Public Function validateselectedmethod() As Boolean
        If methods.usemethods Then
            If methods.hidenom Then
                If methods.items.Count >= 2 And methods.selected >= 2 And methods.selected < methods.items.Count Then
                    validateselectedmethod = True
                Else
                    If methods.items.Count < 2 Then
                        If methods.selected = 0 Then
                            validateselectedmethod = True
                        Else
                            validateselectedmethod = False
                        End If
                    Else
                        validateselectedmethod = False
                    End If
                End If
            Else
                If methods.selected >= 0 And methods.selected < methods.items.Count Then
                    validateselectedmethod = True
                Else
                    validateselectedmethod = False
                End If
            End If

        Else
            If methods.selected <> 0 Then
                validateselectedmethod = False
            Else
                validateselectedmethod = True
            End If

        End If
    End Function

End Class
