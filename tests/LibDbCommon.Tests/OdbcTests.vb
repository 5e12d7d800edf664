''' <summary>
''' The ODBC methods on a SQLite file database through unixODBC and the SQLite3 ODBC driver.
''' </summary>
Public Class OdbcTests
    Implements IDisposable

    Private ReadOnly Db As New LibDBCommon
    ''' <summary>
    ''' Each instance gets a fresh file name. xUnit makes one instance per test, so each test runs
    ''' on its own database, and Dispose deletes the file.
    ''' </summary>
    Private ReadOnly DbFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "libdbcommon-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly ConnectString As String = "Driver=SQLite3;Database=" & DbFile

    Public Sub New()
        ' Every test starts with an empty Item table, created here before the test body runs.
        LibDBCommon.ExecuteSQLODBC(LibDBCommon.CreateCommandODBC("CREATE TABLE Item (Id INTEGER, Name VARCHAR(50), Price DOUBLE)", ConnectString))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.File.Delete(DbFile)
    End Sub

    Private Sub Insert(Id As Integer, Name As String, Price As Double)
        Dim cmd As Odbc.OdbcCommand = LibDBCommon.CreateCommandODBC("INSERT INTO Item (Id, Name, Price) VALUES (?, ?, ?)", ConnectString)
        For Each value As Object In New Object() {Id, Name, Price}
            ' ODBC binds the ? markers by position, so values must be added in the column order of
            ' the INSERT. The parameters carry no names.
            Dim param As IDataParameter = DataProvider.CreateParameterODBC()
            param.Value = value
            cmd.Parameters.Add(param)
        Next
        Dim conn As Odbc.OdbcConnection = cmd.Connection
        ' Passing True is expected to close the command's connection, which the next assertion
        ' checks.
        Assert.Equal(1, LibDBCommon.ExecuteSQLODBC(cmd, True))
        Assert.Equal(ConnectionState.Closed, conn.State)
    End Sub

    <Fact>
    Public Sub ParameterisedInsertThenGetDataSetAndGetDataTable()
        Insert(1, "Pen", 2.5)
        Insert(2, "Ink", 7.25)
        Dim ds As DataSet = LibDBCommon.GetDataSetODBC("SELECT Id, Name, Price FROM Item ORDER BY Id", ConnectString)
        Assert.Equal(1, ds.Tables.Count)
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        Dim dt As DataTable = LibDBCommon.GetDataTableODBC("SELECT Name, Price FROM Item WHERE Id = 2", ConnectString)
        Assert.Equal("Ink", dt.Rows(0)("Name"))
        Assert.Equal(7.25, Convert.ToDouble(dt.Rows(0)("Price")))
    End Sub

    <Fact>
    Public Sub ExecuteScalarODBCReturnsFirstField()
        Insert(1, "Pen", 2.5)
        Insert(2, "Ink", 7.25)
        Assert.Equal(2L, Convert.ToInt64(LibDBCommon.ExecuteScalarODBC("SELECT COUNT(*) FROM Item", ConnectString)))
    End Sub

    <Fact>
    Public Sub MaxAndMinInsideTransaction()
        Insert(3, "Pen", 2.5)
        Insert(8, "Ink", 7.25)
        Insert(5, "Cap", 1.0)
        Dim conn As Odbc.OdbcConnection = LibDBCommon.CreateConnectionODBC(ConnectString)
        conn.Open()
        Dim trans As Odbc.OdbcTransaction = conn.BeginTransaction()
        Try
            ' With Ids 3, 8 and 5 the maximum Id is 8. With Price < 5 only Ids 3 and 5 remain,
            ' giving 5.
            Assert.Equal(8.0, Db.GetMaxColumnValueFromODBCDBTable("Item", "Id", "", trans, conn))
            Assert.Equal(5.0, Db.GetMaxColumnValueFromODBCDBTable("Item", "Id", "Price < 5", trans, conn))
            Assert.Equal(3.0, Db.GetMinColumnValueFromODBCDBTable("Item", "Id", "", trans, conn))
            ' The rows with Id > 3 are Id 8 at 7.25 and Id 5 at 1.0, so the minimum Price is 1.0.
            Assert.Equal(1.0, Db.GetMinColumnValueFromODBCDBTable("Item", "Price", "Id > 3", trans, conn))
            ' A filter that matches no row is expected to give 0, not an error.
            Assert.Equal(0.0, Db.GetMaxColumnValueFromODBCDBTable("Item", "Id", "Id > 100", trans, conn))
            Assert.Equal(0.0, Db.GetMinColumnValueFromODBCDBTable("Item", "Id", "Id > 100", trans, conn))
        Finally
            ' Rolling back and closing in Finally releases the connection even when an assertion
            ' fails. The queries only read, so the rollback changes nothing.
            trans.Rollback()
            conn.Close()
        End Try
    End Sub

End Class
