<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from an empty test database with one shop (1), computer (1), staff (1), four
''' tables (1 and 2 in zone 1, 3 and 4 in zone 2) and three products (1 Rice 50, 2 Soup 30, 3 a
''' buffet product 200), then seeds its own rows.
''' </summary>
Public MustInherit Class DbTest
    Implements IDisposable

    Protected Shared ReadOnly ConnectionString As String = If(Environment.GetEnvironmentVariable("POS_CONNECTION_STRING"),
        "Server=localhost;Database=posdb_test;Uid=pos;Pwd=pos;SslMode=None;")
    Protected ReadOnly Db As New CDBUtil
    Protected ReadOnly Conn As New MySqlConnection(ConnectionString)
    Protected ReadOnly Today As Date = Date.Today
    Protected ResultText As String = ""

    ''' <summary>
    ''' Every table in the connected schema is truncated before the base rows are seeded, so each
    ''' test sees only those rows plus its own. All tests share one database, and the assembly-level
    ''' setting that disables parallel runs keeps one test's truncation from wiping another's rows
    ''' mid-run.
    ''' </summary>
    Protected Sub New()
        Conn.Open()
        For Each row As DataRow In Db.List("SELECT TABLE_NAME FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE()", Conn).Rows
            Db.sqlExecute("TRUNCATE TABLE " & CStr(row(0)), Conn)
        Next
        ' These inserts give values by position, so each must follow its table's column order;
        ' only TableNo and Products name their columns.
        Exec("INSERT INTO ProgramProperty VALUES (1, 'Front', NULL)")
        Exec("INSERT INTO ShopData VALUES (1, 'Test Shop', 0)")
        ' The 7 seeded here is what the lookup tests read back as the shop VAT.
        Exec("INSERT INTO CompanyProfile VALUES (1, 'Test Shop', 7)")
        Exec("INSERT INTO ComputerName VALUES (1, 'POS1', 1, 0)")
        Exec("INSERT INTO Staffs VALUES (1, 'S1', 'Staff One')")
        Exec("INSERT INTO TableNo (TableID, TableName, ZoneID) VALUES (1, 'T1', 1), (2, 'T2', 1), (3, 'T3', 2), (4, 'T4', 2)")
        Exec("INSERT INTO Products (ProductID, ProductDeptID, ProductCode, ProductName, IsBuffet) VALUES (1, 1, 'P1', 'Rice', 0), (2, 1, 'P2', 'Soup', 0), (3, 1, 'P3', 'Buffet', 1)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Conn.Dispose()
    End Sub

    Protected Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Db.sqlExecute(sql, Conn, values)
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row. It throws if the query returns no rows, because
    ''' Rows(0) does not exist then.
    ''' </summary>
    Protected Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Return Db.List(sql, Conn, values).Rows(0)(0)
    End Function

    ''' <summary>Opens transaction transID on computer 1 at the table.</summary>
    Protected Sub OpenTransaction(ByVal transID As Integer, ByVal tableID As Integer, Optional ByVal status As Integer = 1)
        ' The default status 1 is what the detail test later reads back as TransactionOpen. Shop
        ' and computer are always 1, and the open time is taken from the database clock.
        Exec("INSERT INTO OrderTransactionFront (TransactionID, ComputerID, ShopID, TableID, TransactionStatusID, OpenTime) VALUES (@p0, 1, 1, @p1, @p2, NOW())", transID, tableID, status)
    End Sub

    ''' <summary>Adds a live order (Rice 50 or Soup 30 by product) and returns its ID.</summary>
    Protected Function AddOrder(ByVal transID As Integer, ByVal productID As Integer, ByVal amount As Decimal, Optional ByVal setType As Integer = 0, Optional ByVal processStatus As Integer = 0) As Integer
        ' Product 1 costs 50 and product 2 costs 30; any other ID costs 200, matching the seeded
        ' buffet product. For example, AddOrder(7, 1, 2) stores 2 units at 50.
        Dim price As Decimal = If(productID = 1, 50D, If(productID = 2, 30D, 200D))
        Exec("INSERT INTO OrderDetailFront (TransactionID, ComputerID, ProductID, Amount, PricePerUnit, ProductSetType, OrderTime, ProcessStatus) VALUES (@p0, 1, @p1, @p2, @p3, @p4, NOW(), @p5)",
             transID, productID, amount, price, setType, processStatus)
        ' The new row's ID is taken as the largest OrderDetailID, which holds because tests run
        ' one at a time and IDs grow with each insert.
        Return CInt(Scalar("SELECT MAX(OrderDetailID) FROM OrderDetailFront"))
    End Function

    ''' <summary>
    ''' Loads the transaction as shop 1, computer 1 and staff 1, and fails the test unless the
    ''' result code is 0. The table detail is discarded.
    ''' </summary>
    Protected Function Detail(ByVal transID As Integer) As Data_TransactionDetail
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        Assert.Equal(0, POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, transID, 1, trans, table, ResultText))
        Return trans
    End Function

    ''' <summary>
    ''' The result code is ignored. A table with no open transaction therefore yields 0, because the
    ''' lookup zeroes its outputs on failure.
    ''' </summary>
    Protected Function OpenTransactionOf(ByVal tableID As Integer) As Integer
        Dim transID, comID As Integer
        POSWebManageTransaction.GetOpenTransactionIDComputerIDFromTableID(Db, Conn, 1, tableID, transID, comID, ResultText)
        Return transID
    End Function
End Class
