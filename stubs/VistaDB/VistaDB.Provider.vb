' Stand-in for VistaDB.Provider, the ADO.NET provider of the VistaDB database, which no package
' registry serves. It holds only the members rdSchedulerApiServer calls and hands the work on to
' Mono.Data.Sqlite, on the SQLite file that the connection string's Data Source names. Of the SQL
' that rdSchedulerApiServer sends, only what SQLite lacks is translated: LASTIDENTITY(column,table)
' and the [DATABASE SCHEMA] query for a table's columns.

''' <summary>
''' A connection to the SQLite file named by Data Source.
''' </summary>
Public Class VistaDBConnection
    Implements IDbConnection

    Friend ReadOnly oSqliteCon As Mono.Data.Sqlite.SqliteConnection

    Public Sub New(ByVal sConnectionString As String)
        oSqliteCon = New Mono.Data.Sqlite.SqliteConnection(sConnectionString)
    End Sub

    Public Sub Open() Implements IDbConnection.Open
        oSqliteCon.Open()
    End Sub

    Public Sub Close() Implements IDbConnection.Close
        oSqliteCon.Close()
    End Sub

    Public ReadOnly Property State As ConnectionState Implements IDbConnection.State
        Get
            Return oSqliteCon.State
        End Get
    End Property

    Public Property ConnectionString As String Implements IDbConnection.ConnectionString
        Get
            Return oSqliteCon.ConnectionString
        End Get
        Set(ByVal Value As String)
            oSqliteCon.ConnectionString = Value
        End Set
    End Property

    Public ReadOnly Property ConnectionTimeout As Integer Implements IDbConnection.ConnectionTimeout
        Get
            Return oSqliteCon.ConnectionTimeout
        End Get
    End Property

    Public ReadOnly Property Database As String Implements IDbConnection.Database
        Get
            Return oSqliteCon.Database
        End Get
    End Property

    Public Function BeginTransaction() As IDbTransaction Implements IDbConnection.BeginTransaction
        Return oSqliteCon.BeginTransaction()
    End Function

    Public Function BeginTransaction(ByVal il As IsolationLevel) As IDbTransaction Implements IDbConnection.BeginTransaction
        Return oSqliteCon.BeginTransaction(il)
    End Function

    Public Sub ChangeDatabase(ByVal databaseName As String) Implements IDbConnection.ChangeDatabase
        oSqliteCon.ChangeDatabase(databaseName)
    End Sub

    Public Function CreateCommand() As IDbCommand Implements IDbConnection.CreateCommand
        Return oSqliteCon.CreateCommand()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        oSqliteCon.Dispose()
    End Sub

End Class

''' <summary>
''' A command on a VistaDBConnection. Parameter names are given without '@'.
''' </summary>
Public Class VistaDBCommand

    Friend ReadOnly oSqliteCmd As New Mono.Data.Sqlite.SqliteCommand

    Public Sub New(ByVal sSql As String, ByVal oConnection As VistaDBConnection)
        oSqliteCmd.Connection = oConnection.oSqliteCon
        CommandText = sSql
    End Sub

    ''' <summary>
    ''' LASTIDENTITY(column,table) becomes SQLite's last_insert_rowid(), and a [DATABASE SCHEMA]
    ''' query for the columns of a table becomes a query of that table's column names.
    ''' </summary>
    Public Property CommandText As String
        Get
            Return oSqliteCmd.CommandText
        End Get
        Set(ByVal Value As String)
            Value = System.Text.RegularExpressions.Regex.Replace(Value, "LASTIDENTITY\s*\(\s*\w+\s*,\s*\w+\s*\)", "last_insert_rowid()")
            If Value.Contains("[DATABASE SCHEMA]") Then
                Value = "SELECT name FROM pragma_table_info('" & System.Text.RegularExpressions.Regex.Match(Value, "name\s*=\s*'(\w+)'").Groups(1).Value & "')"
            End If
            oSqliteCmd.CommandText = Value
        End Set
    End Property

    Public ReadOnly Property Parameters As New VistaDBParameterCollection(Me)

    Public Function ExecuteScalar() As Object
        Return oSqliteCmd.ExecuteScalar()
    End Function

    Public Function ExecuteNonQuery() As Integer
        Return oSqliteCmd.ExecuteNonQuery()
    End Function

End Class

''' <summary>
''' The parameters of a VistaDBCommand.
''' </summary>
Public Class VistaDBParameterCollection

    Private ReadOnly oCommand As VistaDBCommand

    Friend Sub New(ByVal oOwner As VistaDBCommand)
        oCommand = oOwner
    End Sub

    Public Sub AddWithValue(ByVal sName As String, ByVal oValue As Object)
        oCommand.oSqliteCmd.Parameters.AddWithValue(sName, oValue)
    End Sub

End Class

''' <summary>
''' Fills a DataTable from a VistaDBCommand.
''' </summary>
Public Class VistaDBDataAdapter

    Private ReadOnly oSqliteAdapter As Mono.Data.Sqlite.SqliteDataAdapter

    Public Sub New(ByVal oCommand As VistaDBCommand)
        oSqliteAdapter = New Mono.Data.Sqlite.SqliteDataAdapter(oCommand.oSqliteCmd)
    End Sub

    Public Function Fill(ByVal dt As DataTable) As Integer
        Return oSqliteAdapter.Fill(dt)
    End Function

End Class
