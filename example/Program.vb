''' <summary>
''' Does the web service's part: opens the POS database, lists the tables and prints the orders of
''' the table given on the command line.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        ' The POS_CONNECTION_STRING environment variable takes precedence, and the built-in local
        ' connection string is used only when that variable is unset.
        Dim connectionString As String = If(Environment.GetEnvironmentVariable("POS_CONNECTION_STRING"), "Server=localhost;Database=posdb;Uid=pos;Pwd=pos;SslMode=None;")
        ' The first argument picks the table whose orders are printed, and table 1 is the default;
        ' CInt throws when the argument is not a number.
        Dim tableID As Integer = If(args.Length > 0, CInt(args(0)), 1)
        Dim dbUtil As New POSMySQL.POSControl.CDBUtil
        Dim resultText As String = ""
        Using conn As New MySqlConnection(connectionString)
            conn.Open()
            Dim tableList As New List(Of Data_TableDetail)
            Dim allStatus() As TableStatus = {TableStatus.TableFree, TableStatus.TableInUse, TableStatus.TablePaidWaitForClose}
            POSWebManageTransaction.GetTableList(dbUtil, conn, Date.Today, 1, 1, 1, tableList, 0, allStatus, resultText)
            For Each table As Data_TableDetail In tableList
                Console.WriteLine("Table {0} {1}: {2}", table.iTableID, table.TableName, table.TableStatus)
            Next

            Dim trans As Data_TransactionDetail = Nothing, tableInfo As Data_TableDetail = Nothing
            ' A nonzero result means the look-up failed and resultText says why; returning here
            ' still disposes the connection through the Using block.
            If POSWebManageTransaction.GetTransactionDetailFromTableID(dbUtil, conn, Date.Today, 1, 1, 1, tableID, trans, tableInfo, resultText) <> 0 Then
                Console.WriteLine("Table {0}: {1}", tableID, resultText)
                Return
            End If
            Console.WriteLine("Transaction {0}/{1} on {2}:", trans.iTransactionID, trans.iComputerID, tableInfo.TableName)
            For Each order As Data_OrderDetail In trans.OrderList
                ' Each line shows the amount with up to two decimals, then the product name
                ' left-aligned in 20 characters, then amount times unit price, so 2 x 35.50 prints
                ' 71.00.
                Console.WriteLine("  {0,4:0.##} x {1,-20} {2,10:0.00}", order.Amount, order.ProductName, order.Amount * order.PricePerUnit)
            Next
            Console.WriteLine("  Total {0:0.00}", trans.GrandTotal)
        End Using
    End Sub
End Module
