' Stands in for SQL Server: a test/run stand-in over SQLite (Mono.Data.Sqlite), not the real server.
' An ADO.NET provider (factory, connection, command, transaction, data adapter) that rewrites the
' product's T-SQL into SQLite's (see TSql) and hands the work to SQLite. Connection strings are
' SQLite's: "Data Source=/path/file.db".
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Public Class SqlServerStandInFactory
    Inherits DbProviderFactory

    Public Shared ReadOnly Instance As New SqlServerStandInFactory

    Public Overrides Function CreateConnection() As DbConnection
        Return New StandInConnection()
    End Function

    Public Overrides Function CreateCommand() As DbCommand
        Return New StandInCommand()
    End Function

    Public Overrides Function CreateParameter() As DbParameter
        ' CreateParameter returns a SqliteParameter, not the SqlParameter that SqlClientFactory
        ' gives, so SqlClient-only members such as SqlDbType are not there.
        Return New SqliteParameter()
    End Function

    Public Overrides Function CreateDataAdapter() As DbDataAdapter
        Return New StandInDataAdapter()
    End Function

    ''' <summary>Runs a script of ';'-separated statements (blank lines, '--' comment lines and
    ''' GO lines are skipped) through the stand-in, so CREATE TABLE gets SQL Server's text
    ''' comparison. Opens and closes the connection when it is not open.</summary>
    Public Shared Sub ApplySchema(conn As DbConnection, schemaSql As String)
        Dim wasClosed As Boolean = conn.State <> ConnectionState.Open
        If wasClosed Then conn.Open()
        Try
            For Each stmt As String In TSql.SplitScript(schemaSql)
                Using cmd As DbCommand = conn.CreateCommand()
                    cmd.CommandText = stmt
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Finally
            If wasClosed Then conn.Close()
        End Try
    End Sub

    ''' <summary>Creates (or opens) the database file and applies a schema file to it.</summary>
    Public Shared Sub CreateDatabase(dbFile As String, schemaFile As String)
        Using conn As New StandInConnection("Data Source=" & dbFile)
            ApplySchema(conn, File.ReadAllText(schemaFile))
        End Using
    End Sub
End Class

''' <summary>Text comparison as SQL Server's default collation does it: case-insensitive, trailing
''' blanks ignored. Given to every text column of a table created through the stand-in.</summary>
<SqliteFunction(Name:="SQLSERVER", FuncType:=FunctionType.Collation)>
Public Class SqlServerCollation
    Inherits SqliteFunction

    Public Overrides Function Compare(param1 As String, param2 As String) As Integer
        Dim a As String = If(param1, "").TrimEnd(" "c)
        Dim b As String = If(param2, "").TrimEnd(" "c)
        Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Class StandInConnection
    Inherits DbConnection

    Friend ReadOnly Inner As SqliteConnection
    Private ReadOnly attached As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Shared Sub New()
        SqliteFunction.RegisterFunction(GetType(SqlServerCollation))
    End Sub

    Public Sub New()
        Inner = New SqliteConnection()
    End Sub

    Public Sub New(connectionString As String)
        Inner = New SqliteConnection(connectionString)
    End Sub

    Public Overrides Property ConnectionString As String
        Get
            Return Inner.ConnectionString
        End Get
        Set(value As String)
            Inner.ConnectionString = value
        End Set
    End Property

    Public Overrides ReadOnly Property Database As String
        Get
            Return Inner.Database
        End Get
    End Property

    Public Overrides ReadOnly Property DataSource As String
        Get
            Return Inner.DataSource
        End Get
    End Property

    Public Overrides ReadOnly Property ServerVersion As String
        Get
            Return Inner.ServerVersion
        End Get
    End Property

    Public Overrides ReadOnly Property State As ConnectionState
        Get
            Return Inner.State
        End Get
    End Property

    Protected Overrides ReadOnly Property DbProviderFactory As DbProviderFactory
        Get
            Return SqlServerStandInFactory.Instance
        End Get
    End Property

    Public Overrides Sub Open()
        Inner.Open()
        attached.Clear()
        Using cmd As SqliteCommand = Inner.CreateCommand()
            cmd.CommandText = "PRAGMA busy_timeout = 10000"
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Overrides Sub Close()
        Inner.Close()
        attached.Clear()
    End Sub

    Public Overrides Sub ChangeDatabase(databaseName As String)
        ' This stub throws here, unlike SqlConnection.ChangeDatabase, which switches the open
        ' connection to the named database.
        Throw New NotSupportedException("The SQL Server stand-in does not change databases.")
    End Sub

    Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
        ' The requested isolation level is only stored and reported back by IsolationLevel,
        ' because the SQLite transaction is begun without it. SqlConnection.BeginTransaction, by
        ' contrast, applies the level on the server.
        Return New StandInTransaction(Me, Inner.BeginTransaction(), isolationLevel)
    End Function

    Protected Overrides Function CreateDbCommand() As DbCommand
        Return New StandInCommand() With {.Connection = Me}
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>ATTACHes database <paramref name="name"/> as the file name.db beside the main
    ''' database file (created if missing), once per open connection. A new file gets the
    ''' scheduler's tables (TSql.SchedulerSchema).</summary>
    Friend Sub EnsureAttached(name As String)
        If attached.Contains(name) Then Return
        Dim mainFile As String = Nothing
        Using cmd As SqliteCommand = Inner.CreateCommand()
            cmd.CommandText = "PRAGMA database_list"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    If String.Equals(r.GetString(1), name, StringComparison.OrdinalIgnoreCase) Then
                        attached.Add(name) : Return
                    End If
                    If r.GetString(1) = "main" Then mainFile = If(r.IsDBNull(2), "", r.GetString(2))
                End While
            End Using
        End Using
        Dim dir As String = If(String.IsNullOrEmpty(mainFile), Directory.GetCurrentDirectory(), Path.GetDirectoryName(mainFile))
        Dim file As String = Path.Combine(dir, name & ".db")
        Using cmd As SqliteCommand = Inner.CreateCommand()
            cmd.CommandText = "ATTACH DATABASE '" & file.Replace("'", "''") & "' AS """ & name & """"
            cmd.ExecuteNonQuery()
            For Each stmt As String In TSql.SplitScript(TSql.SchedulerSchema.Replace("{db}", name))
                cmd.CommandText = TSql.Translate(stmt)
                cmd.ExecuteNonQuery()
            Next
        End Using
        attached.Add(name)
    End Sub
End Class

Public Class StandInTransaction
    Inherits DbTransaction

    Friend ReadOnly Inner As SqliteTransaction
    Private ReadOnly conn As StandInConnection
    Private ReadOnly level As IsolationLevel

    Friend Sub New(connection As StandInConnection, inner As SqliteTransaction, level As IsolationLevel)
        conn = connection
        Me.Inner = inner
        Me.level = level
    End Sub

    Protected Overrides ReadOnly Property DbConnection As DbConnection
        Get
            Return conn
        End Get
    End Property

    Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
        Get
            Return level
        End Get
    End Property

    Public Overrides Sub Commit()
        Inner.Commit()
    End Sub

    Public Overrides Sub Rollback()
        Inner.Rollback()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

Public Class StandInCommand
    Inherits DbCommand

    Friend ReadOnly Inner As New SqliteCommand()
    Private conn As StandInConnection
    Private tran As StandInTransaction
    Private text As String = ""

    Public Sub New()
    End Sub

    Public Sub New(commandText As String, connection As DbConnection)
        Me.CommandText = commandText
        Me.Connection = connection
    End Sub

    Public Overrides Property CommandText As String
        Get
            Return text
        End Get
        Set(value As String)
            text = If(value, "")
        End Set
    End Property

    Public Overrides Property CommandTimeout As Integer
        Get
            Return Inner.CommandTimeout
        End Get
        Set(value As Integer)
            Inner.CommandTimeout = value
        End Set
    End Property

    Public Overrides Property CommandType As CommandType = CommandType.Text
    Public Overrides Property DesignTimeVisible As Boolean
    Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.None

    Protected Overrides Property DbConnection As DbConnection
        Get
            Return conn
        End Get
        Set(value As DbConnection)
            If value Is Nothing Then
                conn = Nothing : Inner.Connection = Nothing
            ElseIf TypeOf value Is StandInConnection Then
                conn = DirectCast(value, StandInConnection)
                Inner.Connection = conn.Inner
            Else
                Throw New ArgumentException("The SQL Server stand-in needs a StandInConnection.")
            End If
        End Set
    End Property

    Protected Overrides Property DbTransaction As DbTransaction
        Get
            Return tran
        End Get
        Set(value As DbTransaction)
            tran = DirectCast(value, StandInTransaction)
            Inner.Transaction = If(tran Is Nothing, Nothing, tran.Inner)
        End Set
    End Property

    Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
        Get
            Return Inner.Parameters
        End Get
    End Property

    Public Overrides Sub Cancel()
        Inner.Cancel()
    End Sub

    ''' <summary>
    ''' Prepare does nothing in this stub, whereas SqlCommand.Prepare creates a prepared version of
    ''' the command on the server.
    ''' </summary>
    Public Overrides Sub Prepare()
    End Sub

    Protected Overrides Function CreateDbParameter() As DbParameter
        Return Inner.CreateParameter()
    End Function

    ''' <summary>Translates the text, attaches the databases it names and stores DateTime
    ''' parameters in the one text form the product writes.</summary>
    Private Sub PrepareInner()
        If conn IsNot Nothing AndAlso conn.State = ConnectionState.Open Then
            For Each db As String In TSql.ThreePartDatabases(text)
                conn.EnsureAttached(db)
            Next
        End If
        Inner.CommandText = TSql.Translate(text)
        For Each p As SqliteParameter In Inner.Parameters
            ' DateTime parameter values are sent as text to the whole second, so any fraction of a
            ' second is lost. SqlClient instead sends a typed date value that keeps its fraction.
            If TypeOf p.Value Is DateTime Then
                Dim d As DateTime = DirectCast(p.Value, DateTime)
                p.DbType = DbType.String
                p.Value = d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
            End If
        Next
    End Sub

    Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
        PrepareInner()
        Return Inner.ExecuteReader(behavior)
    End Function

    Public Overrides Function ExecuteNonQuery() As Integer
        PrepareInner()
        Return Inner.ExecuteNonQuery()
    End Function

    Public Overrides Function ExecuteScalar() As Object
        PrepareInner()
        Return Inner.ExecuteScalar()
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then Inner.Dispose()
        MyBase.Dispose(disposing)
    End Sub
End Class

''' <summary>DbDataAdapter.Fill works through the DbCommand it is given.</summary>
Public Class StandInDataAdapter
    Inherits DbDataAdapter

    Public Sub New()
    End Sub

    Public Sub New(selectCommand As DbCommand)
        Me.SelectCommand = selectCommand
    End Sub
End Class
