''' <summary>
''' The reading scales, read from the scales table of CONFIG.SDF. consts(0) and consts(1) are the
''' multiplier and offset of a plain scale, consts(2) the purity factor.
''' </summary>
Public Class classscales
    Public Class classscale
        Public name As String = ""
        Public id As String = ""
        ''' <summary>100 plain, 101 ISS, 102-107 the derived scales.</summary>
        Public equation As Integer = 100
        ''' <summary>Bits 0-2 integer digits, bit 3 no sign, bits 4-7 decimals.</summary>
        Public dform As Integer
        Public consts(5) As Single
    End Class

    Public items As New List(Of classscale)

    ''' <summary>The index of the scale called name, or -1.</summary>
    Public Function findindex(ByVal name As String, ByVal exact As Boolean) As Integer
        Return items.FindIndex(Function(s) s.name = name)
    End Function

    ''' <summary>The short name of a scale, or "" when there is none of that name.</summary>
    Public Function returnid(ByVal name As String) As String
        Dim i As Integer = findindex(name, True)
        If i < 0 Then Return ""
        Return items(i).id
    End Function

    Public Function loadfromdatabase() As Boolean
        If Not SQL.DB_Open(True, classconfig.CONFIGFILE, "") Then Return False
        Dim rows As List(Of String()) = SQL.SQL_Query("SELECT name, id, equation, dform, const_0, const_1, const_2, const_3, const_4, const_5 FROM scales ORDER BY i")
        SQL.DB_Open(False, "", "")
        If rows Is Nothing Then Return False
        items.Clear()
        For Each row As String() In rows.Take(MAXSCALES)
            Dim s As New classscale
            s.name = row(0)
            s.id = If(row(1), "")
            s.equation = CInt(Val(row(2)))
            s.dform = CInt(Val(row(3)))
            For c As Integer = 0 To 5
                s.consts(c) = CSng(If(row(4 + c), "0"))
            Next
            items.Add(s)
        Next
        Return True
    End Function
End Class

''' <summary>
''' The temperature corrections, read from the tcs table of CONFIG.SDF. consts(0) is the
''' coefficient per °C, applied as 1 + c(T-20).
''' </summary>
Public Class classtcs
    Public Class classtc
        Public name As String = ""
        Public id As String = ""
        Public consts(5) As Single
    End Class

    Public items As New List(Of classtc)

    Public Function findindex(ByVal name As String) As Integer
        Return items.FindIndex(Function(t) t.name = name)
    End Function

    Public Function returnid(ByVal name As String) As String
        Dim i As Integer = findindex(name)
        If i < 0 Then Return ""
        Return items(i).id
    End Function

    Public Function loadfromdatabase() As Boolean
        If Not SQL.DB_Open(True, classconfig.CONFIGFILE, "") Then Return False
        Dim rows As List(Of String()) = SQL.SQL_Query("SELECT name, id, const_0, const_1, const_2, const_3, const_4, const_5 FROM tcs ORDER BY i")
        SQL.DB_Open(False, "", "")
        If rows Is Nothing Then Return False
        items.Clear()
        For Each row As String() In rows.Take(MAXTCS)
            Dim t As New classtc
            t.name = row(0)
            t.id = If(row(1), "")
            For c As Integer = 0 To 5
                t.consts(c) = CSng(If(row(2 + c), "0"))
            Next
            items.Add(t)
        Next
        Return True
    End Function
End Class
