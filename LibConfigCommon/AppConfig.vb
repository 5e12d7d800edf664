''' <summary>
''' Settings of the calling application that LibDBCommon reads.
''' </summary>
Public Class AppConfig

    ''' <summary>
    ''' Connection String to SQL Server, set by the calling application.
    ''' </summary>
    Public Shared Property ConnectString As String

    ''' <summary>
    ''' A new, unopened SqlConnection on ConnectString each time it is read; the caller opens and disposes it.
    ''' </summary>
    Public Shared ReadOnly Property DbSqlConnection As SqlClient.SqlConnection
        Get
            Return New SqlClient.SqlConnection(ConnectString)
        End Get
    End Property

End Class
