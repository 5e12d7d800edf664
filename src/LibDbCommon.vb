Imports System
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports LibConfigCommon

''' <summary>
''' Holds two kinds of helpers: instance methods that run SQL on a connection and transaction the
''' caller supplies and leave them open, and Shared factory methods that build commands,
''' connections, adapters and parameters from DataProvider and a connection string. Stored-procedure
''' helpers use the SqlClient connection from AppConfig.DbSqlConnection, and the MAX helpers without
''' a connection argument use AppConfig.ConnectString.
''' </summary>
Public Class LibDBCommon

    ''' <summary>
    ''' Builds "Select Max(column) From table" and appends " Where " plus the filter when one is
    ''' given. For example, table Orders, column Id and filter "CustId=5" give "Select Max(Id) From
    ''' Orders Where CustId=5". The command comes from CreateCommand(SQL, ConnectString), so its
    ''' connection is already open. The method disposes it before returning.
    ''' </summary>
    Public Function GetMaxColumnValueFromDataTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilterName As String) As Double
        Dim Result As Double
        Dim cmd As IDbCommand
        ' In VB a Nothing string compares equal to "", so a Nothing filter also yields a query
        ' with no Where clause.
        If StrFilterName <> "" Then
            cmd = CreateCommand("Select Max(" + StrColumnName + ") From " & StrTableName & " Where " & StrFilterName, AppConfig.ConnectString)
        Else
            cmd = CreateCommand("Select Max(" + StrColumnName + ") From " & StrTableName, AppConfig.ConnectString)
        End If
        Try
            ' MAX over zero matching rows returns DBNull, not an exception.
            Dim output As Object = cmd.ExecuteScalar()
            ' Maps the no-rows case to 0, so callers cannot tell "no rows" apart from a real
            ' maximum of 0.
            If Equals(output, DBNull.Value) Then
                Result = 0
            Else
                ' The result object is converted implicitly to Double. A column whose MAX is not
                ' numeric, such as text that does not parse, raises a cast exception here.
                Result = cmd.ExecuteScalar()
            End If
        Finally
            ' The connection was opened inside CreateCommand, so this method owns it. It is
            ' disposed in Finally so that a failing query still releases it.
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Works the same way as the provider-neutral version but always uses OleDb classes. The
    ''' command comes from CreateCommandOleDb(SQL, ConnectString), which returns it with an open
    ''' connection that is disposed in Finally.
    ''' </summary>
    Public Function GetMaxColumnValueFromDataTableOleDb(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilterName As String) As Double
        Dim Result As Double
        Dim cmd As OleDbCommand
        If StrFilterName <> "" Then
            cmd = CreateCommandOleDb("Select Max(" + StrColumnName + ") From " & StrTableName & " Where " & StrFilterName, AppConfig.ConnectString)
        Else
            cmd = CreateCommandOleDb("Select Max(" + StrColumnName + ") From " & StrTableName, AppConfig.ConnectString)
        End If
        Try
            Dim output As Object = cmd.ExecuteScalar()
            If Equals(output, DBNull.Value) Then
                Result = 0
            Else
                Result = cmd.ExecuteScalar()
            End If
        Finally
            cmd.Connection.Dispose()
            cmd.Dispose()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Runs MAX inside the caller's unit of work. DBConn must already be open, and nothing here
    ''' opens, closes or commits it. DBTrans and DBConn are passed ByRef but never reassigned. No
    ''' rows, or all-null values, give 0.
    ''' </summary>
    Public Function GetMaxColumnValueFromDBTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilterName As String, ByRef DBTrans As OleDbTransaction, ByRef DBConn As OleDbConnection) As Double
        Dim Result As Double
        Dim cmd As OleDbCommand
        If StrFilterName <> "" Then
            cmd = New OleDbCommand("Select Max(" + StrColumnName + ") From " & StrTableName & " Where " & StrFilterName, DBConn)
        Else
            cmd = New OleDbCommand("Select Max(" + StrColumnName + ") From " & StrTableName, DBConn)
        End If
        ' OleDb refuses to run a command on a connection with a pending local transaction unless
        ' the command carries that transaction. Pass Nothing only when no transaction is active on
        ' DBConn.
        cmd.Transaction = DBTrans

        Dim output As Object = cmd.ExecuteScalar()
        If Equals(output, DBNull.Value) Then
            Result = 0
        Else
            Result = cmd.ExecuteScalar()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Same as the MAX variant above but with MIN, on the caller's open OleDb connection and
    ''' transaction. An empty match also returns 0, which is indistinguishable from a real minimum
    ''' of 0.
    ''' </summary>
    Public Function GetMinColumnValueFromDBTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilterName As String, ByRef DBTrans As OleDbTransaction, ByRef DBConn As OleDbConnection) As Double
        Dim Result As Double
        Dim cmd As OleDbCommand
        If StrFilterName <> "" Then
            cmd = New OleDbCommand("Select Min(" + StrColumnName + ") From " & StrTableName & " Where " & StrFilterName, DBConn)
        Else
            cmd = New OleDbCommand("Select Min(" + StrColumnName + ") From " & StrTableName, DBConn)
        End If
        cmd.Transaction = DBTrans

        Dim output As Object = cmd.ExecuteScalar()
        If Equals(output, DBNull.Value) Then
            Result = 0
        Else
            Result = cmd.ExecuteScalar()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' ODBC counterpart of the transactional MAX helper. StrFilerName, when not empty, is appended
    ''' after " WHERE ". DBConn must be open, and DBTrans must be the transaction active on it, if
    ''' any.
    ''' </summary>
    Public Function GetMaxColumnValueFromODBCDBTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilerName As String, ByRef DBTrans As OdbcTransaction, ByRef DBConn As OdbcConnection) As Double
        Dim Result As Double
        Dim cmd As OdbcCommand
        If StrFilerName <> "" Then
            cmd = New OdbcCommand("Select Max(" + StrColumnName + ") From " & StrTableName & " WHERE " & StrFilerName, DBConn)
        Else
            cmd = New OdbcCommand("Select Max(" + StrColumnName + ") From " & StrTableName, DBConn)
        End If
        ' As with OleDb, an ODBC command on a connection in a local transaction must be given that
        ' transaction or execution fails.
        cmd.Transaction = DBTrans

        Dim output As Object = cmd.ExecuteScalar()
        If Equals(output, DBNull.Value) Then
            Result = 0
        Else
            Result = cmd.ExecuteScalar()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Functionally matches GetMaxColumnValueFromDBTable: it builds MAX on the caller's open OleDb
    ''' connection, enlisted in DBTrans, and returns 0 for DBNull.
    ''' </summary>
    Public Function GetMaxColumnValueFromOleDbDBTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilerName As String, ByRef DBTrans As OleDbTransaction, ByRef DBConn As OleDbConnection) As Double
        Dim Result As Double
        Dim cmd As OleDbCommand
        If StrFilerName <> "" Then
            cmd = New OleDbCommand("Select Max(" + StrColumnName + ") From " & StrTableName & " WHERE " & StrFilerName, DBConn)
        Else
            cmd = New OleDbCommand("Select Max(" + StrColumnName + ") From " & StrTableName, DBConn)
        End If
        cmd.Transaction = DBTrans

        Dim output As Object = cmd.ExecuteScalar()
        If Equals(output, DBNull.Value) Then
            Result = 0
        Else
            Result = cmd.ExecuteScalar()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' ODBC MIN on the caller's open connection and transaction. DBNull, which occurs when no rows
    ''' match or all values are null, becomes 0.
    ''' </summary>
    Public Function GetMinColumnValueFromODBCDBTable(ByVal StrTableName As String, ByVal StrColumnName As String, ByVal StrFilerName As String, ByRef DBTrans As OdbcTransaction, ByRef DBConn As OdbcConnection) As Double
        Dim Result As Double
        Dim cmd As OdbcCommand
        If StrFilerName <> "" Then
            cmd = New OdbcCommand("Select Min(" + StrColumnName + ") From " & StrTableName & " WHERE " & StrFilerName, DBConn)
        Else
            cmd = New OdbcCommand("Select Min(" + StrColumnName + ") From " & StrTableName, DBConn)
        End If
        cmd.Transaction = DBTrans

        Dim output As Object = cmd.ExecuteScalar()
        If Equals(output, DBNull.Value) Then
            Result = 0
        Else
            Result = cmd.ExecuteScalar()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Fills a new DataTable named StrTableName from SQLString. This overload opens DBConn itself
    ''' and closes it in Finally, so DBConn must be closed on entry; opening an already open
    ''' connection throws. The table's columns come from the result schema that Fill reads.
    ''' </summary>
    Public Function GenerateDataTableFromSQL(ByVal StrTableName As String, ByVal SQLString As String, ByRef DBConn As OleDbConnection) As DataTable
        Dim NewTable As New DataTable(StrTableName)
        Dim DBAdapter As OleDbDataAdapter
        Dim DBCmd As OleDbCommand
        DBConn.Open()
        Try
            DBCmd = New OleDbCommand(SQLString, DBConn)
            DBAdapter = New OleDbDataAdapter(DBCmd)
            DBAdapter.Fill(NewTable)
            DBAdapter = Nothing
            DBCmd = Nothing
        Finally
            ' Closing in Finally returns the connection to the closed state even when Fill throws,
            ' so the caller's connection object can be reused.
            DBConn.Close()
        End Try
        Return NewTable
    End Function

    ''' <summary>
    ''' Transactional overload: it neither opens nor closes DBConn. Fill leaves a connection in the
    ''' state it found it, but an active transaction already implies an open connection, so the
    ''' caller keeps full control of both.
    ''' </summary>
    Public Function GenerateDataTableFromSQL(ByVal StrTableName As String, ByVal SQLString As String, ByRef DBTrans As OleDbTransaction, ByRef DBConn As OleDbConnection) As DataTable
        Dim NewTable As New DataTable(StrTableName)
        Dim DBAdapter As OleDbDataAdapter
        Dim DBCmd As OleDbCommand
        DBCmd = New OleDbCommand(SQLString, DBConn)
        ' The command must carry DBTrans when DBConn has a pending transaction, otherwise the
        ' OleDb provider rejects it.
        DBCmd.Transaction = DBTrans
        DBAdapter = New OleDbDataAdapter(DBCmd)
        DBAdapter.Fill(NewTable)
        DBAdapter = Nothing
        DBCmd = Nothing

        Return NewTable
    End Function

    ''' <summary>
    ''' Turns user text into a SQL literal for string-built statements. Blank or whitespace-only
    ''' text becomes the keyword Null. Text for a String column is single-quoted with embedded
    ''' quotes doubled, so O'Brien becomes 'O''Brien'. Any other type is returned verbatim, so
    ''' numbers must already be in SQL literal form. A Nothing argument throws at Trim.
    ''' </summary>
    Public Function ParseToSQLValue(ByVal vStrText As String, ByVal ColumnType As System.Type) As String
        Dim Result As String
        If vStrText.Trim = "" Then
            Result = "Null"
        Else
            ' Type.GetType("System.String") resolves to the same Type object as GetType(String),
            ' so Equals is a reference match on that type.
            If Equals(ColumnType, System.Type.GetType("System.String")) Then
                Result = "'" + vStrText.Replace("'", "''") + "'"
            Else
                Result = vStrText
            End If
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Inverse direction for display. DBNull becomes "", and any other value uses its ToString. A
    ''' Nothing argument does not equal DBNull and so reaches ToString.
    ''' </summary>
    Public Function ParseSQLValueToTextValue(ByVal vSQLValue As Object) As String
        Dim Result As String
        If Equals(vSQLValue, DBNull.Value) Then
            Result = ""
        Else
            Result = vSQLValue.ToString
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Runs a non-query on the caller's open connection inside DBTrans and returns the affected row
    ''' count. Assigning the function name in Finally sets the return value, but when
    ''' ExecuteNonQuery throws, the rethrow propagates and no value reaches the caller.
    ''' </summary>
    Public Function ExecuteSQLQuery(ByVal StrSQL As String, ByRef DBTrans As OleDbTransaction, ByRef DBConn As OleDbConnection) As Integer
        Dim command As New OleDbCommand(StrSQL, DBConn)
        command.Transaction = DBTrans
        Dim iResult As Integer
        Try
            iResult = command.ExecuteNonQuery()
        Catch
            Throw
        Finally
            ExecuteSQLQuery = iResult
        End Try
    End Function

    ''' <summary>
    ''' Same as the transactional overload but without a transaction. DBConn must be open and must
    ''' not have a pending local transaction, or OleDb refuses to execute.
    ''' </summary>
    Public Function ExecuteSQLQuery(ByVal StrSQL As String, ByRef DBConn As OleDbConnection) As Integer
        Dim command As New OleDbCommand(StrSQL, DBConn)
        Dim iResult As Integer
        Try
            iResult = command.ExecuteNonQuery()
        Catch
            Throw
        Finally
            ExecuteSQLQuery = iResult
        End Try
    End Function

    ''' <summary>
    ''' Loads a ComboBox from DataSource rows chosen by FilterExpression and ordered by Sort; an
    ''' empty filter selects all rows. CollIdentifier is filled in step with Items, so Items(i) and
    ''' CollIdentifier(i) describe the same row and SelectedIndex can be used to look up the id.
    ''' </summary>
    Public Sub FillComboWithCollections(ByRef CBox As ComboBox, ByRef CollIdentifier As List(Of Integer), ByRef DataSource As DataTable, ByVal FilterExpression As String, ByVal Sort As String, ByVal IdentifierMember As String, ByVal DisplayMember As String)
        Dim Drw() As DataRow = DataSource.Select(FilterExpression, Sort)
        ' Both lists are cleared together so the parallel indexes stay aligned. ResetText also
        ' clears any text the user typed.
        CollIdentifier.Clear()
        CBox.Items.Clear()
        CBox.ResetText()
        For Each dwRow As DataRow In Drw
            ' Display text is trimmed; the identifier value is converted implicitly to Integer as
            ' it is added, so IdentifierMember must hold integer-convertible values.
            CBox.Items.Add(Trim(dwRow(DisplayMember)))
            CollIdentifier.Add(dwRow(IdentifierMember))
        Next
    End Sub

    ''' <summary>
    ''' Overload for a grid combo column: it keeps the same parallel-list rule but adds display
    ''' values untrimmed. A column has no text to reset.
    ''' </summary>
    Public Sub FillComboWithCollections(ByRef CBox As DataGridViewComboBoxColumn, ByRef CollIdentifier As List(Of Integer), ByRef DataSource As DataTable, ByVal FilterExpression As String, ByVal Sort As String, ByVal IdentifierMember As String, ByVal DisplayMember As String)
        Dim Drw() As DataRow = DataSource.Select(FilterExpression, Sort)
        CollIdentifier.Clear()
        CBox.Items.Clear()
        For Each dwRow As DataRow In Drw
            CBox.Items.Add(dwRow(DisplayMember))
            CollIdentifier.Add(dwRow(IdentifierMember))
        Next
    End Sub

    ''' <summary>
    ''' Sorts by DisplayMember itself, so items appear in display order. No identifier list is kept,
    ''' so only the displayed values are known afterwards.
    ''' </summary>
    Public Sub FillCombo(ByRef CBox As DataGridViewComboBoxColumn, ByRef DataSource As DataTable, ByVal FilterExpression As String, ByVal DisplayMember As String)
        Dim Drw() As DataRow = DataSource.Select(FilterExpression, DisplayMember)
        CBox.Items.Clear()
        For Each dwRow As DataRow In Drw
            CBox.Items.Add(dwRow(DisplayMember))
        Next
    End Sub

    ''' <summary>
    ''' Rows whose display value is DBNull are skipped. Because no parallel id list exists here,
    ''' skipping does not break any index mapping.
    ''' </summary>
    Public Sub FillCombo(ByRef CBox As ComboBox, ByRef DataSource As DataTable, ByVal FilterExpression As String, ByVal DisplayMember As String, ByVal Sort As String)
        Dim Drw() As DataRow = DataSource.Select(FilterExpression, Sort)
        CBox.Items.Clear()
        For Each dwRow As DataRow In Drw
            If Not dwRow(DisplayMember).Equals(DBNull.Value) Then
                CBox.Items.Add(dwRow(DisplayMember))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a new IDbConnection with its ConnectionString defined
    ''' </summary>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>A new IDbConnection Instance</returns>
    Public Shared Function CreateConnection( _
     ByVal ConnectString As String) As IDbConnection

        ' Call DataProvider Function
        Dim cn As IDbConnection = DataProvider.CreateConnection()


        ' The connection comes back unopened. Callers such as CreateCommand with OpenConnection
        ' True open it.
        cn.ConnectionString = ConnectString

        ' Done. Return cn
        Return cn

    End Function

    ''' <summary>
    ''' Creates a new OdbcConnection with its ConnectionString defined
    ''' </summary>
    ''' <param name="ConnectString">Connection String to the ODBC source</param>
    ''' <returns>A new OdbcConnection Instance</returns>
    Public Shared Function CreateConnectionODBC( _
     ByVal ConnectString As String) As OdbcConnection

        ' Call DataProvider Function
        Dim cn As OdbcConnection = DataProvider.CreateConnectionODBC()


        ' The connection is returned closed. Opening and disposing it is left to the caller or to
        ' CreateCommandODBC.
        cn.ConnectionString = ConnectString

        ' Done. Return cn
        Return cn

    End Function
    ''' <summary>
    ''' OleDb counterpart: the connection from DataProvider gets ConnectString and is returned
    ''' closed.
    ''' </summary>
    Public Shared Function CreateConnectionOleDb( _
     ByVal ConnectString As String) As OleDbConnection

        ' Call DataProvider Function
        Dim cn As OleDbConnection = DataProvider.CreateConnectionOleDB()


        cn.ConnectionString = ConnectString

        ' Done. Return cn
        Return cn

    End Function
    ''' <summary>
    ''' Creates a new IDbCommand with CommandText defined
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <returns>A new IDbCommand Instance</returns>
    Public Shared Function CreateCommand(ByVal SQL As String) As IDbCommand
        ' Call DataProvider Function
        Dim cm As IDbCommand = DataProvider.CreateCommand()

        ' Set the SQL Statment
        cm.CommandText = SQL

        ' Done. Return cm
        Return cm

    End Function
    ''' <summary>
    ''' Returns an ODBC command with CommandText set and no connection. CreateCommandODBC(SQL,
    ''' ConnectString, OpenConnection) attaches one.
    ''' </summary>
    Public Shared Function CreateCommandODBC(ByVal SQL As String) As OdbcCommand
        ' Call DataProvider Function
        Dim cm As OdbcCommand = DataProvider.CreateCommandODBC()

        ' Set the SQL Statment
        cm.CommandText = SQL

        ' Done. Return cm
        Return cm

    End Function

    ''' <summary>
    ''' Returns an OleDb command with no connection attached, for the same two-step construction as
    ''' the other providers.
    ''' </summary>
    Public Shared Function CreateCommandOleDb(ByVal SQL As String) As OleDbCommand
        ' Call DataProvider Function
        Dim cm As OleDbCommand = DataProvider.CreateCommandOleDb()

        ' Set the SQL Statment
        cm.CommandText = SQL

        ' Done. Return cm
        Return cm

    End Function

    ''' <summary>
    ''' Creates a new IDbCommand with CommandText defined
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>A new IDbCommand Instance</returns>
    Public Shared Function CreateCommand( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As IDbCommand
        ' Defaults OpenConnection to True, so the caller receives an open connection and must
        ' close or dispose it. ExecuteScalar and GetDataReader in this class do that.
        Return CreateCommand(SQL, ConnectString, True)
    End Function
    Public Shared Function CreateCommandODBC( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As OdbcCommand
        ' ODBC form. The returned command's connection is open, and cleanup is the caller's job.
        Return CreateCommandODBC(SQL, ConnectString, True)
    End Function

    Public Shared Function CreateCommandOleDb( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As OleDbCommand
        ' OleDb form. It opens the connection, so the caller must dispose cm.Connection, as
        ' GetMaxColumnValueFromDataTableOleDb does.
        Return CreateCommandOleDb(SQL, ConnectString, True)
    End Function
    ''' <summary>
    ''' Creates a new IDbCommand with CommandText defined
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>A new IDbCommand Instance</returns>
    Public Shared Function CreateCommand( _
     ByVal SQL As String, _
     ByVal ConnectString As String, _
     ByVal OpenConnection As Boolean) As IDbCommand

        ' Each call creates a new connection for the command, so commands built here never share a
        ' connection or a transaction.
        Dim cm As IDbCommand
        cm = CreateCommand(SQL)

        ' Create a Connection instance
        cm.Connection = CreateConnection(ConnectString)

        ' Open the Connection ?
        If OpenConnection Then
            ' When Open fails, the exception propagates with the new command and connection
            ' already created.
            cm.Connection.Open()
        End If

        ' Done. Return cm
        Return cm

    End Function
    Public Shared Function CreateCommandODBC( _
     ByVal SQL As String, _
     ByVal ConnectString As String, _
     ByVal OpenConnection As Boolean) As OdbcCommand

        ' Same sequence as the provider-neutral overload: command first, then a new ODBC
        ' connection, then an optional Open.
        Dim cm As OdbcCommand
        cm = CreateCommandODBC(SQL)

        ' Create a Connection instance
        cm.Connection = CreateConnectionODBC(ConnectString)
        ' Open the Connection ?
        If OpenConnection Then
            cm.Connection.Open()
        End If

        ' Done. Return cm
        Return cm

    End Function

    Public Shared Function CreateCommandOleDb( _
     ByVal SQL As String, _
     ByVal ConnectString As String, _
     ByVal OpenConnection As Boolean) As OleDbCommand

        ' Same sequence for OleDb. Pass False when a DataAdapter will run the command, since Fill
        ' opens and closes a closed connection on its own.
        Dim cm As OleDbCommand
        cm = CreateCommandOleDb(SQL)

        ' Create a Connection instance
        cm.Connection = CreateConnectionOleDb(ConnectString)

        ' Open the Connection ?
        If OpenConnection Then
            cm.Connection.Open()
        End If

        ' Done. Return cm
        Return cm

    End Function
    ''' <summary>
    ''' Create a new parameter
    ''' </summary>
    ''' <param name="ParameterName">Name of the Parameter (e.g: Id or EmployeeName)</param>
    ''' <returns>A new IDataParameter Instance</returns>
    Public Shared Function CreateParameter( _
     ByVal ParameterName As String) As IDataParameter
        ' The parameter object comes from DataProvider, so it matches the provider DataProvider
        ' uses for commands. Only the name is set; type and value keep their defaults.
        Dim Param As System.Data.IDataParameter

        ' Create a dataParameter
        Param = DataProvider.CreateParameter()

        ' Set the name of this parameter
        Param.ParameterName = ParameterName

        ' Done. Return param
        Return Param
    End Function

    ''' <summary>
    ''' Create a new parameter
    ''' </summary>
    ''' <param name="ParameterName">Name of the Parameter (e.g: Id or EmployeeName)</param>
    ''' <param name="DataType">DbType of the Parameter</param>
    ''' <returns>A new IDataParameter Instance</returns>
    Public Shared Function CreateParameter( _
     ByVal ParameterName As String, _
     ByVal DataType As DbType) As IDataParameter
        ' Sets DbType before the name. The parameter is not attached to any command; the caller
        ' adds it to a command's Parameters collection.
        Dim Param As System.Data.IDataParameter

        ' Create a dataParameter
        Param = DataProvider.CreateParameter()

        ' Set the DbType of this parameter
        Param.DbType = DataType

        ' Set the name of this parameter
        Param.ParameterName = ParameterName

        ' Done. Return param
        Return Param
    End Function

    ''' <summary>
    ''' Create a new parameter and sets its value
    ''' </summary>
    ''' <param name="ParameterName">Name of the Parameter (e.g: Id or EmployeeName)</param>
    ''' <param name="DataType">DbType of the Parameter</param>
    ''' <param name="Value">Parameter value</param>
    ''' <returns>A new IDataParameter Instance</returns>
    Public Shared Function CreateParameter( _
     ByVal ParameterName As String, _
     ByVal DataType As DbType, _
     ByVal Value As Object) As IDataParameter

        ' A single-call way to build a named, typed, valued parameter. Pass DBNull.Value, not
        ' Nothing, for a database null when the provider requires it.
        Dim Param As System.Data.IDataParameter

        ' Create a dataParameter
        Param = DataProvider.CreateParameter()

        ' Set the DbType of this parameter
        Param.DbType = DataType

        ' Set the value of Parameter
        Param.Value = Value

        ' Set the name of this parameter
        Param.ParameterName = ParameterName

        ' Done. Return param
        Return Param
    End Function

    ''' <summary>
    ''' Creates a new adapter and configures the SelectCommand.
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>A new IDbDataAdapter Instance</returns>
    Public Shared Function CreateDataAdapter( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As System.Data.IDbDataAdapter

        ' The select command is created with OpenConnection False. Fill opens the connection for
        ' the duration of the fill and closes it again, so no connection stays open after
        ' GetDataSet.
        Dim Adapter As System.Data.IDbDataAdapter
        ' Create a DataAdapter
        Adapter = DataProvider.CreateDataAdapter()

        ' Set the SelectCommand
        Adapter.SelectCommand = CreateCommand(SQL, ConnectString, False)


        ' Done, return the adapter
        Return Adapter
    End Function
    Public Shared Function CreateDataAdapterODBC( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As OdbcDataAdapter

        ' The adapter is held through the IDbDataAdapter interface and converted to
        ' OdbcDataAdapter on return. This succeeds only while DataProvider.CreateDataAdapterODBC
        ' returns an OdbcDataAdapter.
        Dim Adapter As System.Data.IDbDataAdapter
        ' Create a DataAdapter
        Adapter = DataProvider.CreateDataAdapterODBC()

        ' Set the SelectCommand
        Adapter.SelectCommand = CreateCommandODBC(SQL, ConnectString, False)


        ' Done, return the adapter
        Return Adapter
    End Function

    Public Shared Function CreateDataAdapterOleDb( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As OleDbDataAdapter

        ' OleDb adapter whose SelectCommand has its own closed connection; the adapter opens and
        ' closes it during Fill.
        Dim Adapter As OleDbDataAdapter
        ' Create a DataAdapter
        Adapter = DataProvider.CreateDataAdapterOleDb()

        ' Set the SelectCommand
        Adapter.SelectCommand = CreateCommandOleDb(SQL, ConnectString, False)


        ' Done, return the adapter
        Return Adapter
    End Function
    ''' <summary>
    ''' Returns a DataSet based on the SQL (Sql Statment to execute. Parameters start with @) 
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>DataSet</returns>
    Public Shared Function GetDataSet( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataSet

        ' Each result set of SQL becomes one table. Fill names them Table, Table1 and so on in
        ' order.
        Dim ds As New DataSet
        Dim da As System.Data.IDbDataAdapter

        ' Create a dataAdatper
        da = CreateDataAdapter(SQL, ConnectString)

        ' The adapter's connection starts closed, so Fill opens it and closes it again before
        ' returning.
        da.Fill(ds)

        Return ds
    End Function
    Public Shared Function GetDataSetODBC( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataSet

        ' ODBC path: the adapter from CreateDataAdapterODBC fills the DataSet, and the connection
        ' is again opened and closed by Fill.
        Dim ds As New DataSet
        Dim da As OdbcDataAdapter

        ' Create a dataAdatper
        da = CreateDataAdapterODBC(SQL, ConnectString)

        da.Fill(ds)

        Return ds
    End Function

    Public Shared Function GetDataSetOleDb( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataSet

        ' OleDb path with the same connection handling as GetDataSet.
        Dim ds As New DataSet
        Dim da As OleDbDataAdapter

        ' Create a dataAdatper
        da = CreateDataAdapterOleDb(SQL, ConnectString)

        da.Fill(ds)

        Return ds
    End Function
    ''' <summary>
    ''' Returns a Table based on SQL (Sql Statment to execute. Parameters start with @) or null if the query returns no table 
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>DataTable</returns>
    Public Shared Function GetDataTable( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataTable


        ' Only the first result set is returned; any further tables Fill created are dropped.
        ' Nothing comes back when SQL produced no result set, such as a plain UPDATE, so callers
        ' must check for Nothing.
        Dim dt As DataTable = Nothing
        Dim ds As DataSet
        ds = GetDataSet(SQL, ConnectString)
        If ds.Tables.Count > 0 Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    Public Shared Function GetDataTableODBC( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataTable


        ' ODBC version: it returns the first table or Nothing.
        Dim dt As DataTable = Nothing
        Dim ds As DataSet
        ds = GetDataSetODBC(SQL, ConnectString)
        If ds.Tables.Count > 0 Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function

    Public Shared Function GetDataTableOleDb( _
    ByVal SQL As String, _
    ByVal ConnectString As String) As DataTable


        ' OleDb version: it returns the first table or Nothing.
        Dim dt As DataTable = Nothing
        Dim ds As DataSet
        ds = GetDataSetOleDb(SQL, ConnectString)
        If ds.Tables.Count > 0 Then
            dt = ds.Tables(0)
        End If
        Return dt
    End Function
    ''' <summary>
    ''' Executes a Sql Command and returns a DataReader
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>A new IDataReader Instance</returns>
    Public Shared Function GetDataReader( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As IDataReader

        ' On success the connection stays open after return. CommandBehavior.CloseConnection ties
        ' it to the reader, so the caller must close or dispose the reader to release the
        ' connection.
        Dim cmd As IDbCommand = Nothing
        Try
            cmd = CreateCommand(SQL, ConnectString)
            Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
        Catch
            ' The catch cleans up only on failure: when Open or ExecuteReader throws, the
            ' connection and command are released before rethrowing, because no reader exists to
            ' close them later.
            If cmd IsNot Nothing Then
                If cmd.Connection.State <> ConnectionState.Closed Then
                    cmd.Connection.Close()
                    cmd.Connection.Dispose()
                End If
                cmd.Dispose()
            End If
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns the value of the first field of the first record
    ''' </summary>
    ''' <param name="SQL">Sql Statment to execute. Parameters start with @</param>
    ''' <param name="ConnectString">Connection String to SQL Server</param>
    ''' <returns>The first field of the first row (returns an object type)</returns>
    Public Shared Function ExecuteScalar( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As Object

        ' CreateCommand opens a new connection. Finally closes and disposes it and the command,
        ' whether the query succeeds or throws. The value is Nothing when the query returns no
        ' rows and DBNull when the first field is null.
        Dim cmd As IDbCommand = Nothing
        Dim Value As Object = Nothing
        Try
            cmd = CreateCommand(SQL, ConnectString)
            Value = cmd.ExecuteScalar
        Catch
            Throw
        Finally
            If cmd IsNot Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
        Return Value
    End Function
    Public Shared Function ExecuteScalarODBC( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As Object

        ' ODBC form with the same open, execute and dispose cycle and the same Nothing or DBNull
        ' results.
        Dim cmd As OdbcCommand = Nothing
        Dim Value As Object = Nothing
        Try
            cmd = CreateCommandODBC(SQL, ConnectString)
            Value = cmd.ExecuteScalar()
        Catch
            Throw
        Finally
            If cmd IsNot Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
        Return Value
    End Function

    Public Shared Function ExecuteScalarOleDb( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As Object

        ' OleDb form with the same open, execute and dispose cycle; the connection never outlives
        ' the call.
        Dim cmd As OleDbCommand = Nothing
        Dim Value As Object = Nothing
        Try
            cmd = CreateCommandOleDb(SQL, ConnectString)
            Value = cmd.ExecuteScalar
        Catch
            Throw
        Finally
            If cmd IsNot Nothing Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
                cmd.Dispose()
            End If
        End Try
        Return Value
    End Function
    ''' <summary>
    ''' Executes a stored procedure and returns the number of rows affected
    ''' </summary>
    Public Function spExecuteScalar( _
      ByVal pStrStoredProcedure As String, _
      ByVal pStrParameters As String) As Object
        ' pStrStoredProcedure is "name,value1,value2,…" and pStrParameters is
        ' "@p1,SqlDbType.X|@p2,SqlDbType.Y". Values bind to declared parameters by position. For
        ' example, "usp_Save,5,abc" with "@Id,SqlDbType.Int|@Name,SqlDbType.VarChar" gives @Id=5
        ' and @Name="abc". Values cannot contain commas, because commas separate them.
        Dim StrProcedureAndValues() As String
        Dim StrParameters() As String
        Dim i As Long
        Dim Cmd As System.Data.SqlClient.SqlCommand = Nothing
        Dim Value As Object = Nothing
        Try
            StrProcedureAndValues = Split(pStrStoredProcedure, ",")
            StrParameters = Split(pStrParameters, "|")
            ' The command uses the SqlClient connection object from AppConfig.DbSqlConnection,
            ' which is closed and disposed in Finally below.
            Cmd = New SqlClient.SqlCommand
            Cmd.Connection = AppConfig.DbSqlConnection
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = StrProcedureAndValues(0)

            'loop to add all parameter type managed by sp
            If pStrParameters = "" Then StrParameters = New String() {}
            For i = 0 To StrParameters.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i), ",")
                ' The type text must exactly match one of these six strings, including the
                ' upper-case XML. Any other text adds no parameter, and assigning its value by
                ' name in the next loop then fails.
                If StrColumnNameParameters(1) = "SqlDbType.BigInt" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.VarChar" Then
                    ' VarChar parameters are declared with size 5000, so longer strings are
                    ' truncated to that length when sent.
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.VarChar, 5000).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Decimal" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Int" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Int).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Text" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Text).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.XML" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Xml).Direction = ParameterDirection.Input
                End If
            Next
            'Loop to add all parameter value managed in sp
            For i = 1 To StrProcedureAndValues.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i - 1), ",")
                Cmd.Parameters(StrColumnNameParameters(0)).Value = StrProcedureAndValues(i)
            Next
            Cmd.Connection.Open()
            ' CommandTimeout is in seconds, so this allows 3000 seconds, or 50 minutes.
            Cmd.CommandTimeout = 3000
            ' The result is the ExecuteNonQuery count. For procedures running with SET NOCOUNT ON,
            ' it is -1.
            Value = Cmd.ExecuteNonQuery()
        Catch
            Throw
        Finally
            ' Finally closes and disposes the connection obtained from AppConfig.DbSqlConnection
            ' even on failure.
            If Cmd.Connection.State = ConnectionState.Open Then
                Cmd.Connection.Close()
            End If
            Cmd.Connection.Dispose()
            Cmd.Dispose()
        End Try
        Return Value
    End Function

    Public Function GetSQLMultiParamCommand( _
      ByVal pStrStoredProcedure As String, _
      ByVal pStrParameters As String) As System.Data.SqlClient.SqlCommand
        Dim StrProcedureAndValues() As String
        Dim StrParameters() As String
        Dim i As Long
        Dim Cmd As System.Data.SqlClient.SqlCommand = Nothing
        Try
            StrProcedureAndValues = Split(pStrStoredProcedure, ",")
            StrParameters = Split(pStrParameters, "|")
            Cmd = New SqlClient.SqlCommand
            Cmd.Connection = AppConfig.DbSqlConnection
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = StrProcedureAndValues(0)

            'loop to add all parameter type managed by sp
            If pStrParameters = "" Then StrParameters = New String() {}
            For i = 0 To StrParameters.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i), ",")
                If StrColumnNameParameters(1) = "SqlDbType.BigInt" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.VarChar" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.VarChar, 5000).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Decimal" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Int" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Int).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Text" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Text).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.XML" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Xml).Direction = ParameterDirection.Input
                End If
            Next
            'Loop to add all parameter value managed in sp
            For i = 1 To StrProcedureAndValues.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i - 1), ",")
                Cmd.Parameters(StrColumnNameParameters(0)).Value = StrProcedureAndValues(i)
            Next
            ' The timeout is set before Open here, but it only affects the ExecuteNonQuery that
            ' follows, so the order makes no difference.
            Cmd.CommandTimeout = 3000
            Cmd.Connection.Open()
            Cmd.ExecuteNonQuery()
        Catch
            Throw
        End Try
        ' No Finally releases the connection. A thrown exception also leaves an already opened
        ' connection open.
        Return Cmd
    End Function

    ''' <summary>
    ''' Same parsing, binding and execution as GetSQLMultiParamCommand. The returned command keeps
    ''' its connection open for the caller to close.
    ''' </summary>
    Public Function spGetSQLCommand( _
      ByVal pStrStoredProcedure As String, _
      ByVal pStrParameters As String) As System.Data.SqlClient.SqlCommand
        Dim StrProcedureAndValues() As String
        Dim StrParameters() As String
        Dim i As Long
        Dim Cmd As System.Data.SqlClient.SqlCommand = Nothing
        Try
            StrProcedureAndValues = Split(pStrStoredProcedure, ",")
            StrParameters = Split(pStrParameters, "|")
            Cmd = New SqlClient.SqlCommand
            Cmd.Connection = AppConfig.DbSqlConnection
            Cmd.CommandType = CommandType.StoredProcedure
            Cmd.CommandText = StrProcedureAndValues(0)

            'loop to add all parameter type managed by sp
            If pStrParameters = "" Then StrParameters = New String() {}
            For i = 0 To StrParameters.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i), ",")
                If StrColumnNameParameters(1) = "SqlDbType.BigInt" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.VarChar" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.VarChar, 5000).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Decimal" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Int" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Int).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.Text" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Text).Direction = ParameterDirection.Input
                ElseIf StrColumnNameParameters(1) = "SqlDbType.XML" Then
                    Cmd.Parameters.Add(StrColumnNameParameters(0), SqlDbType.Xml).Direction = ParameterDirection.Input
                End If
            Next
            'Loop to add all parameter value managed in sp
            For i = 1 To StrProcedureAndValues.Length - 1
                Dim StrColumnNameParameters() As String
                StrColumnNameParameters = Split(StrParameters(i - 1), ",")
                Cmd.Parameters(StrColumnNameParameters(0)).Value = StrProcedureAndValues(i)
            Next
            ' CommandTimeout is 3000 seconds, as in the other multi-parameter helpers.
            Cmd.CommandTimeout = 3000
            Cmd.Connection.Open()
            Cmd.ExecuteNonQuery()
        Catch
            Throw
        End Try
        Return Cmd
    End Function

    Public Function GetSQLCommand( _
      ByVal pStrStoredProcedure As String, _
      ByVal pStrParameter As String) As System.Data.SqlClient.SqlCommand
        Dim StrParameters() As String
        Dim DBSqlCommand As System.Data.SqlClient.SqlCommand
        Dim DBSqlConnection As System.Data.SqlClient.SqlConnection

        StrParameters = Split(pStrParameter, ",")
        DBSqlConnection = LibConfigCommon.AppConfig.DbSqlConnection
        DBSqlCommand = New System.Data.SqlClient.SqlCommand
        DBSqlCommand.Connection = DBSqlConnection

        DBSqlCommand.CommandType = CommandType.StoredProcedure
        DBSqlCommand.CommandText = pStrStoredProcedure
        If pStrParameter <> "" Then
            ' Only BigInt, VarChar, Decimal and Int are recognised here. VarChar is added without
            ' a size, unlike the 5000 used in the multi-parameter helpers.
            If StrParameters(1) = "SqlDbType.BigInt" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.VarChar" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.VarChar).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.Decimal" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.Int" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.Int).Direction = ParameterDirection.Input
            End If

            ' The value is assigned by name after the type branch, so an unrecognised type string
            ' means no parameter exists under that name.
            DBSqlCommand.Parameters(StrParameters(0)).Value = StrParameters(2)
        End If

        DBSqlCommand.Connection.Open()
        ' CommandTimeout is 4000 seconds. The connection stays open after execution and is
        ' returned with the command.
        DBSqlCommand.CommandTimeout = 4000
        DBSqlCommand.ExecuteNonQuery()

        Return DBSqlCommand
    End Function

    ''' <summary>
    ''' Adds one optional input parameter ("name,type,value") and one optional output parameter
    ''' ("name,type"). After ExecuteNonQuery, the output value is read from the returned command's
    ''' Parameters(name).Value. The connection is left open for the caller.
    ''' </summary>
    Public Function GetSQlCommandWithOutParam( _
      ByVal pStrStoredProcedure As String, _
      ByVal pStrParameter As String, _
      ByVal pStrOutParmeter As String) As System.Data.SqlClient.SqlCommand
        Dim StrParameters() As String
        Dim StrOutParameters() As String
        Dim DBSqlCommand As System.Data.SqlClient.SqlCommand
        Dim DBSqlConnection As System.Data.SqlClient.SqlConnection

        StrParameters = Split(pStrParameter, ",")
        ' Split of an empty output spec gives one empty element, but the <> "" check below skips
        ' it before index 1 is read.
        StrOutParameters = Split(pStrOutParmeter, ",")
        DBSqlConnection = LibConfigCommon.AppConfig.DbSqlConnection
        DBSqlCommand = New System.Data.SqlClient.SqlCommand
        DBSqlCommand.Connection = DBSqlConnection

        DBSqlCommand.CommandType = CommandType.StoredProcedure
        DBSqlCommand.CommandText = pStrStoredProcedure
        If pStrParameter <> "" Then
            If StrParameters(1) = "SqlDbType.BigInt" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.VarChar" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.VarChar).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.Decimal" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Input
            ElseIf StrParameters(1) = "SqlDbType.Int" Then
                DBSqlCommand.Parameters.Add(StrParameters(0), SqlDbType.Int).Direction = ParameterDirection.Input
            End If

            DBSqlCommand.Parameters(StrParameters(0)).Value = StrParameters(2)
        End If

        If pStrOutParmeter <> "" Then
            If StrOutParameters(1) = "SqlDbType.BigInt" Then
                DBSqlCommand.Parameters.Add(StrOutParameters(0), SqlDbType.BigInt).Direction = ParameterDirection.Output
            ElseIf StrOutParameters(1) = "SqlDbType.VarChar" Then
                ' A VarChar output is declared with size 50, so longer returned strings are
                ' truncated to 50 characters.
                DBSqlCommand.Parameters.Add(StrOutParameters(0), SqlDbType.VarChar, 50).Direction = ParameterDirection.Output
            ElseIf StrOutParameters(1) = "SqlDbType.Decimal" Then
                DBSqlCommand.Parameters.Add(StrOutParameters(0), SqlDbType.Decimal).Direction = ParameterDirection.Output
            ElseIf StrOutParameters(1) = "SqlDbType.Int" Then
                DBSqlCommand.Parameters.Add(StrOutParameters(0), SqlDbType.Int).Direction = ParameterDirection.Output
            End If
        End If

        ' No CommandTimeout is set here, so SqlCommand's default of 30 seconds applies.
        DBSqlCommand.Connection.Open()
        DBSqlCommand.ExecuteNonQuery()

        Return DBSqlCommand
    End Function

    ''' <summary>
    ''' Executes a SQL sentence and returns # of rows affected (update, delete, insert sentences)
    ''' </summary>
    Public Shared Function ExecuteSQL(ByVal cmd As IDbCommand, ByVal DisposeOfCommand As Boolean) As Integer
        ' IsOk is True only when the connection was already open and the caller asked to keep the
        ' command. In that case the connection is left open for the caller; in every other case
        ' Finally closes and disposes it.
        Dim res As Integer = 0
        Dim IsOk As Boolean = False

        Try
            'opens a new connection if the state is not open
            If cmd.Connection.State <> ConnectionState.Open Then
                ' A closed connection is opened here, so this method owns it and Finally disposes
                ' it.
                cmd.Connection.Open()
            Else
                ' Examples: open connection with DisposeOfCommand False keeps the connection. Open
                ' with True closes and disposes it. A closed connection is always opened, then
                ' closed and disposed.
                IsOk = (DisposeOfCommand = False)
            End If

            res = cmd.ExecuteNonQuery()

        Catch
            Throw
        Finally
            If IsOk = False Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
            End If

            ' The command itself is disposed only on request, independently of what happened to
            ' its connection.
            If DisposeOfCommand Then cmd.Dispose()
        End Try

        Return res
    End Function
    Public Shared Function ExecuteSQLODBC(ByVal cmd As OdbcCommand, ByVal DisposeOfCommand As Boolean) As Integer
        ' ODBC copy of the same rule: an already open connection survives only when
        ' DisposeOfCommand is False.
        Dim res As Integer = 0
        Dim IsOk As Boolean = False

        Try
            'opens a new connection if the state is not open
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            Else
                IsOk = (DisposeOfCommand = False)
            End If

            res = cmd.ExecuteNonQuery()

        Catch
            Throw
        Finally
            If IsOk = False Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
            End If

            If DisposeOfCommand Then cmd.Dispose()
        End Try

        Return res
    End Function
    Public Shared Function ExecuteSQLOleDb(ByVal cmd As OleDbCommand, ByVal DisposeOfCommand As Boolean) As Integer
        ' OleDb copy of the same connection ownership rule as ExecuteSQL.
        Dim res As Integer = 0
        Dim IsOk As Boolean = False

        Try
            'opens a new connection if the state is not open
            If cmd.Connection.State <> ConnectionState.Open Then
                cmd.Connection.Open()
            Else
                IsOk = (DisposeOfCommand = False)
            End If

            res = cmd.ExecuteNonQuery()

        Catch
            Throw
        Finally
            If IsOk = False Then
                If cmd.Connection.State = ConnectionState.Open Then
                    cmd.Connection.Close()
                End If
                cmd.Connection.Dispose()
            End If

            If DisposeOfCommand Then cmd.Dispose()
        End Try

        Return res
    End Function
    ''' <summary>
    ''' Executes a SQL sentence and returns # of rows affected (update, delete, insert sentences)
    ''' </summary>
    Public Shared Function ExecuteSQL(ByVal cmd As IDbCommand) As Integer
        ' With DisposeOfCommand False, the command survives for reuse, and an already open
        ' connection stays open. A connection opened here is still closed and disposed.
        Return ExecuteSQL(cmd, False)
    End Function
    Public Shared Function ExecuteSQLODBC(ByVal cmd As OdbcCommand) As Integer
        ' ODBC form that keeps the command, under the same connection rule.
        Return ExecuteSQLODBC(cmd, False)
    End Function
    Public Shared Function ExecuteSQLOleDb(ByVal cmd As OleDbCommand) As Integer
        ' OleDb form that keeps the command, under the same connection rule.
        Return ExecuteSQLOleDb(cmd, False)
    End Function
    ''' <summary>
    ''' Executes a SQL sentence and returns # of rows affected (update, delete, insert sentences)
    ''' </summary>
    Public Shared Function ExecuteSQL( _
     ByVal SQL As String, _
     ByVal ConnectString As String) As Integer

        ' CreateCommand opens a new connection. Passing True makes ExecuteSQL close and dispose
        ' both that connection and the command, so nothing outlives the call.
        Dim cmd As IDbCommand = CreateCommand(SQL, ConnectString)
        Return ExecuteSQL(cmd, True)
    End Function

    ''' <summary>
    ''' pStrColumns is a semicolon list of names, such as "Id;Name;Qty", which yields three String
    ''' columns. Repeating a name makes Columns.Add throw DuplicateNameException.
    ''' </summary>
    Public Function CreateTable(ByVal pStrColumns As String) As DataTable
        Dim i As Long
        Dim StrArrayOfValues() As String
        Dim Column As DataColumn
        Dim Table As New DataTable

        StrArrayOfValues = Split(pStrColumns, ";")

        For i = 0 To StrArrayOfValues.Length - 1

            Column = New DataColumn
            Column.DataType = System.Type.GetType("System.String")
            Column.ColumnName = StrArrayOfValues(i)
            Table.Columns.Add(Column)
        Next

        Return Table
    End Function

    ''' <summary>
    ''' Each entry is "name|type" separated by semicolons, for example
    ''' "Id|System.Int32;Name|System.String". The type text must be a name Type.GetType resolves, so
    ''' core types need their full namespace-qualified name.
    ''' </summary>
    Public Function CreateTableWithDataType(ByVal pStrColumns As String) As DataTable
        Dim i As Long
        Dim StrArrayOfValues() As String
        Dim Column As DataColumn
        Dim Table As New DataTable
        Dim StrColumnNames() As String

        StrColumnNames = Split(pStrColumns, ";")

        For i = 0 To StrColumnNames.Length - 1
            StrArrayOfValues = Split(StrColumnNames(i), "|")
            Column = New DataColumn
            Column.DataType = System.Type.GetType(StrArrayOfValues(1))
            Column.ColumnName = StrArrayOfValues(0)
            Table.Columns.Add(Column)
        Next

        Return Table
    End Function

    ''' <summary>
    ''' pStrRowData holds values separated by "|", assigned to columns by position. "7|abc" sets
    ''' column 0 to "7" and column 1 to "abc", each converted to the column's DataType. More values
    ''' than columns throws; fewer values leave the remaining columns at their default.
    ''' </summary>
    Public Function AddRowToDataTable(ByVal dtDataTable As DataTable, ByVal pStrRowData As String) As Object
        Dim j As Integer
        Dim drDataRow As DataRow
        Dim StrRowData() As String

        StrRowData = Split(pStrRowData, "|")
        drDataRow = dtDataTable.NewRow()

        For j = 0 To StrRowData.Length - 1
            drDataRow(j) = StrRowData(j)
        Next
        ' The row is attached to dtDataTable itself, and that same table is returned typed as
        ' Object.
        dtDataTable.Rows.Add(drDataRow)

        Return dtDataTable
    End Function
End Class
