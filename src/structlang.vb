Imports System.IO
Imports System.Reflection
Imports System.Text

' The texts of one language. Each language is a folder Languages\<NAME>\ beside the program; every *.txt
' file in it is read and merged. One text a line: table<TAB>index<TAB>text, where table is names, dialogs,
' keyrefs, values, titles or presets, and "\n" in the text stands for a line break. Lines starting with #
' are comments; "meta<TAB>code|version|revision<TAB>value" lines give the language's own details.
Public Class structlang
    Private tables As New Dictionary(Of String, Dictionary(Of Integer, String))(StringComparer.OrdinalIgnoreCase)
    ' Folder names of the languages found by loadavailable, upper case as on disk (e.g. "ENGLISH").
    Public available() As String = New String() {}
    ' The lower-case name of the loaded language, e.g. "english".
    Public loaded As String = ""
    Public code As String = ""
    Public version As String = ""
    Public revision As String = ""

    Private Shared Function folder() As String
        Return Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "Languages")
    End Function

    ' Lists the languages held in the Languages folder (again only when refresh is set or none is known).
    Public Sub loadavailable(ByVal refresh As Boolean)
        If available.Length > 0 And Not refresh Then Exit Sub
        Dim found As New List(Of String)
        If Directory.Exists(folder()) Then
            For Each d As String In Directory.GetDirectories(folder())
                If Directory.GetFiles(d, "*.txt").Length > 0 Then found.Add(Path.GetFileName(d))
            Next
        End If
        found.Sort(StringComparer.OrdinalIgnoreCase)
        available = found.ToArray
    End Sub

    ' Reads every text of the language named (any case); every screen shows the new texts from then on.
    ' Returns False, keeping the texts already loaded, when the language is not there.
    Public Function loadlanguage(ByVal name As String) As Boolean
        Dim dir As String = Nothing
        If Directory.Exists(folder()) Then
            For Each d As String In Directory.GetDirectories(folder())
                If String.Compare(Path.GetFileName(d), name, True) = 0 Then dir = d
            Next
        End If
        If dir Is Nothing Then Return False
        Dim newtables As New Dictionary(Of String, Dictionary(Of Integer, String))(StringComparer.OrdinalIgnoreCase)
        Dim files() As String = Directory.GetFiles(dir, "*.txt")
        Array.Sort(files, StringComparer.Ordinal)
        Dim newcode As String = "", newversion As String = "", newrevision As String = ""
        For Each f As String In files
            For Each line As String In File.ReadAllLines(f, Encoding.UTF8)
                If line.StartsWith("#") Then Continue For
                Dim parts() As String = line.TrimEnd(ControlChars.Cr).Split(New Char() {ControlChars.Tab}, 3)
                If parts.Length < 3 Then Continue For
                Dim txt As String = parts(2).Replace("\n", vbCrLf)
                Dim idx As Integer
                If parts(0).ToLower = "meta" Then
                    Select Case parts(1).Trim.ToLower
                        Case "code" : newcode = txt
                        Case "version" : newversion = txt
                        Case "revision" : newrevision = txt
                    End Select
                ElseIf Integer.TryParse(parts(1).Trim, idx) Then
                    If Not newtables.ContainsKey(parts(0).Trim) Then newtables.Add(parts(0).Trim, New Dictionary(Of Integer, String))
                    newtables(parts(0).Trim)(idx) = txt
                End If
            Next
        Next
        tables = newtables
        code = newcode
        version = newversion
        revision = newrevision
        loaded = Path.GetFileName(dir).ToLower
        Return True
    End Function

    ' A text of a table; a missing one shows as ?table.index so that it can be seen on screen.
    Private Function text(ByVal table As String, ByVal i As Integer) As String
        Dim t As Dictionary(Of Integer, String) = Nothing
        Dim s As String = Nothing
        If tables.TryGetValue(table, t) AndAlso t.TryGetValue(i, s) Then Return s
        Return "?" & table & "." & i
    End Function

    Public ReadOnly Property names(ByVal i As Integer) As String
        Get
            Return text("names", i)
        End Get
    End Property

    Public ReadOnly Property dialogs(ByVal i As Integer) As String
        Get
            Return text("dialogs", i)
        End Get
    End Property

    Public ReadOnly Property keyrefs(ByVal i As Integer) As String
        Get
            Return text("keyrefs", i)
        End Get
    End Property

    Public ReadOnly Property values(ByVal i As Integer) As String
        Get
            Return text("values", i)
        End Get
    End Property

    Public ReadOnly Property titles(ByVal i As Integer) As String
        Get
            Return text("titles", i)
        End Get
    End Property

    ' dialogs(i) to dialogs(i + n), one a line.
    Public Function dialogsnext(ByVal i As Integer, Optional ByVal n As Integer = 1) As String
        Return dialogsmulti(Enumerable.Range(i, n + 1).ToArray)
    End Function

    ' The dialogs listed, in the order given, one a line.
    Public Function dialogsmulti(ByVal ParamArray idx() As Integer) As String
        Return String.Join(vbCrLf, Array.ConvertAll(idx, Function(j) dialogs(j)))
    End Function

    ' The key captions listed, joined with "," as the popup's button captions.
    Public Function keyrefsmuli(ByVal ParamArray idx() As Integer) As String
        Return String.Join(",", Array.ConvertAll(idx, Function(j) keyrefs(j)))
    End Function

    ' A preset menu: 0 title, 1 number of items, 2..11 item names, 12 flags (comma-separated); "" if missing.
    Public Function menupreset(ByVal index As Integer) As String()
        Dim fields(12) As String
        Dim s() As String = New String() {}
        Dim t As Dictionary(Of Integer, String) = Nothing
        Dim p As String = Nothing
        If tables.TryGetValue("presets", t) AndAlso t.TryGetValue(index, p) Then s = p.Split("|"c)
        For j As Integer = 0 To 12
            fields(j) = If(j < s.Length, s(j), "")
        Next
        Return fields
    End Function
End Class
