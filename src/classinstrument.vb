''' <summary>
''' The instrument's identity, read from instrument.sdf (table instrument, lookup/value rows), and
''' the versions of its software parts.
''' </summary>
Public Class classinstrument
    Public model As String = "ADP620"
    Public serialno As String = "PY00001"
    Public chassis As String = ""
    ''' <summary>Notes on modifications, separated by Tab, or "none".</summary>
    Public modlist As String = "none"
    Public maxresol As Byte = 2
    Public cfrenabled As Integer = 1
    Public useunscaledrange As Integer
    Public softwareinfo As New classInformation

    ''' <summary>A version as code.version.revision, e.g. 37-660.12.00.</summary>
    Public Class classversion
        Public code As String = "-"
        Public ver As String = ""
        Public rev As String = ""

        ''' <summary>Takes "code.version.revision"; missing parts stay empty.</summary>
        Public Sub fromstring(ByVal text As String)
            ' Appending two dots makes sure parts(1) and parts(2) exist for short or Nothing
            ' input: "37-660" splits to {"37-660","",""}, so ver and rev stay empty.
            Dim parts() As String = (If(text, "") & "..").Split("."c)
            code = parts(0)
            ver = parts(1)
            ' Everything from the third part on is the revision, with inner dots kept.
            ' "37-660.12.00" becomes "37-660.12.00..", and rev joins to "00.." and trims to "00".
            rev = String.Join(".", parts, 2, parts.Length - 2).TrimEnd("."c)
        End Sub

        Public Function outputcodever() As String
            If ver = "" Then Return code
            Return code & " v" & ver
        End Function

        Public Function outputrev(ByVal full As Boolean) As String
            ' An empty revision shows as "-", so the short line always ends with a revision token.
            If rev = "" Then Return "-"
            Return rev
        End Function

        ''' <summary>The version in one short line (24-column printers).</summary>
        Public Function output24col() As String
            ' With code "37-660", ver "12" and rev "00", this gives "37-660 v12 00".
            Return (outputcodever() & " " & outputrev(False)).Trim
        End Function

        Public Function outputcodeverrev() As String
            ' Only the non-empty version and revision are added after the code, each with a dot.
            Return code & If(ver <> "", "." & ver, "") & If(rev <> "", "." & rev, "")
        End Function
    End Class

    Public Class classInformation
        Public application As New classversion
        Public hardware As New classversion
        Public keypad As New classversion
        Public detector As New classversion
        ''' <summary>The polarimeter controller; set from its version reply.</summary>
        Public polboard As New classversion
        Public platform As New classversion
    End Class

    ''' <summary>Reads the instrument file; the application and platform versions come from the system.</summary>
    Public Function load(ByVal path As String, ByVal keepopen As Boolean) As Boolean
        ' The application and platform versions are set before the file is opened. They are filled
        ' in even when the open fails and load returns False.
        Dim v As Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version
        softwareinfo.application.code = "ADP600"
        ' An assembly version with Major 1, Minor 2 and Build 345 gives ver "1.2" and rev "345".
        softwareinfo.application.ver = v.Major & "." & v.Minor
        softwareinfo.application.rev = v.Build.ToString
        softwareinfo.platform.code = Environment.OSVersion.Platform.ToString
        softwareinfo.platform.ver = Environment.OSVersion.Version.ToString
        softwareinfo.platform.rev = Environment.Version.ToString
        ' keepopen leaves the file open for the caller after reading. Otherwise the call with
        ' False closes it again.
        If Not SQL.DB_Open(True, path, "") Then Return False
        Dim rows As List(Of String()) = SQL.SQL_Query("SELECT lookup, value FROM instrument")
        If rows IsNot Nothing Then
            For Each row As String() In rows
                ' A null value counts as "". Unknown lookups are ignored, and a repeated lookup
                ' keeps the value of its last row.
                Dim value As String = If(row(1), "")
                Select Case row(0)
                    Case "model" : model = value
                    Case "serialno" : serialno = value
                    Case "chassis" : chassis = value
                    Case "modlist" : modlist = If(value = "", "none", value)
                    ' Val reads the leading number of the text, so text with no number gives 0.
                    ' CByte fails on values outside 0..255.
                    Case "maxresol" : maxresol = CByte(Val(value))
                    Case "cfrenabled" : cfrenabled = CInt(Val(value))
                    Case "useunscaledrange" : useunscaledrange = CInt(Val(value))
                    Case "hardware" : softwareinfo.hardware.fromstring(value)
                    Case "keypad" : softwareinfo.keypad.fromstring(value)
                    Case "detector" : softwareinfo.detector.fromstring(value)
                End Select
            Next
        End If
        ' The file is closed even when the query returned Nothing, unless keepopen is set.
        If Not keepopen Then SQL.DB_Open(False, "", "")
        ' When the query returns Nothing, the result is False and the fields keep their defaults.
        Return rows IsNot Nothing
    End Function

    ''' <summary>Stores the identity (model, serial number, chassis, notes) in instrument.sdf.</summary>
    Public Function save() As Boolean
        ' save writes to classMaintenance.INSTRUMENTFILE rather than the path given to load. It
        ' stores only these four lookups.
        If Not SQL.DB_Open(True, classMaintenance.INSTRUMENTFILE, "") Then Return False
        For Each item As String() In New String()() {New String() {"model", model}, New String() {"serialno", serialno}, New String() {"chassis", chassis}, New String() {"modlist", modlist}}
            SQL.setlookup("instrument", item(0), item(1))
        Next
        ' The result of the close is the result of the save.
        Return SQL.DB_Open(False, "", "")
    End Function

    ''' <summary>The software versions stored with a result: application, controller, platform.</summary>
    Public Function software(ByVal application As Boolean, ByVal controller As Boolean, ByVal platform As Boolean) As String
        Dim parts As New List(Of String)
        If application Then parts.Add(softwareinfo.application.outputcodeverrev)
        If controller Then parts.Add(softwareinfo.polboard.outputcodeverrev)
        If platform Then parts.Add(softwareinfo.platform.outputcodeverrev)
        ' The chosen parts are joined with " / ", and with none chosen the result is "".
        Return String.Join(" / ", parts)
    End Function
End Class

Public Class classsoftware
    ''' <summary>The application code given in the identity reply.</summary>
    Public ReadOnly Property appcode As String
        Get
            ' This returns the application code and " v" with the version, without the revision,
            ' from the instrument object's software info.
            Return instrument.softwareinfo.application.outputcodever
        End Get
    End Property
End Class
