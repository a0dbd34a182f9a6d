' Stand-in for System.Data.SqlServerCe (SQL Server Compact), with only the members the program's SQL
' helpers use. The work is handed to SQLite through Mono.Data.Sqlite: an .sdf file becomes a SQLite
' file at the same path (\SDMemory\... is mapped to /SDMemory/..., as native code does not see
' MONO_IOMAP), passwords are ignored, and information_schema.columns is answered from SQLite's own
' table information.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe
    Public Class SqlCeConnection
        Implements IDisposable
        Friend inner As SqliteConnection
        ''' <summary>"Data Source=file;Password=..." as for SQL Server Compact.</summary>
        Private connstr As String = ""

        Public Sub New()
        End Sub

        Public Sub New(ByVal connectionString As String)
            connstr = connectionString
        End Sub

        ''' <summary>The real path of the database file named by the connection string.</summary>
        Public ReadOnly Property DataSource As String
            Get
                Dim m As Match = Regex.Match(connstr, "Data Source\s*=\s*([^;]*)", RegexOptions.IgnoreCase)
                Return realpath(m.Groups(1).Value.Trim)
            End Get
        End Property

        Private Shared Function realpath(ByVal path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\", "/")
            Return path
        End Function

        Public ReadOnly Property State As ConnectionState
            Get
                If inner Is Nothing Then Return ConnectionState.Closed
                Return inner.State
            End Get
        End Property

        ''' <summary>As SQL Server Compact, refuses a database file that is not there.</summary>
        Public Sub Open()
            If Not IO.File.Exists(DataSource) Then Throw New IO.FileNotFoundException("The database file cannot be found.", DataSource)
            If inner IsNot Nothing Then inner.Dispose()
            inner = New SqliteConnection("Data Source=" & DataSource & ";Version=3;Default Timeout=10")
            inner.Open()
        End Sub

        Public Sub Close()
            If inner IsNot Nothing Then
                inner.Dispose()
                inner = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    ''' <summary>Makes a new, empty database file.</summary>
    Public Class SqlCeEngine
        Private ReadOnly conn As SqlCeConnection

        Public Sub New(ByVal connectionString As String)
            conn = New SqlCeConnection(connectionString)
        End Sub

        Public Sub CreateDatabase()
            If IO.File.Exists(conn.DataSource) Then Throw New IO.IOException("The database file already exists: " & conn.DataSource)
            SqliteConnection.CreateFile(conn.DataSource)
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Public Connection As SqlCeConnection
        Public CommandText As String = ""
        Public ReadOnly Parameters As New SqlCeParameterCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal text As String, ByVal conn As SqlCeConnection)
            CommandText = text
            Connection = conn
        End Sub

        ' information_schema.columns becomes a query over every table's pragma_table_info.
        Private Function build() As SqliteCommand
            Dim c As SqliteCommand = Connection.inner.CreateCommand()
            c.CommandText = Regex.Replace(CommandText, "information_schema\.columns", _
                "(SELECT m.name AS table_name, p.name AS column_name, p.type AS data_type, p.cid AS ordinal_position FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type='table')", _
                RegexOptions.IgnoreCase)
            For Each p As KeyValuePair(Of String, Object) In Parameters.items
                c.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
            Next
            Return c
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using c As SqliteCommand = build()
                Return c.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As DbDataReader
            Return build().ExecuteReader()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SqlCeParameterCollection
        Friend items As New List(Of KeyValuePair(Of String, Object))

        Public Sub AddWithValue(ByVal name As String, ByVal value As Object)
            items.Add(New KeyValuePair(Of String, Object)(name, value))
        End Sub
    End Class
End Namespace
