''' <summary>
''' Makes the connection for one of the database types that rdSchedulerSettings.xml can name.
''' </summary>
Public Class rdDataProvider

    ''' <summary>
    ''' Returns a new, closed connection. The type must be spelled as the callers compare it:
    ''' MySql, SqlServer, Oracle, Derby or VistaDb; any other type throws.
    ''' </summary>
    Public Function GetConnection(ByVal sType As String, ByVal sConnectionString As String) As IDbConnection
        Select Case sType
            Case "MySql"
                Return New MySql.Data.MySqlClient.MySqlConnection(sConnectionString)
            Case "SqlServer"
                Return New System.Data.SqlClient.SqlConnection(sConnectionString)
            Case "Oracle"
                Return New System.Data.OracleClient.OracleConnection(sConnectionString)
            Case "Derby"
                Return New System.Data.OleDb.OleDbConnection(sConnectionString)
            Case "VistaDb"
                Return New VistaDB.Provider.VistaDBConnection(sConnectionString)
        End Select
        Throw New Exception("Unknown connection type '" & sType & "' in rdSchedulerSettings.xml. Use MySql, SqlServer, Oracle, Derby or VistaDb.")
    End Function

End Class
