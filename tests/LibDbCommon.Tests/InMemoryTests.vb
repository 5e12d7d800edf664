''' <summary>
''' In-memory tables, SQL value text and combo boxes: no database.
''' </summary>
Public Class InMemoryTests

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test gets its own LibDBCommon.
    ''' </summary>
    Private ReadOnly Db As New LibDBCommon

    <Fact>
    Public Sub CreateTableMakesStringColumns()
        ' Column names come from a semicolon-separated list, and every column is expected to be
        ' typed String.
        Dim dt As DataTable = Db.CreateTable("Code;Name")
        Assert.Equal({"Code", "Name"}, dt.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.All(dt.Columns.Cast(Of DataColumn), Sub(c) Assert.Equal(GetType(String), c.DataType))
    End Sub

    <Fact>
    Public Sub CreateTableWithDataTypeAndAddRowToDataTable()
        ' Each column is given as name|type with a full .NET type name. AddRowToDataTable then
        ' takes pipe-separated values that are expected to be converted to each column's type, so
        ' "7" becomes Int32 7 and "2.5" becomes Decimal 2.5.
        Dim dt As DataTable = Db.CreateTableWithDataType("Id|System.Int32;Price|System.Decimal;Name|System.String")
        Assert.Equal(GetType(Integer), dt.Columns("Id").DataType)
        Assert.Equal(GetType(Decimal), dt.Columns("Price").DataType)
        Db.AddRowToDataTable(dt, "7|2.5|Pen")
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(7, dt.Rows(0)("Id"))
        Assert.Equal(2.5D, dt.Rows(0)("Price"))
        Assert.Equal("Pen", dt.Rows(0)("Name"))
    End Sub

    <Fact>
    Public Sub ParseToSQLValueQuotesStringsOnly()
        ' Strings are expected to be quoted with inner quotes doubled, numbers to stay unquoted,
        ' and blank text to become Null.
        Assert.Equal("'O''Neil'", Db.ParseToSQLValue("O'Neil", GetType(String)))
        Assert.Equal("12.5", Db.ParseToSQLValue("12.5", GetType(Double)))
        Assert.Equal("Null", Db.ParseToSQLValue("  ", GetType(String)))
    End Sub

    <Fact>
    Public Sub ParseSQLValueToTextValueGivesEmptyForDBNull()
        Assert.Equal("", Db.ParseSQLValueToTextValue(DBNull.Value))
        Assert.Equal("42", Db.ParseSQLValueToTextValue(42))
    End Sub

    ''' <summary>
    ''' The rows hold the cases the combo tests check: padded text, an inactive row and a null name.
    ''' </summary>
    Private Shared Function People() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Id", GetType(Integer))
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Active", GetType(Boolean))
        dt.Rows.Add(1, " Zoe ", True)
        dt.Rows.Add(2, "Adam", True)
        dt.Rows.Add(3, "Bob", False)
        dt.Rows.Add(4, DBNull.Value, True)
        dt.Rows.Add(5, "Carl", True)
        Return dt
    End Function

    <Fact>
    Public Sub FillComboOnComboBoxFiltersSortsAndSkipsDBNull()
        Dim box As New ComboBox
        box.Items.Add("old")
        ' The filter Active = True keeps Ids 5, 4, 2 and 1 in Id DESC order. The null name of row
        ' 4 is skipped, " Zoe " stays untrimmed, and the old item is expected to be cleared.
        Db.FillCombo(box, People(), "Active = True", "Name", "Id DESC")
        Assert.Equal(New Object() {"Carl", "Adam", " Zoe "}, box.Items.Cast(Of Object).ToArray())
    End Sub

    <Fact>
    Public Sub FillComboOnGridColumnSortsByDisplayMember()
        Dim column As New DataGridViewComboBoxColumn
        column.Items.Add("old")
        ' With no sort argument the items are expected in Name order, with the padded " Zoe "
        ' ahead of "Adam".
        Db.FillCombo(column, People(), "Active = True AND Name IS NOT NULL", "Name")
        Assert.Equal(New Object() {" Zoe ", "Adam", "Carl"}, column.Items.Cast(Of Object).ToArray())
    End Sub

    <Fact>
    Public Sub FillComboWithCollectionsOnComboBoxKeepsIdentifiersInItemOrder()
        Dim box As New ComboBox
        Dim ids As New List(Of Integer) From {99}
        ' Here the names come back trimmed and the pre-filled 99 is expected to be cleared. Ids
        ' holds each item's Id at the same position as the item.
        Db.FillComboWithCollections(box, ids, People(), "Active = True AND Name IS NOT NULL", "Name DESC", "Id", "Name")
        Assert.Equal(New Object() {"Carl", "Adam", "Zoe"}, box.Items.Cast(Of Object).ToArray())
        Assert.Equal({5, 2, 1}, ids)
    End Sub

    <Fact>
    Public Sub FillComboWithCollectionsOnGridColumnKeepsIdentifiersInItemOrder()
        Dim column As New DataGridViewComboBoxColumn
        Dim ids As New List(Of Integer) From {99}
        ' The filter has no Active test, so inactive Bob appears, and ordering by Id gives 2, 3,
        ' 5.
        Db.FillComboWithCollections(column, ids, People(), "Id > 1 AND Name IS NOT NULL", "Id", "Id", "Name")
        Assert.Equal(New Object() {"Adam", "Bob", "Carl"}, column.Items.Cast(Of Object).ToArray())
        Assert.Equal({2, 3, 5}, ids)
    End Sub

End Class
