''' <summary>
''' Service inspections, kept in the service table of instrument.sdf (the latest row is the last
''' service), and the recommended interval between them (lookup servicefrequency, in months).
''' </summary>
Public Class classMaintenance
    Public Const INSTRUMENTFILE As String = dbPath & "instrument.sdf"

    Public Class classServiceInspection
        Public Class classEvent
            Public Enum enumengineerauthorisation As Integer
                none = 0
                authorised = 1
                official = 2
            End Enum
            Public timedate As DateTime = Now
            Public reportno As String = ""
            Public engineer As String = ""
            Public engineercompany As String = ""
            Public engineercontact As String = ""
            Public engineerauthorisation As enumengineerauthorisation
        End Class

        Public lastservice As New classEvent
        ''' <summary>Months between inspections; 0 means none is due.</summary>
        Public recommendedfrequency As Integer = 12

        Public Function load_recommendedfrequency() As Boolean
            If Not SQL.DB_Open(True, INSTRUMENTFILE, "") Then Return False
            Dim rows As List(Of String()) = SQL.SQL_Query("SELECT value FROM instrument WHERE lookup=@p0", "servicefrequency")
            SQL.DB_Open(False, "", "")
            If rows Is Nothing OrElse rows.Count = 0 Then Return False
            recommendedfrequency = CInt(Val(rows(0)(0)))
            Return True
        End Function

        Public Function nextdue() As DateTime
            Return lastservice.timedate.Date.AddMonths(recommendedfrequency)
        End Function

        Public Function overdue() As Boolean
            Return recommendedfrequency > 0 AndAlso Now >= nextdue()
        End Function

        ''' <summary>True when the next inspection falls within span from now.</summary>
        Public Function soon(ByVal span As TimeSpan) As Boolean
            Return recommendedfrequency > 0 AndAlso Now.Add(span) >= nextdue()
        End Function

        ''' <summary>
        ''' When the next inspection is due: short, e.g. "120 days" or "overdue"; long, a sentence
        ''' with the date. An overdue text always holds the word overdue.
        ''' </summary>
        Public Function daysuntilnextdue(ByVal shorttext As Boolean) As String
            If recommendedfrequency <= 0 Then Return lang.names(625)
            Dim days As Integer = CInt(Math.Abs((nextdue() - Now.Date).TotalDays))
            Dim due As String = nextdue().ToString(config.datetime.currentdateformat)
            If overdue() Then
                If shorttext Then Return lang.names(621)
                Return String.Format(lang.names(623), days, due)
            End If
            If shorttext Then Return String.Format(lang.names(620), days)
            Return String.Format(lang.names(622), days, due)
        End Function

        ''' <summary>The stored interval as text (index 99; no other index is in use).</summary>
        Public Function recommendedfrequencystring(ByVal index As Integer, ByVal shorttext As Boolean) As String
            If recommendedfrequency <= 0 Then Return lang.names(625)
            If shorttext Then Return String.Format(lang.names(626), recommendedfrequency)
            Return String.Format(lang.names(624), recommendedfrequency)
        End Function

        ''' <summary>
        ''' Stores the last service (a new row unless one with the same time is stored already)
        ''' and the interval.
        ''' </summary>
        Public Function save() As Boolean
            If Not SQL.DB_Open(True, INSTRUMENTFILE, "") Then Return False
            With lastservice
                Dim t As String = .timedate.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                Dim values() As Object = {t, .reportno, .engineer, .engineercompany, .engineercontact, CInt(.engineerauthorisation)}
                If SQL.SQL_Execute("UPDATE service SET reportno=@p1, engineer=@p2, engineercompany=@p3, engineercontact=@p4, engineerauthorisation=@p5 WHERE timedate=@p0", values) < 1 Then
                    SQL.SQL_Execute("INSERT INTO service (i, timedate, reportno, engineer, engineercompany, engineercontact, engineerauthorisation) " & _
                                    "SELECT COALESCE(MAX(i), -1) + 1, @p0, @p1, @p2, @p3, @p4, @p5 FROM service", values)
                End If
            End With
            SQL.setlookup("instrument", "servicefrequency", recommendedfrequency.ToString)
            Return SQL.DB_Open(False, "", "")
        End Function
    End Class

    Public serviceinspection As New classServiceInspection

    ''' <summary>Loads service inspection number index, counted back from the latest (0).</summary>
    Public Function load(ByVal index As Integer, ByVal keepopen As Boolean) As Boolean
        If Not SQL.DB_Open(True, INSTRUMENTFILE, "") Then Return False
        Dim rows As List(Of String()) = SQL.SQL_Query("SELECT timedate, reportno, engineer, engineercompany, engineercontact, engineerauthorisation FROM service ORDER BY i DESC LIMIT 1 OFFSET @p0", index)
        If Not keepopen Then SQL.DB_Open(False, "", "")
        If rows Is Nothing OrElse rows.Count = 0 Then Return False
        Dim ev As New classServiceInspection.classEvent
        Dim row() As String = rows(0)
        DateTime.TryParseExact(row(0), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, ev.timedate)
        ev.reportno = If(row(1), "")
        ev.engineer = If(row(2), "")
        ev.engineercompany = If(row(3), "")
        ev.engineercontact = If(row(4), "")
        ev.engineerauthorisation = CInt(Val(row(5)))
        serviceinspection.lastservice = ev
        Return True
    End Function
End Class
