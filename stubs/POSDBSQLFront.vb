' Stands in for the suite's POSDBSQLFront library: the look-ups that the front program runs on the
' POS database.
Imports POSMySQL.POSControl

Namespace POSDBSQLFront

    Public Class POSUtilSQL

        ''' <summary>The table's name, or "" when the table does not exist.</summary>
        Public Shared Function GetTableName(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal tableID As Integer) As String
            Dim dt As DataTable = dbUtil.List("SELECT TableName FROM TableNo WHERE TableID = @p0", conn, tableID)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return ""
            Return CStr(dt.Rows(0)(0))
        End Function

        Public Shared Function GetPrinter(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal printerID As Integer) As DataTable
            Return dbUtil.List("SELECT * FROM Printers WHERE PrinterID = @p0", conn, printerID)
        End Function

        Public Shared Sub InsertErrorDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal errorText As String)
            dbUtil.sqlExecute("INSERT INTO ErrorLog (ErrorText, LogDateTime) VALUES (@p0, NOW())", conn, errorText)
        End Sub

        Public Shared Function GetServerCurrentDateTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As Date
            Return CDate(dbUtil.List("SELECT NOW()", conn).Rows(0)(0))
        End Function
    End Class

    Public Class POSManageTransaction

        Public Shared Function IsShopCanAddOrderAfterPaidTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal shopID As Integer) As Boolean
            Dim dt As DataTable = dbUtil.List("SELECT CanAddOrderAfterPaid FROM ShopData WHERE ShopID = @p0", conn, shopID)
            Return dt.Rows.Count > 0 AndAlso CInt(dt.Rows(0)(0)) <> 0
        End Function

        ''' <summary>The shop's transaction on the table, or on the table that it is combined into, whose
        ''' status is in the comma list.</summary>
        Public Shared Function GetCurrentTransactionIDComputerID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal tableID As Integer, ByVal statusList As String, ByVal shopID As Integer) As DataTable
            Return dbUtil.List("SELECT o.TransactionID, o.ComputerID FROM OrderTransactionFront o, TableNo t " &
                               "WHERE t.TableID = @p0 AND o.TableID = IF(t.CombineToTableID > 0, t.CombineToTableID, t.TableID) " &
                               "AND FIND_IN_SET(o.TransactionStatusID, REPLACE(@p1, ' ', '')) > 0 AND o.ShopID = @p2 " &
                               "ORDER BY o.OpenTime DESC, o.TransactionID DESC", conn, tableID, statusList, shopID)
        End Function

        ''' <summary>The pairs inside one comma list of ProductIDs that may not be ordered together with
        ''' a product of the other list.</summary>
        Public Shared Function NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal groupOfProductID As String, ByVal forGroupOfProductID As String) As DataTable
            Return dbUtil.List("SELECT p.ProductName, f.ProductName AS ForOrderProductName FROM ProductNotOrderTogether n " &
                               "JOIN Products p ON p.ProductID = n.ProductID JOIN Products f ON f.ProductID = n.NotOrderProductID " &
                               "WHERE FIND_IN_SET(n.ProductID, REPLACE(@p0, ' ', '')) > 0 AND FIND_IN_SET(n.NotOrderProductID, REPLACE(@p1, ' ', '')) > 0",
                               conn, groupOfProductID, forGroupOfProductID)
        End Function

        ''' <summary>The live orders of the transaction that may not be ordered together with a product of
        ''' the comma list.</summary>
        Public Shared Function NotOrderTogether_ListProductCanNotOrderTogetherWithThisProductFromOrderDetailFront(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal transactionID As Integer, ByVal computerID As Integer, ByVal groupOfProductID As String) As DataTable
            Return dbUtil.List("SELECT o.ProductName, p.ProductName AS NotOrderProductName FROM OrderDetailFront d " &
                               "JOIN ProductNotOrderTogether n ON (n.ProductID = d.ProductID OR n.NotOrderProductID = d.ProductID) " &
                               "JOIN Products o ON o.ProductID = d.ProductID " &
                               "JOIN Products p ON p.ProductID = IF(n.ProductID = d.ProductID, n.NotOrderProductID, n.ProductID) " &
                               "WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND d.IsVoid = 0 " &
                               "AND FIND_IN_SET(p.ProductID, REPLACE(@p2, ' ', '')) > 0", conn, transactionID, computerID, groupOfProductID)
        End Function
    End Class

End Namespace
