Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Threading

''' <summary>
''' The shared connection and the database currently open on it. Callers open a database, run their
''' statements and close it again; the connection is held by one thread at a time. The SQL text the
''' callers build is run as given; new statements take their values as parameters (@p0, @p1, ...).
''' A database file that does not exist yet is created from the scripts Databases\[file]*.sql next
''' to the program.
''' </summary>
Public Module SQL
    Public SQL_Connection As New SqlCeConnection
    Public SQL_Database_Filename As String = ""
    ''' <summary>How many results the results database holds at most.</summary>
    Public Const MAXSAVEDRESULTS As Integer = 2000
    Private ReadOnly dblock As New Object

    ''' <summary>
    ''' open: opens file on the shared connection, or does nothing while a database is already open
    ''' (a different file is not switched to). Not open: closes it and clears the file name. The
    ''' password is not used.
    ''' </summary>
    Public Function DB_Open(ByVal open As Boolean, ByVal file As String, ByVal password As String) As Boolean
        If open Then
            ' Another thread's open database is waited for, but not for ever.
            If Not Monitor.IsEntered(dblock) Then Monitor.TryEnter(dblock, 10000)
            If SQL_Connection.State = ConnectionState.Open Then
                ' The open database serves only a request for the same file.
                If String.Equals(file, SQL_Database_Filename, StringComparison.OrdinalIgnoreCase) Then Return True
                SQL_Connection.Close()
            End If
            Try
                SQL_Connection = sqlconnect(file)
                SQL_Database_Filename = file
                Return True
            Catch ex As Exception
                Console.Error.WriteLine("DB_Open " & file & ": " & ex.Message)
                If Monitor.IsEntered(dblock) Then Monitor.Exit(dblock)
                Return False
            End Try
        Else
            Try
                SQL_Connection.Close()
            Catch ex As Exception
            End Try
            SQL_Database_Filename = ""
            If Monitor.IsEntered(dblock) Then Monitor.Exit(dblock)
            Return True
        End If
    End Function

    Private ReadOnly createlock As New Object

    ''' <summary>Opens file, first creating it from its scripts when it does not exist.</summary>
    Friend Function sqlconnect(ByVal file As String) As SqlCeConnection
        Dim conn As New SqlCeConnection("Data Source=" & file)
        ' One thread at a time, so no other open finds a new database before its tables exist.
        SyncLock createlock
            Dim create As Boolean = Not System.IO.File.Exists(conn.DataSource)
            If create Then
                Directory.CreateDirectory(Path.GetDirectoryName(conn.DataSource))
                Call New SqlCeEngine("Data Source=" & file).CreateDatabase()
            End If
            conn.Open()
            If create Then
                Dim scripts As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Databases")
                If Directory.Exists(scripts) Then
                    Dim names() As String = Directory.GetFiles(scripts, Path.GetFileName(conn.DataSource) & "*.sql")
                    Array.Sort(names, StringComparer.Ordinal)
                    For Each script As String In names
                        sqlrun(conn, System.IO.File.ReadAllText(script))
                    Next
                End If
            End If
        End SyncLock
        Return conn
    End Function

    ''' <summary>A command on conn with values as its parameters @p0, @p1, ...</summary>
    Private Function sqlcommand(ByVal conn As SqlCeConnection, ByVal text As String, ByVal values() As Object) As SqlCeCommand
        Dim cmd As New SqlCeCommand(text, conn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & i.ToString, values(i))
        Next
        Return cmd
    End Function

    ''' <summary>Runs a statement on conn; returns the rows changed, or -1 when it failed.</summary>
    Friend Function sqlrun(ByVal conn As SqlCeConnection, ByVal text As String, ByVal ParamArray values() As Object) As Integer
        Try
            Using cmd As SqlCeCommand = sqlcommand(conn, text, values)
                Return cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SQL " & text & ": " & ex.Message)
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Runs a query on conn and returns at most maxrows rows as text (NULL gives Nothing), or
    ''' Nothing when the query failed.
    ''' </summary>
    Friend Function sqlrows(ByVal conn As SqlCeConnection, ByVal text As String, ByVal maxrows As Integer, ByVal ParamArray values() As Object) As List(Of String())
        Dim rows As New List(Of String())
        Try
            Using cmd As SqlCeCommand = sqlcommand(conn, text, values)
                Using reader As Common.DbDataReader = cmd.ExecuteReader()
                    While rows.Count < maxrows AndAlso reader.Read()
                        Dim row(reader.FieldCount - 1) As String
                        For i As Integer = 0 To reader.FieldCount - 1
                            If Not reader.IsDBNull(i) Then row(i) = Convert.ToString(reader.GetValue(i))
                        Next
                        rows.Add(row)
                    End While
                End Using
            End Using
        Catch ex As Exception
            Console.Error.WriteLine("SQL " & text & ": " & ex.Message)
            Return Nothing
        End Try
        Return rows
    End Function

    Friend Function sqlwhere(ByVal where As String) As String
        If where Is Nothing OrElse where.Trim = "" Then Return ""
        Return " WHERE " & where
    End Function

    ''' <summary>Runs a new statement with its values as parameters @p0, @p1, ... on the open database.</summary>
    Public Function SQL_Execute(ByVal text As String, ByVal ParamArray values() As Object) As Integer
        Return sqlrun(SQL_Connection, text, values)
    End Function

    ''' <summary>Runs a new query with its values as parameters on the open database.</summary>
    Public Function SQL_Query(ByVal text As String, ByVal ParamArray values() As Object) As List(Of String())
        Return sqlrows(SQL_Connection, text, Integer.MaxValue, values)
    End Function

    ''' <summary>Sets value under lookup in a lookup/value table of the open database, adding the row when there is none.</summary>
    Friend Sub setlookup(ByVal table As String, ByVal lookup As String, ByVal value As String)
        If SQL_Execute("UPDATE " & table & " SET value=@p0 WHERE lookup=@p1", value, lookup) < 1 Then
            SQL_Execute("INSERT INTO " & table & " (lookup, value) VALUES (@p1, @p0)", value, lookup)
        End If
    End Sub

    ''' <summary>Text made fit for a '...' literal: quotes doubled, Nothing becomes "".</summary>
    Public Function FormatString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("'", "''")
    End Function

    ''' <summary>
    ''' The first row of SELECT columns FROM table WHERE where; several columns come back joined by
    ''' Tab. False when there is no row or its first value is NULL.
    ''' </summary>
    Public Function Get_Text_Generic(ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Boolean
        Return sqlgettext(SQL_Connection, columns, table, where, result)
    End Function

    Friend Function sqlgettext(ByVal conn As SqlCeConnection, ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Boolean
        Dim rows As List(Of String()) = sqlrows(conn, "SELECT " & columns & " FROM " & table & sqlwhere(where), 1)
        If rows Is Nothing OrElse rows.Count = 0 OrElse rows(0)(0) Is Nothing Then Return False
        result = String.Join(vbTab, rows(0))
        Return True
    End Function

    ''' <summary>UPDATE table SET column=value [WHERE where]; value is SQL text (quoted by the caller).</summary>
    Public Function Set_Text_Generic(ByVal column As String, ByVal table As String, ByVal where As String, ByVal value As String) As Boolean
        Return sqlrun(SQL_Connection, "UPDATE " & table & " SET " & column & "=" & value & sqlwhere(where)) >= 0
    End Function

    Public Function Add_To_Table(ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        Return sqlrun(SQL_Connection, "INSERT INTO " & table & " (" & columns & ") VALUES (" & values & ")") >= 0
    End Function

    Public Function Edit_Table(ByVal table As String, ByVal setlist As String, ByVal where As String) As Boolean
        Return sqlrun(SQL_Connection, "UPDATE " & table & " SET " & setlist & sqlwhere(where)) >= 0
    End Function

    Public Function Remove_From_Table(ByVal table As String, ByVal column As String, ByVal value As String) As Boolean
        Return sqlrun(SQL_Connection, "DELETE FROM " & table & " WHERE " & column & "=" & value) >= 0
    End Function

    Public Function Delete(ByVal table As String, ByVal where As String) As Boolean
        Return sqlrun(SQL_Connection, "DELETE FROM " & table & sqlwhere(where)) >= 0
    End Function

    Public Function Delete_All(ByVal table As String) As Boolean
        Return sqlrun(SQL_Connection, "DELETE FROM " & table) >= 0
    End Function

    Public Function Create_Table(ByVal table As String, ByVal columns As String) As Boolean
        Return sqlrun(SQL_Connection, "CREATE TABLE " & table & " (" & columns & ")") >= 0
    End Function

    Public Function Insert_Column(ByVal table As String, ByVal column As String, ByVal type As String) As Boolean
        Return sqlrun(SQL_Connection, "ALTER TABLE " & table & " ADD " & column & " " & type) >= 0
    End Function

    Public Function Count(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return sqlaggregate(SQL_Connection, "COUNT", table, column, where)
    End Function

    ''' <summary>The largest value, or -1 when no row matches.</summary>
    Public Function Max(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return sqlaggregate(SQL_Connection, "MAX", table, column, where)
    End Function

    ''' <summary>The smallest value, or -1 when no row matches.</summary>
    Public Function Min(ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Return sqlaggregate(SQL_Connection, "MIN", table, column, where)
    End Function

    Friend Function sqlaggregate(ByVal conn As SqlCeConnection, ByVal fn As String, ByVal table As String, ByVal column As String, ByVal where As String) As Long
        Dim result As String = ""
        If sqlgettext(conn, fn & "(" & column & ")", table, where, result) Then Return CLng(Val(result))
        Return -1
    End Function

    ''' <summary>
    ''' SELECT columns FROM table [WHERE where] [ORDER BY orderby] into cells(column, row), as far as
    ''' the array reaches. False when the query failed (for example, the table does not exist).
    ''' </summary>
    Public Function Get_Table(ByVal table As String, ByRef cells(,) As String, ByRef ncols As Integer, ByRef nrows As Integer, ByVal orderby As String, ByVal columns As String, ByVal where As String) As Boolean
        Dim text As String = "SELECT " & columns & " FROM " & table & sqlwhere(where)
        If orderby <> "" Then text &= " ORDER BY " & orderby
        Dim rows As List(Of String()) = sqlrows(SQL_Connection, text, cells.GetLength(1))
        ncols = 0
        nrows = 0
        If rows Is Nothing Then Return False
        For r As Integer = 0 To rows.Count - 1
            ncols = Math.Min(rows(r).Length, cells.GetLength(0))
            For c As Integer = 0 To ncols - 1
                cells(c, r) = rows(r)(c)
            Next
        Next
        nrows = rows.Count
        Return True
    End Function

    ''' <summary>The values of one column, as far as the array reaches.</summary>
    Public Function Get_Column(ByVal column As String, ByVal table As String, ByRef values() As String, ByVal orderby As String, ByVal where As String) As Boolean
        Dim text As String = "SELECT " & column & " FROM " & table & sqlwhere(where)
        If orderby <> "" Then text &= " ORDER BY " & orderby
        Dim rows As List(Of String()) = sqlrows(SQL_Connection, text, values.Length)
        If rows Is Nothing Then Return False
        For r As Integer = 0 To rows.Count - 1
            values(r) = rows(r)(0)
        Next
        Return True
    End Function
End Module

''' <summary>
''' The same statements on a connection and command of the caller's own (the system log writes on
''' one so that it never disturbs the shared connection).
''' </summary>
Public Class sqlcommon
    ' One statement at a time, as the log may be written from several threads.
    Private Shared ReadOnly oplock As New Object

    Public Shared Function DB_Open(ByRef conn As SqlCeConnection, ByVal open As Boolean, ByVal file As String, ByVal password As String) As Boolean
        SyncLock oplock
            Try
                If open Then
                    If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then conn = SQL.sqlconnect(file)
                ElseIf conn IsNot Nothing Then
                    conn.Close()
                End If
                Return True
            Catch ex As Exception
                Console.Error.WriteLine("sqlcommon.DB_Open " & file & ": " & ex.Message)
                Return False
            End Try
        End SyncLock
    End Function

    Private Shared Function ready(ByRef conn As SqlCeConnection, ByVal file As String) As Boolean
        Return DB_Open(conn, True, file, "")
    End Function

    Public Shared Function Count(ByRef conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal column As String, ByVal where As String) As Long
        SyncLock oplock
            If Not ready(conn, file) Then Return -1
            Return SQL.sqlaggregate(conn, "COUNT", table, column, where)
        End SyncLock
    End Function

    Public Shared Function Get_Text_Generic(ByRef conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal columns As String, ByVal table As String, ByVal where As String, ByRef result As String) As Boolean
        SyncLock oplock
            If Not ready(conn, file) Then Return False
            Return SQL.sqlgettext(conn, columns, table, where, result)
        End SyncLock
    End Function

    Public Shared Function Delete(ByRef conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal where As String) As Boolean
        SyncLock oplock
            If Not ready(conn, file) Then Return False
            Return SQL.sqlrun(conn, "DELETE FROM " & table & SQL.sqlwhere(where)) >= 0
        End SyncLock
    End Function

    Public Shared Function Add_To_Table(ByRef conn As SqlCeConnection, ByVal cmd As SqlCeCommand, ByVal file As String, ByVal password As String, ByVal table As String, ByVal columns As String, ByVal values As String) As Boolean
        SyncLock oplock
            If Not ready(conn, file) Then Return False
            Return SQL.sqlrun(conn, "INSERT INTO " & table & " (" & columns & ") VALUES (" & values & ")") >= 0
        End SyncLock
    End Function
End Class
