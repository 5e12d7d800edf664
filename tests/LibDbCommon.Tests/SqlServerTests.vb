''' <summary>
''' Creates the table and MariaDB procedures that the SQL Server tests use, through the stand-in, and
''' points AppConfig at it.
''' </summary>
Public Class SqlServerFixture

    Public Const ConnectString As String = "Data Source=127.0.0.1,14330;Initial Catalog=libdbtest;User ID=libdb;Password=libdb"

    Public Sub New()
        LibConfigCommon.AppConfig.ConnectString = ConnectString
        ' xUnit builds the class fixture once, before the class's tests. The script standin.sql is
        ' read from the test binaries' folder and runs as a single batch.
        LibDBCommon.ExecuteSQL(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "standin.sql")), ConnectString)
    End Sub

End Class

''' <summary>
''' The SQL Server methods, through System.Data.SqlClient and the SQL Server stand-in from stubs/.
''' </summary>
Public Class SqlServerTests
    Implements IClassFixture(Of SqlServerFixture)

    Private Const ConnectString As String = SqlServerFixture.ConnectString
    Private ReadOnly Db As New LibDBCommon

    Public Sub New(fixture As SqlServerFixture)
        ' This runs before every test, since xUnit makes a new instance each time. Each test
        ' therefore sees the same three rows, the third with a null Name and Price.
        LibDBCommon.ExecuteSQL("TRUNCATE TABLE Item; INSERT INTO Item (Id, Name, Price) VALUES (1, 'Pen', 2.50), (2, 'Ink', 7.25), (3, NULL, NULL)", ConnectString)
    End Sub

    Private Function Names() As String
        ' ParseSQLValueToTextValue turns the null name into empty text, so the starting rows give
        ' "Pen,Ink,".
        Return String.Join(",", LibDBCommon.GetDataTable("SELECT Name FROM Item ORDER BY Id", ConnectString).Rows.Cast(Of DataRow).Select(Function(r) Db.ParseSQLValueToTextValue(r(0))))
    End Function

    <Fact>
    Public Sub ExecuteSQLWithConnectStringReturnsRowsAffected()
        ' Only Ids 1 and 2 match Id < 3, so 2 rows are affected.
        Assert.Equal(2, LibDBCommon.ExecuteSQL("UPDATE Item SET Price = 1 WHERE Id < 3", ConnectString))
    End Sub

    <Fact>
    Public Sub ExecuteSQLOnCommandWithCreateParameter()
        Dim cmd As IDbCommand = LibDBCommon.CreateCommand("INSERT INTO Item (Id, Name, Price) VALUES (@Id, @Name, @Price)", ConnectString, False)
        cmd.Parameters.Add(LibDBCommon.CreateParameter("@Id", DbType.Int32, 9))
        cmd.Parameters.Add(LibDBCommon.CreateParameter("@Name", DbType.String, "O'Neil"))
        cmd.Parameters.Add(LibDBCommon.CreateParameter("@Price", DbType.Decimal, 3.75D))
        Assert.Equal(1, LibDBCommon.ExecuteSQL(cmd))
        ' ExecuteSQL(cmd) is expected to close the command's connection once it is done.
        Assert.Equal(ConnectionState.Closed, cmd.Connection.State)
        Assert.Equal(3.75D, LibDBCommon.ExecuteScalar("SELECT Price FROM Item WHERE Name = 'O''Neil'", ConnectString))
    End Sub

    <Fact>
    Public Sub GetDataSetAndGetDataTableReturnTypedRows()
        Dim ds As DataSet = LibDBCommon.GetDataSet("SELECT Id, Name, Price FROM Item ORDER BY Id", ConnectString)
        Dim dt As DataTable = ds.Tables(0)
        Assert.Equal(3, dt.Rows.Count)
        Assert.Equal(7.25D, dt.Rows(1)("Price"))
        Assert.Equal(DBNull.Value, dt.Rows(2)("Name"))
        Assert.Equal("Pen,Ink,", Names())
        Assert.Equal(GetType(Double), LibDBCommon.GetDataTable("SELECT AVG(Id) * 1E0 AS Mean FROM Item", ConnectString).Columns("Mean").DataType)
    End Sub

    <Fact>
    Public Sub GetDataReaderReadsRows()
        Using reader As IDataReader = LibDBCommon.GetDataReader("SELECT Name FROM Item WHERE Price > 5", ConnectString)
            Assert.True(reader.Read())
            Assert.Equal("Ink", reader.GetString(0))
            Assert.False(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub GetDataReaderOnMissingTableThrowsAndClosesItsConnection()
        ' The pool allows only one connection. A connection left open by the failing call would
        ' make the next call wait and fail after 5 seconds, so the later read proves the
        ' connection was released.
        Dim onePool As String = ConnectString & ";Max Pool Size=1;Connect Timeout=5"
        Dim ex As SqlClient.SqlException = Assert.Throws(Of SqlClient.SqlException)(Function() LibDBCommon.GetDataReader("SELECT * FROM Missing", onePool))
        Assert.Contains("Missing", ex.Message)
        Using reader As IDataReader = LibDBCommon.GetDataReader("SELECT COUNT(*) FROM Item", onePool)
            Assert.True(reader.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ExecuteScalarReturnsFirstField()
        Assert.Equal(3L, LibDBCommon.ExecuteScalar("SELECT COUNT(*) FROM Item", ConnectString))
    End Sub

    <Fact>
    Public Sub CreateDataAdapterFillsDataSet()
        Dim adapter As IDbDataAdapter = LibDBCommon.CreateDataAdapter("SELECT Id FROM Item", ConnectString)
        Dim ds As New DataSet
        adapter.Fill(ds)
        Assert.Equal(3, ds.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub GetMaxColumnValueFromDataTableWithAndWithoutFilter()
        ' These calls take no connect string and get their connection from AppConfig, which the
        ' fixture sets.
        Assert.Equal(3.0, Db.GetMaxColumnValueFromDataTable("Item", "Id", ""))
        Assert.Equal(7.25, Db.GetMaxColumnValueFromDataTable("Item", "Price", "Id < 3"))
        ' A filter that matches no row is expected to give 0, not an error.
        Assert.Equal(0.0, Db.GetMaxColumnValueFromDataTable("Item", "Id", "Id > 100"))
    End Sub

    <Fact>
    Public Sub GetMaxColumnValueFromDataTableGivesBackItsConnection()
        ' This uses the same one-connection pool check as above, set through AppConfig because
        ' this method reads its connection from there. Finally restores the setting for the other
        ' tests.
        LibConfigCommon.AppConfig.ConnectString = ConnectString & ";Max Pool Size=1;Connect Timeout=5"
        Try
            Assert.Equal(3.0, Db.GetMaxColumnValueFromDataTable("Item", "Id", ""))
            Assert.Equal(3.0, Db.GetMaxColumnValueFromDataTable("Item", "Id", ""))
        Finally
            LibConfigCommon.AppConfig.ConnectString = ConnectString
        End Try
    End Sub

    <Fact>
    Public Sub SpExecuteScalarReturnsRowsAffected()
        ' The first argument lists the procedure name and then the values. The second lists the
        ' matching name,type pairs separated by |. One inserted row gives 1.
        Assert.Equal(1, Db.spExecuteScalar("AddItem,5,Cap", "@pId,SqlDbType.BigInt|@pName,SqlDbType.VarChar"))
        Assert.Equal("Pen,Ink,,Cap", Names())
        Db.spExecuteScalar("DeleteAll", "")
        Assert.Equal("", Names())
    End Sub

    <Fact>
    Public Sub GetSQLMultiParamCommandRunsProcedure()
        Dim cmd As SqlClient.SqlCommand = Db.GetSQLMultiParamCommand("SetNote,2,<a>b</a>", "@pId,SqlDbType.Int|@pNote,SqlDbType.XML")
        cmd.Connection.Close()
        Assert.Equal("<a>b</a>", LibDBCommon.ExecuteScalar("SELECT Note FROM Item WHERE Id = 2", ConnectString))
        Db.GetSQLMultiParamCommand("DeleteAll", "").Connection.Close()
        Assert.Equal("", Names())
    End Sub

    <Fact>
    Public Sub SpGetSQLCommandRunsProcedure()
        Dim cmd As SqlClient.SqlCommand = Db.spGetSQLCommand("SetPrice,1,9.99,dear", "@pId,SqlDbType.Int|@pPrice,SqlDbType.Decimal|@pNote,SqlDbType.Text")
        cmd.Connection.Close()
        Assert.Equal(9.99, Db.GetMaxColumnValueFromDataTable("Item", "Price", "Note = 'dear'"))
        Db.spGetSQLCommand("DeleteAll", "").Connection.Close()
        Assert.Equal("", Names())
    End Sub

    <Fact>
    Public Sub GetSQLCommandWithOneParameterAndWithNone()
        ' Name, type and value come in one comma list here. Deleting Id 2 leaves Pen and the null
        ' name, shown as "Pen,".
        Db.GetSQLCommand("DeleteItem", "@pId,SqlDbType.BigInt,2").Connection.Close()
        Assert.Equal("Pen,", Names())
        Db.GetSQLCommand("DeleteAll", "").Connection.Close()
        Assert.Equal("", Names())
    End Sub

    <Fact>
    Public Sub GetSQlCommandWithOutParamReadsOutputValue()
        ' The output parameter is given as name,type without a value. Its value is read after the
        ' connection is closed, and 4 comes back as Long, matching BigInt.
        Dim cmd As SqlClient.SqlCommand = Db.GetSQlCommandWithOutParam("AddNamed", "@pName,SqlDbType.VarChar,Cap", "@pNewId,SqlDbType.BigInt")
        cmd.Connection.Close()
        Assert.Equal(4L, cmd.Parameters("@pNewId").Value)
        Assert.Equal("Pen,Ink,,Cap", Names())
    End Sub

End Class
