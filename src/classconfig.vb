Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' Aliases of the recording mode and printer numbers that some screens use unqualified.
''' </summary>
Public Enum RECORDINGMODE As Byte
    nostoragealldisabled = 0
End Enum
Public Enum enumdatalogmode As Byte
    off = 0
    cyclic = 2
End Enum
Public Enum PRINTERS As Byte
    ethernetprinter = 4
End Enum
Public Enum enumprinters As Byte
    pdf = 3
    net = 4
End Enum

''' <summary>
''' The instrument's settings, in groups. Each group is kept in the config table of CONFIG.SDF as
''' one row per field, under the key [group]_[field]; a field without a row keeps its default.
''' </summary>
Public Class classconfig
    Public Const CONFIGFILE As String = dbPath & "CONFIG.SDF"

    ''' <summary>
    ''' A group of settings: every public field is stored (run-time state is kept in properties).
    ''' </summary>
    Public MustInherit Class classgroup
        Protected MustOverride ReadOnly Property group As String

        Private Function fields() As FieldInfo()
            Return Me.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
        End Function

        Private Function totext(ByVal v As Object) As String
            If v Is Nothing Then Return ""
            Return v.ToString
        End Function

        Private Function fromtext(ByVal t As Type, ByVal s As String) As Object
            If t Is GetType(Net.IPAddress) Then Return stringiptoipaddress(s)
            If t.IsEnum Then Return [Enum].ToObject(t, CLng(s))
            Return Convert.ChangeType(s, t)
        End Function

        ''' <summary>Reads the group's rows from the open CONFIG.SDF.</summary>
        Friend Sub load()
            Dim rows As List(Of String()) = SQL.SQL_Query("SELECT lookup, value FROM config")
            If rows Is Nothing Then Return
            For Each f As FieldInfo In fields()
                For Each row As String() In rows
                    If row(0) = group & "_" & f.Name AndAlso row(1) IsNot Nothing Then
                        Try
                            f.SetValue(Me, fromtext(f.FieldType, row(1)))
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Next
        End Sub

        ''' <summary>Writes every field of the group to CONFIG.SDF.</summary>
        Public Function save() As Boolean
            If Not SQL.DB_Open(True, CONFIGFILE, "") Then Return False
            For Each f As FieldInfo In fields()
                SQL.setlookup("config", group & "_" & f.Name, totext(f.GetValue(Me)))
            Next
            Return SQL.DB_Open(False, "", "")
        End Function

        Public Sub copycontents(ByVal dest As classgroup)
            For Each f As FieldInfo In fields()
                f.SetValue(dest, f.GetValue(Me))
            Next
        End Sub

        Public Function different(ByVal other As classgroup) As Boolean
            For Each f As FieldInfo In fields()
                If totext(f.GetValue(Me)) <> totext(f.GetValue(other)) Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class classrecord
        Inherits classgroup
        Public Enum sortorder
            oldestfirst
            newestfirst
        End Enum
        ''' <summary>The values of mode (the PRINTERMODE_* numbers).</summary>
        Public Enum resultstoragetype As Byte
            turnedoff = 0
            printer = 1
            saved_results = 2
            printersaved_results = 3
            measurement_results = 4
            system_log = 5
        End Enum
        Public Enum printertype As Byte
            none = 0
            serial = 1
            usb = 2
            pdf = 3
            network = 4
        End Enum
        Protected Overrides ReadOnly Property group As String
            Get
                Return "record"
            End Get
        End Property

        Public mode As Byte = resultstoragetype.turnedoff
        Public printer As Byte = printertype.none
        Public printeripaddress As Net.IPAddress = Net.IPAddress.Loopback
        Public logprinter As Byte = printertype.none
        Public logprinteripaddress As Net.IPAddress = Net.IPAddress.Loopback
        ''' <summary>0 none, 1 serial, 2 UDP broadcast, 3 file on the USB disk.</summary>
        Public csv As Byte
        Public recordafterread As Byte
        ''' <summary>Run-time state, not stored (a property, so not a stored field).</summary>
        Public Property ignorerecordafterread As Boolean
        ''' <summary>Bit n shows system log entries of type n+1.</summary>
        Public syslogfilter As Long = 255
        Public syslogorder As Integer = sortorder.oldestfirst
    End Class

    Public Class classdatetime
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "datetime"
            End Get
        End Property

        ''' <summary>0 day first (dd/MM/yy), 1 month first (MM/dd/yy).</summary>
        Public format As Byte
        Public summertime As Byte

        ''' <summary>The date format shown.</summary>
        Public Function currentdateformat() As String
            If format = 1 Then Return "MM/dd/yy"
            Return "dd/MM/yy"
        End Function

        ''' <summary>The date format stored in the databases, whatever is shown.</summary>
        Public Function dateformatstring(Optional ByVal unused As Integer = 0) As String
            Return "dd/MM/yy"
        End Function

        ''' <summary>
        ''' Turns a stored date into the shown form and back (day and month change places when the
        ''' month is shown first); anything after the eight date characters is kept.
        ''' </summary>
        Public Function datestrformat(ByVal s As String) As String
            If format <> 1 OrElse s Is Nothing OrElse s.Length < 8 OrElse s(2) <> "/"c OrElse s(5) <> "/"c Then Return s
            Return s.Substring(3, 2) & "/" & s.Substring(0, 2) & s.Substring(5)
        End Function
    End Class

    Public Class classglp
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "glp"
            End Get
        End Property
        ''' <summary>0 off, 1 number, 2 text, 3 date and counter.</summary>
        Public batch As Byte
        ''' <summary>0 off, 1 number, 2 text, 3 the logged-in user.</summary>
        Public loguser As Byte
        Public autoincr As Byte
        ''' <summary>Bit 0 offers the last batch again, bit 1 the last operator.</summary>
        Public rememberlast As Byte
        Public lastuser As String = ""
        Public lastbatch As String = ""
    End Class

    Public Class classcalib
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "calib"
            End Get
        End Property
        ''' <summary>Days after the last span before a warning; 0 off.</summary>
        Public warningfreq As Integer
    End Class

    Public Class classtemp
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "temp"
            End Get
        End Property
        ''' <summary>Not 0: temperature control on.</summary>
        Public mode As Byte = 1
    End Class

    Public Class classread
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "read"
            End Get
        End Property
        ''' <summary>1 repeats the reading.</summary>
        Public recurrence As Byte
        ''' <summary>Above 0: purity data come from a linked refractometer on this port.</summary>
        Public rfmport As Byte
    End Class

    Public Class classservice
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "service"
            End Get
        End Property
        Public networkcomms As Byte
        Public activesyncenabled As Byte
        Public alwaysprintheader As Byte
        Public usezebraprinter As Byte
        Public autocalib As Byte
        Public homeonwavelenchange As Byte
        Public lampidleoffsecs As Integer = 1800
        Public mincontroltemp As Single = 15
        Public maxcontroltemp As Single = 40
        ''' <summary>0, 1 or 2: the purity formula.</summary>
        Public purityequ As Byte
        Public recordrawdata As Byte
        Public recordtempdata As Byte
        Public tempminitrace As Byte

        ''' <summary>Saves the setting and passes it to the system (ActiveSync on or off).</summary>
        Public Sub activesyncenableupdateregistry()
            save()
            Try
                Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("ControlPanel\ActiveSync")
                key.SetValue("Enabled", CInt(activesyncenabled), RegistryValueKind.DWord)
                key.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>The General setup screen's settings: the language and the button colour.</summary>
    Public Class classgeneral
        Inherits classgroup
        Protected Overrides ReadOnly Property group As String
            Get
                Return "general"
            End Get
        End Property
        Public language As String = "ENGLISH"
        Public buttoncolour As Integer = BUTTONCOLOUR_GREY
    End Class

    Public record As New classrecord
    Public general As New classgeneral
    Public datetime As New classdatetime
    Public glp As New classglp
    Public calib As New classcalib
    Public temp As New classtemp
    Public read As New classread
    Public service As New classservice

    ''' <summary>The groups kept in CONFIG.SDF.</summary>
    Private Function groups() As classgroup()
        Return New classgroup() {record, general, datetime, glp, calib, temp, read, service}
    End Function

    ''' <summary>Reads every group from CONFIG.SDF.</summary>
    Public Function loadfromdatabase() As Boolean
        If Not SQL.DB_Open(True, CONFIGFILE, "") Then Return False
        For Each g As classgroup In groups()
            g.load()
        Next
        ' The loader reads the English texts first; a language chosen in General replaces them.
        buttoncolouropt = general.buttoncolour
        If general.language.ToLower <> lang.loaded Then lang.loadlanguage(general.language)
        Return SQL.DB_Open(False, "", "")
    End Function

    ''' <summary>Writes every group to CONFIG.SDF.</summary>
    Public Sub savetodatabase()
        For Each g As classgroup In groups()
            g.save()
        Next
    End Sub

    ''' <summary>
    ''' Reads one value from the config table of the database open now; a missing row is added
    ''' with defaulttext (the caller's current value), which is kept.
    ''' </summary>
    Public Function Load_Config_Item(ByVal lookup As String, ByRef value As Integer, ByVal defaulttext As String) As Boolean
        Dim rows As List(Of String()) = SQL.SQL_Query("SELECT value FROM config WHERE lookup=@p0", lookup)
        If rows Is Nothing Then Return False
        If rows.Count > 0 AndAlso rows(0)(0) IsNot Nothing Then
            Try
                value = CInt(rows(0)(0))
                Return True
            Catch ex As Exception
                Return False
            End Try
        End If
        Return SQL.SQL_Execute("INSERT INTO config (lookup, value) VALUES (@p0, @p1)", lookup, defaulttext) = 1
    End Function
End Class
