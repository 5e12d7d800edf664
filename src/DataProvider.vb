' Factory methods that each return a new, unconfigured ADO.NET object for one of three providers:
' SqlClient for the unsuffixed names, ODBC or OLE DB for the suffixed ones. Nothing is cached or
' shared, so each call yields a separate instance whose connection string, command text and values
' the caller must set.
Option Strict On
Public Class DataProvider

    ''' <summary>
    ''' Returned as IDbConnection, so callers can work against the interface; the connection string
    ''' is empty until set, so Open cannot succeed before then.
    ''' </summary>
    Public Shared Function CreateConnection() As IDbConnection
        Return New System.Data.SqlClient.SqlConnection
    End Function

    Public Shared Function CreateConnectionODBC() As Odbc.OdbcConnection
        Return New System.Data.Odbc.OdbcConnection
    End Function

    Public Shared Function CreateConnectionOleDB() As OleDb.OleDbConnection
        Return New System.Data.OleDb.OleDbConnection
    End Function

    Public Shared Function CreateCommand() As IDbCommand
        Return New System.Data.SqlClient.SqlCommand
    End Function

    Public Shared Function CreateCommandODBC() As Odbc.OdbcCommand
        Return New System.Data.Odbc.OdbcCommand
    End Function

    Public Shared Function CreateCommandOleDb() As System.Data.OleDb.OleDbCommand
        Return New System.Data.OleDb.OleDbCommand
    End Function

    Public Shared Function CreateParameter() As IDataParameter
        Return New System.Data.SqlClient.SqlParameter
    End Function

    ''' <summary>
    ''' Returns the interface, so setting OdbcType needs a cast back to OdbcParameter.
    ''' </summary>
    Public Shared Function CreateParameterODBC() As IDataParameter
        Return New System.Data.Odbc.OdbcParameter
    End Function

    Public Shared Function CreateParameterOleDb() As System.Data.OleDb.OleDbParameter
        Return New System.Data.OleDb.OleDbParameter
    End Function

    ''' <summary>
    ''' The adapter has no SelectCommand yet; the caller assigns one before Fill.
    ''' </summary>
    Public Shared Function CreateDataAdapter() As System.Data.IDbDataAdapter
        Return New System.Data.SqlClient.SqlDataAdapter
    End Function

    Public Shared Function CreateDataAdapterODBC() As System.Data.IDbDataAdapter
        Return New System.Data.Odbc.OdbcDataAdapter
    End Function

    Public Shared Function CreateDataAdapterOleDb() As System.Data.OleDb.OleDbDataAdapter
        Return New System.Data.OleDb.OleDbDataAdapter()
    End Function

End Class
