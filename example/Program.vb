''' <summary>
''' A calling program: it points AppConfig at the SQL Server stand-in, then fills and reads a table and
''' calls a stored procedure through LibDBCommon. The SQL is MariaDB's, which the stand-in runs.
''' </summary>
Module Program

    Sub Main()
        LibConfigCommon.AppConfig.ConnectString = "Data Source=127.0.0.1,14330;Initial Catalog=libdbtest;User ID=libdb;Password=libdb"
        Dim connectString As String = LibConfigCommon.AppConfig.ConnectString
        Dim db As New LibDbCommon.LibDBCommon

        ' CREATE OR REPLACE drops any earlier table, so every run starts with an empty table and
        ' Ids restart at 1.
        LibDbCommon.LibDBCommon.ExecuteSQL("CREATE OR REPLACE TABLE Product (Id INT AUTO_INCREMENT PRIMARY KEY, Name VARCHAR(50), Price DECIMAL(10,2))", connectString)
        LibDbCommon.LibDBCommon.ExecuteSQL("CREATE OR REPLACE PROCEDURE AddProduct(IN pName VARCHAR(50), OUT pNewId INT) " &
                               "BEGIN INSERT INTO Product (Name, Price) VALUES (pName, 0); SET pNewId = LAST_INSERT_ID(); END", connectString)

        For Each product As KeyValuePair(Of String, Decimal) In New Dictionary(Of String, Decimal) From {{"Pen", 2.5D}, {"Ink", 7.25D}, {"Paper", 4D}}
            Dim cmd As IDbCommand = LibDbCommon.LibDBCommon.CreateCommand("INSERT INTO Product (Name, Price) VALUES (@Name, @Price)", connectString, False)
            cmd.Parameters.Add(LibDbCommon.LibDBCommon.CreateParameter("@Name", DbType.String, product.Key))
            cmd.Parameters.Add(LibDbCommon.LibDBCommon.CreateParameter("@Price", DbType.Decimal, product.Value))
            ' ExecuteSQL(cmd) returns the number of rows affected, which is 1 for each insert.
            Console.WriteLine("Inserted {0} row(s) for {1}", LibDbCommon.LibDBCommon.ExecuteSQL(cmd), product.Key)
        Next

        For Each row As DataRow In LibDbCommon.LibDBCommon.GetDataTable("SELECT Id, Name, Price FROM Product ORDER BY Id", connectString).Rows
            Console.WriteLine("{0}  {1,-6} {2}", row("Id"), row("Name"), row("Price"))
        Next
        ' This instance method takes no connect string and reads AppConfig instead. The empty
        ' filter covers all rows, so here it gives 7.25.
        Console.WriteLine("Highest price: {0}", db.GetMaxColumnValueFromDataTable("Product", "Price", ""))

        Dim addProduct As SqlClient.SqlCommand = db.GetSQlCommandWithOutParam("AddProduct", "@pName,SqlDbType.VarChar,Stapler", "@pNewId,SqlDbType.Int")
        ' The caller must close the connection itself. The output value can still be read from the
        ' parameter afterwards: here it is 4, since the three inserts used Ids 1 to 3.
        addProduct.Connection.Close()
        Console.WriteLine("AddProduct gave the new product the Id {0}", addProduct.Parameters("@pNewId").Value)
    End Sub

End Module
