' Holds the instrument's correction and background-task code: summary statistics over a result's
' readings, per-wavelength angle-correction curves kept in the sensor database, and three
' worker-thread controllers for polariser alignment, pot balancing and motor exercise. A
' classlinearisation keeps one curve slot per filter; load fills the slots from the table,
' reallocate and initialise rebuild them from galravel.filters, and each path ends with save,
' which wipes the table and re-inserts every curve. calccorrection interpolates within one curve
' and needs its points sorted by angle. Each thread class is driven by calling start and later
' setting finish, while its loop publishes status and readings through public fields.
Imports System.Threading
Partial Public Module modpolarimeter

    Public Enum scandirections
        left = -1
        right = 1
    End Enum

    Partial Public Class classresult
        Partial Public Class classstat

            Public Enum stat_paramters
                reading
                tempprobe
                tempchamber
                angle
            End Enum

            ''' <summary>
            ''' Each value is formatted to text with the display format and then converted back to
            ''' Double on assignment, so the statistics use the rounded values shown to the user;
            ''' for example a probe temperature of 21.456 becomes "21.46" and is counted as 21.46.
            ''' Any parameter other than reading, tempprobe or tempchamber takes misc(0).
            ''' </summary>
            Public Sub New(ByVal sourceresult As classresult, ByVal parameter As stat_paramters)
                Dim count As Integer
                Dim array() As Double = New Double() {}

                For count = 0 To sourceresult.source.Count - 1
                    ' Grows the array by one slot per source item, so it ends with exactly
                    ' sourceresult.source.Count values.
                    ReDim Preserve array(array.Length)

                    If parameter = stat_paramters.reading Then
                        array(count) = sourceresult.source.Item(count).reading.ToString(dformToStringFormat(sourceresult.average.numformat))
                    ElseIf parameter = stat_paramters.tempprobe Then
                        array(count) = sourceresult.source.Item(count).temp(0).ToString("0.00")
                    ElseIf parameter = stat_paramters.tempchamber Then
                        array(count) = sourceresult.source.Item(count).temp(1).ToString("0.00")
                    Else
                        array(count) = sourceresult.source.Item(count).misc(0).ToString(dformToStringFormat(sourceresult.average.numformat))
                    End If
                Next

                calcstats(array)
            End Sub

            ''' <summary>
            ''' Needs at least one value, because Min and Max throw on an empty array. The standard
            ''' deviation is the sample form, dividing by n(n-1); for {1,2,3}, n=3, sum of squares
            ''' 14 and sum 6 give (42-36)/6 = 1, so stddev is 1. With a single value stddev is not
            ''' assigned here and keeps whatever it held before.
            ''' </summary>
            Public Sub calcstats(ByRef datain() As Double)
                Dim count As Integer
                Dim sumofsquares As Double = 0

                For count = 0 To datain.Count - 1
                    sumofsquares += datain(count) ^ 2
                Next

                min = datain.Min
                max = datain.Max
                mean = datain.Sum / datain.Count
                spread = max - min

                If datain.Count > 1 Then
                    stddev = Math.Sqrt(((datain.Count * sumofsquares) - (datain.Sum) ^ 2) / (datain.Count * (datain.Count - 1)))
                    ' Rounding can push the numerator slightly below zero when all values are
                    ' equal, and Sqrt of a negative returns NaN, so that case is reported as zero
                    ' spread.
                    If Double.IsNaN(stddev) Then stddev = 0
                End If
            End Sub
        End Class
        Public Enum outputmodes
            columnsonly
            dataonly
            columndata
            columnsonlycompact
            xml
        End Enum

        Public Enum readtypes As Byte
            measurement
            zero
            span
        End Enum
    End Class

    '****************************************************************
    '*
    '*  wavelenth selection
    '*
    '****************************************************************

    Public Class classlinearisation
        ''' <summary>
        ''' Declares seven slots, indexes 0 to 6, but the constructor only fills 0 to 5, so slot 6
        ''' stays Nothing.
        ''' </summary>
        Public wavelengths(6) As classlinwavelen

        '*******************************************************

        Public Sub New()
            Dim count As Integer

            For count = 0 To 5
                wavelengths(count) = New classlinwavelen
            Next
        End Sub

        '*******************************************************

        Public Function returnlinwavelen(ByVal selectedwavelength As Integer) As classlinwavelen
            Dim count As Integer

            For count = 0 To 5
                ' Matches on the integer wavelength and returns the first matching slot, or
                ' Nothing when no slot carries that wavelength.
                If wavelengths(count).wavelength = selectedwavelength Then Return wavelengths(count)
            Next
            Return Nothing
        End Function

        '*******************************************************

        Public Sub reallocate()
            'copys data from the filters in the correct order
            Dim temp() As classlinwavelen
            Dim inflag As Boolean = False
            Dim count As Integer
            Dim counter As Integer
            Dim newpoint As classlinwavelen.classlinearistionpoint
            Dim count2 As Integer
            Dim newlinwavelength As classlinwavelen
            Dim otherpoint As classlinwavelen.classlinearistionpoint
            Dim zeropoint As classlinwavelen.classlinearistionpoint
            Dim plus180point As classlinwavelen.classlinearistionpoint
            Dim minus180point As classlinwavelen.classlinearistionpoint

            ' temp is a snapshot of the current curves, so the loop below can overwrite
            ' wavelengths() while it still looks up the old order in temp.
            ReDim temp(wavelengths.Count - 1)

            'add other data to the new array
            For count = 0 To (temp.Count - 2)
                temp(count) = New classlinwavelen
                temp(count).wavelength = wavelengths(count).wavelength

                For counter = 0 To (wavelengths(count).points.Count - 1)
                    newpoint = New classlinwavelen.classlinearistionpoint
                    newpoint.copycontents(wavelengths(count).points.Item(counter))
                    temp(count).points.Add(newpoint)
                Next
            Next

            'misaligninment between filters and wavelengths
            For count = 0 To (galravel.filters.items.Count - 1)
                inflag = False
                For count2 = 0 To (wavelengths.Count - 1)
                    If ((temp(count2) IsNot Nothing) AndAlso (temp(count2).wavelength = galravel.filters.items(count).wavelength)) Then
                        ' A curve already at the right index is left untouched; only moved curves
                        ' are rebuilt as new objects with copied points.
                        If count <> count2 Then 'if different positions in the temp array
                            newlinwavelength = New classlinwavelen
                            newlinwavelength.wavelength = temp(count2).wavelength

                            For counter = 0 To temp(count2).points.Count - 1
                                otherpoint = New classlinwavelen.classlinearistionpoint
                                otherpoint.copycontents(temp(count2).points(counter))
                                newlinwavelength.points.Add(otherpoint)
                            Next
                            wavelengths(count) = newlinwavelength
                        End If
                        inflag = True
                        Exit For
                    End If
                Next
                If inflag = False Then
                    minus180point = New classlinwavelen.classlinearistionpoint(-180, 0)
                    zeropoint = New classlinwavelen.classlinearistionpoint(0, 0)
                    plus180point = New classlinwavelen.classlinearistionpoint(180, 0)
                    wavelengths(count).wavelength = galravel.filters.items(count).wavelength
                    wavelengths(count).points.Clear()
                    wavelengths(count).points.Add(minus180point)
                    wavelengths(count).points.Add(zeropoint)
                    wavelengths(count).points.Add(plus180point)
                End If

            Next

            save()
        End Sub

        ''' <summary>
        ''' Resets every filter's slot to three points at -180, 0 and +180 degrees, all with zero
        ''' correction, so calccorrection returns 0 for any angle until real points are added. It
        ''' then writes the result to the database.
        ''' </summary>
        Public Sub initialise()

            Dim counter As Integer = 0
            Dim zeropoint As classlinwavelen.classlinearistionpoint
            Dim plus180point As classlinwavelen.classlinearistionpoint
            Dim minus180point As classlinwavelen.classlinearistionpoint

            For counter = 0 To (galravel.filters.items.Count - 1)
                wavelengths(counter).wavelength = galravel.filters.items(counter).wavelength
                wavelengths(counter).points.Clear()
                minus180point = New classlinwavelen.classlinearistionpoint(-180, 0)
                zeropoint = New classlinwavelen.classlinearistionpoint(0, 0)
                plus180point = New classlinwavelen.classlinearistionpoint(180, 0)
                wavelengths(counter).points.Add(minus180point)
                wavelengths(counter).points.Add(zeropoint)
                wavelengths(counter).points.Add(plus180point)
            Next

            save()
        End Sub

        '*******************************************************

        Public Function load() As Integer
            Dim columncount As Integer
            Dim temp(3, 10) As String 'temporary buffer before transfer to main array
            columncount = 0
            Dim records As Integer = 0
            Dim newcount As Integer
            Dim count As Integer
            Dim pointstrings() As String
            Dim count2 As Integer
            Dim newpair As classlinwavelen.classlinearistionpoint
            Dim tempstrings() As String


            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DB_PASSWORD") ' Open the DB

            ' CInt(True) is -1 in Visual Basic, so newcount is -1 when the table read succeeds and
            ' 0 when it fails. Rows land in temp as strings: column 1 holds the wavelength and
            ' column 2 holds the packed point list.
            newcount = CInt(SQL.Get_Table("multiwavelinearisation", temp, columncount, records, "i", "i,wavelength,data", "") = True)

            If newcount Then
                For count = 0 To (records - 1)
                    wavelengths(count).wavelength = temp(1, count)

                    ' The packed list is "angle,correction" pairs separated by ";", in the form
                    ' produced by classlinwavelen.save. Each text value converts implicitly to
                    ' Single when it is assigned.
                    pointstrings = temp(2, count).Split(";")

                    For count2 = 0 To (pointstrings.Length - 1)
                        newpair = New classlinwavelen.classlinearistionpoint
                        tempstrings = pointstrings(count2).Split(",")
                        newpair.angle = tempstrings(0)
                        newpair.correction = tempstrings(1)
                        ' Points are appended to whatever the slot's list already holds.
                        wavelengths(count).points.Add(newpair)
                    Next count2
                Next count
            Else
                ' When the read fails, the table is created, the connection is closed and
                ' reopened, and the curves are initialised. initialise calls save, which writes
                ' the default rows into the new table.
                newcount = CInt(SQL.Create_Table("multiwavelinearisation", "i int PRIMARY KEY,wavelength float,data nvarchar(244)") = True)
                SQL.DB_Open(False, "", "")
                SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DB_PASSWORD") ' Open the DB
                If newcount Then initialise()
            End If

            SQL.DB_Open(False, "", "")
            Return newcount
        End Function

        '*******************************************************

        Public Function save() As Integer
            Dim columncount As Integer
            Dim temp(3, 10) As String 'temporary buffer before transfer to main array
            columncount = 0
            Dim records As Integer = 0
            Dim newcount As Integer
            Dim count As Integer

            SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DB_PASSWORD") ' Open the DB
            ' Every row is deleted before the loop, so each curve is inserted again with
            ' createnew; the row keys start again from 0.
            SQL.Delete_All("multiwavelinearisation")

            ' Only the first galravel.filters.items.Count slots are written, so the table holds
            ' one row per filter.
            For count = 0 To (galravel.filters.items.Count - 1)
                wavelengths(count).save(True)
            Next

            SQL.DB_Open(False, "", "")
            Return newcount
        End Function
        '****************************************************************
        '*
        '*  classlinwavelen holds a single linearisation curve
        '*
        '****************************************************************

        Public Class classlinwavelen
            Public wavelength As Integer
            Public points As New List(Of classlinearistionpoint)

            '*******************************************************

            Public Class classlinearistionpoint
                Implements IComparable

                Public angle As Single
                Public correction As Single

                Public Sub New()

                End Sub

                Public Sub New(ByVal _angle As Single, ByVal _correction As Single)
                    angle = _angle
                    correction = _correction
                End Sub

                ''' <summary>
                ''' Orders points by angle alone, which is what points.Sort in sort uses. Any point
                ''' compares greater than Nothing, and a non-point argument throws.
                ''' </summary>
                Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
                    Dim obju As classlinearistionpoint

                    If (obj Is Nothing) Then Return 1
                    obju = TryCast(obj, classlinearistionpoint)
                    If (obju IsNot Nothing) Then
                        Return (angle.CompareTo(obju.angle))
                    Else
                        Throw New ArgumentException("Object is not a classlinearisationpoint")
                    End If
                End Function

                Public Sub copycontents(ByVal source As classlinearistionpoint)
                    angle = source.angle
                    correction = source.correction
                End Sub

            End Class

            '*************************************************************

            Public Function calccorrection(ByVal angle As Single) As Single
                Dim numberofpairs As Integer
                Dim count As Integer
                Dim correctionrate As Single

                numberofpairs = points.Count

                'find the correct bottme of correction range
                count = 0
                Do
                    count += 1
                Loop Until ((points(count).angle > angle) Or (count = (numberofpairs - 1)))

                'calc correction
                If (points(count).angle - points(count - 1).angle) <> 0 Then
                    correctionrate = (points(count).correction - points(count - 1).correction) / (points(count).angle - points(count - 1).angle)
                Else
                    correctionrate = 0
                End If

                Return ((angle - points(count - 1).angle) * correctionrate) + points(count - 1).correction
            End Function
            '************************************************************
            Public Function save(Optional ByVal createnew As Boolean = False) As Integer
                Dim datastring As String = ""
                Dim result As Boolean
                Dim count As Integer

                For count = 0 To (points.Count - 1)
                    ' Each value is written signed with three integer and four decimal digits, so
                    ' 12.5 becomes "+012.5000" and -3 becomes "-003.0000"; each pair is followed
                    ' by ";".
                    datastring = datastring & points(count).angle.ToString("+000.0000;-000.0000") & "," & points(count).correction.ToString("+000.0000;-000.0000") & ";"
                Next
                ' Removes the trailing ";". This needs at least one point, because an empty list
                ' leaves an empty string and Substring with length -1 throws.
                datastring = datastring.Substring(0, datastring.Length - 1)


                result = SQL.DB_Open(True, "\SDMemory\ADP600\Databases\sensor.sdf", "YOUR_DB_PASSWORD")

                If createnew Then
                    ' The current row count becomes the new key i, so inserts after Delete_All get
                    ' keys 0, 1, 2 in the order they are saved.
                    count = SQL.Count("multiwavelinearisation", "i", "")
                    result = SQL.Add_To_Table("multiwavelinearisation", "i,wavelength,data", count.ToString & "," & wavelength.ToString & ",'" & datastring & "'")
                Else
                    ' Without createnew, the row is found by wavelength and only its data column
                    ' is rewritten, so the row must already exist.
                    result = SQL.Edit_Table("multiwavelinearisation", "data='" & datastring & "'", "wavelength=" & wavelength.ToString)
                End If

                SQL.DB_Open(False, "", "")

                ' Returns -1 when the last database call reported success and 0 otherwise.
                Return CInt(result = True)
            End Function

            '************************************************************

            Public Sub sort()
                points.Sort()
            End Sub
        End Class
    End Class

    '****************************************************************
    '*
    '*  control class for the polarising background thread
    '*
    '****************************************************************

    Public Class classThreadPolAlign
        ''' <summary>
        ''' running is true only while the worker loop is active, finish is the caller's stop
        ''' request, and steps, pmtset, resistor, pot0 and signal are overwritten by each Query call
        ''' for other threads to read.
        ''' </summary>
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses
        Public steps As Integer = 0
        Public pmtset As Integer = 0
        Public resistor As Integer = 0
        Public pot0 As Integer = 0
        Public signal As Integer = 0

        Public Enum statuses As Byte
            idle
            reading
            homing
            quering
            finished
        End Enum

        Public Sub start()
            Dim actionthread As Thread

            ' finish is cleared before the thread starts, so a stop request made while it waits
            ' for a full read to cancel is kept.
            finish = False
            actionthread = New Thread(AddressOf ThreadTaskSetup)
            actionthread.IsBackground = True
            actionthread.Start()
        End Sub

        ''' <summary>
        ''' Cancels any full read in progress and polls every 100 ms until it is no longer busy, so
        ''' the two tasks never drive the instrument at once. It then starts the PMT and homes the
        ''' motor, and polls Query once a second until finish is set. status follows reading,
        ''' homing, quering and finished.
        ''' </summary>
        Private Sub ThreadTaskSetup()
            Dim errormessage As String = ""
            Dim ok As Boolean

            If galravelfullread.busy Then
                galravelfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until galravelfullread.busy = False
            End If

            running = True

            'turn on the PMT
            status = statuses.reading
            ok = galravel.DummyStartupReading()

            'reset the motor
            status = statuses.homing
            ok = galravel.HomeMechanical(errormessage)

            'wait for commands

            status = statuses.quering
            Do
                galravel.Query(Me.steps, Me.pmtset, Me.resistor, Me.pot0, Me.signal)
                Thread.Sleep(1000)
            Loop Until finish

            status = statuses.finished
            running = False
        End Sub
    End Class

    '****************************************************************
    '*
    '*  handles reading the pot balance value for polatiser alignmnet
    '*
    '****************************************************************

    Public Class classThreadPotAlign
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses
        Public potvalue As Integer = 0
        Public updated As Boolean = False

        Public Enum statuses As Byte
            idle
            reading
            quiting
            finished
        End Enum

        ''' <summary>
        ''' finish is cleared before the thread starts, so any earlier stop request is dropped.
        ''' </summary>
        Public Sub start()
            Dim actionthread As Thread

            finish = False
            actionthread = New Thread(AddressOf ThreadTaskSetup)
            actionthread.IsBackground = True
            actionthread.Start()
        End Sub

        ''' <summary>
        ''' Waits for a running full read to cancel in the same way, then reads the pot value every
        ''' 500 ms until finish is set. updated is set to True after every read, and this loop never
        ''' clears it.
        ''' </summary>
        Private Sub ThreadTaskSetup()
            Dim errormessage As String = ""

            If galravelfullread.busy Then
                galravelfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until galravelfullread.busy = False
            End If

            running = True
            status = statuses.reading

            'wait for commands
            Do
                galravel.GetPolPotValue(Me.potvalue)
                Me.updated = True
                Thread.Sleep(500)
            Loop Until finish

            status = statuses.finished
            running = False
        End Sub
    End Class

    '****************************************************************
    '*
    '*  handles the stepping motor while thre motors are being exercised
    '*
    '****************************************************************

    Public Class classThreadExercise
        Public running As Boolean
        Public finish As Boolean
        Public status As statuses
        ''' <summary>
        ''' stepvalue is the next target position for the motor, and numberofcycles counts the
        ''' reversals at the positive end of the sweep.
        ''' </summary>
        Public stepvalue As Integer = 0
        Public numberofcycles As Integer = 0
        Public direction As Integer = DIRECTION_NEG
        ''' <summary>
        ''' Not constants, because start replaces both with the travel range chosen for the motor's
        ''' step size.
        ''' </summary>
        Private STEPMIN As Integer = -16000
        Private STEPMAX As Integer = 16000
        Private Const STEPINTERVAL As Integer = 1000
        Private Const DIRECTION_POS As Integer = 0
        Private Const DIRECTION_NEG As Integer = 1

        Public Enum statuses As Byte
            idle
            reading
            quiting
            finished
        End Enum

        Public Sub start()
            Dim actionthread As Thread

            finish = False
            actionthread = New Thread(AddressOf ThreadTaskSetup)

            ' The step size is compared as text rounded to three decimals. "0.005" selects a
            ' travel of ±16000 steps and any other value selects ±8000.
            If galravel.degreesperstep().ToString("0.000") = "0.005" Then '20/200
                STEPMIN = -16000
                STEPMAX = 16000
            Else '20/400 0.0025 =80/0.01
                STEPMIN = -8000
                STEPMAX = 8000
            End If

            actionthread.IsBackground = True
            actionthread.Start()
        End Sub

        ''' <summary>
        ''' The counters and direction are reset on every start, so each run begins at step 0 moving
        ''' negative.
        ''' </summary>
        Private Sub ThreadTaskSetup()
            Dim errormessage As String = ""

            numberofcycles = 0
            direction = DIRECTION_NEG
            stepvalue = 0


            If galravelfullread.busy Then
                galravelfullread.cancel = True
                Do
                    Thread.Sleep(100)
                Loop Until galravelfullread.busy = False
            End If

            running = True
            status = statuses.reading

            'wait for commands
            Do
                ' The move comes before the update, so each position is visited once every
                ' STEPINTERVAL milliseconds, including both end values.
                galravel.StepperMove(0, stepvalue)

                If direction = DIRECTION_POS Then
                    stepvalue += STEPINTERVAL
                Else
                    stepvalue -= STEPINTERVAL
                End If

                ' Passing an end reverses the direction and moves the next target one interval
                ' back inside the range. With STEPMAX 16000, after moving to 16000 the value
                ' becomes 17000, so the next target is 15000 and numberofcycles increases by one.
                ' Reaching STEPMIN works the same way but is not counted.
                If stepvalue > STEPMAX Then
                    direction = DIRECTION_NEG
                    stepvalue = STEPMAX - STEPINTERVAL
                    numberofcycles += 1
                ElseIf stepvalue < STEPMIN Then
                    direction = DIRECTION_POS
                    stepvalue = STEPMIN + STEPINTERVAL
                End If
                Thread.Sleep(STEPINTERVAL)
            Loop Until finish

            status = statuses.finished
            running = False
        End Sub
    End Class

End Module
