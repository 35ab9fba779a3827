''' <summary>
''' Checks the table operations of POSWebManageTransaction: moving a transaction or orders,
''' combining and splitting tables, deleting orders, closing a table and listing tables. Each test
''' opens its own transactions with OpenTransaction(transaction, table) and reads results back with
''' Detail and OpenTransactionOf, which gives a table's open transaction or 0 when it is free. Calls
''' given a reason text are expected to log it once in ReasonLog under their action name. Refused
''' calls are expected to change nothing, even when only part of their input is wrong.
''' </summary>
Public Class TableJobTests
    Inherits DbTest

    Private Function ReasonLogCount(ByVal actionName As String, ByVal reasonText As String) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM ReasonLog WHERE ActionName = @p0 AND ReasonText = @p1", actionName, reasonText))
    End Function

    <Fact>
    Public Sub MoveTableMovesOpenTransactionToFreeTableOnly()
        OpenTransaction(1, 1)
        OpenTransaction(2, 3)
        ' Table 99 does not exist, so the call returns 2 with this exact message.
        Assert.Equal(2, POSWebManageTransaction.MoveTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 99, "", Nothing, ResultText))
        Assert.Equal("To TableID Not Found.", ResultText)

        ' Table 3 already holds transaction 2, so the move is refused and both tables keep their
        ' transactions.
        Assert.NotEqual(0, POSWebManageTransaction.MoveTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 3, "busy", {1}, ResultText))
        Assert.NotEqual("", ResultText)
        Assert.Equal({1, 2}, {OpenTransactionOf(1), OpenTransactionOf(3)})

        ' Free table 2 takes transaction 1 and table 1 is freed; the reason IDs are stored as a
        ' list, {4} giving "4".
        Assert.Equal(0, POSWebManageTransaction.MoveTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 2, "window seat", {4}, ResultText))
        Assert.Equal({0, 1}, {OpenTransactionOf(1), OpenTransactionOf(2)})
        Assert.Equal(1, ReasonLogCount("MoveTable", "window seat"))
        Assert.Equal("4", Scalar("SELECT ReasonIDList FROM ReasonLog"))
    End Sub

    <Fact>
    Public Sub CombineMergesOtherTablesAndSplitFreesThem()
        OpenTransaction(1, 1)
        OpenTransaction(2, 2)
        AddOrder(1, 1, 1)
        AddOrder(2, 2, 1)
        ' Table 99 is unknown, so nothing is combined, and table 2 keeps transaction 2.
        Assert.Equal(2, POSWebManageTransaction.CombineTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, {2, 99}, "", Nothing, ResultText))
        Assert.Equal(2, OpenTransactionOf(2))

        ' Table 2's order moves into transaction 1, making two orders, and free table 3 simply
        ' joins; all three tables then show transaction 1.
        Assert.Equal(0, POSWebManageTransaction.CombineTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, {2, 3}, "party", Nothing, ResultText))
        Assert.Equal({1, 1, 1}, {OpenTransactionOf(1), OpenTransactionOf(2), OpenTransactionOf(3)})
        Assert.Equal(2, Detail(1).OrderList.Count)
        Assert.Equal(1, ReasonLogCount("CombineTable", "party"))

        ' Table 4 is not in the combined group, so splitting {3, 4} is refused and table 3 stays.
        Assert.NotEqual(0, POSWebManageTransaction.SplitCombinedTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 1, {3, 4}, "", Nothing, ResultText))
        Assert.Equal(1, OpenTransactionOf(3))
        ' Splitting table 3 alone frees it while table 2 stays combined.
        Assert.Equal(0, POSWebManageTransaction.SplitCombinedTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 1, 3, "leaving", Nothing, ResultText))
        Assert.Equal({0, 1}, {OpenTransactionOf(3), OpenTransactionOf(2)})
        Assert.Equal(1, ReasonLogCount("SplitTable", "leaving"))
    End Sub

    <Fact>
    Public Sub CombineSingleTableWithoutTransactionJoinsIt()
        OpenTransaction(1, 1)
        ' A single table ID works as well as a list; here free table 4 joins transaction 1.
        Assert.Equal(0, POSWebManageTransaction.CombineTableFromTableID(Db, Conn, Today, 1, 1, 1, 1, 4, "", Nothing, ResultText))
        Assert.Equal(1, OpenTransactionOf(4))
        ' With 2 in the slot where the other calls pass 1, there is no open transaction to combine
        ' with, giving 99; table 3 stays free.
        Assert.Equal(99, POSWebManageTransaction.CombineTableFromTableID(Db, Conn, Today, 1, 1, 1, 2, 3, "", Nothing, ResultText))
        Assert.Equal(0, OpenTransactionOf(3))
    End Sub

    <Fact>
    Public Sub MoveOrderSplitsAmountAndOpensTransactionOnDestination()
        OpenTransaction(1, 1)
        Dim riceID As Integer = AddOrder(1, 1, 3)
        Dim soupID As Integer = AddOrder(1, 2, 1)
        Dim moveList As New List(Of Data_OrderAndAmount) From {New Data_OrderAndAmount With {.iOrderID = riceID, .Amount = 1},
                                                               New Data_OrderAndAmount With {.iOrderID = soupID, .Amount = 1}}
        Dim afterTableID As Integer
        ' One of the three Rice and the only Soup move to table 2, which has no transaction, so
        ' one is opened there and afterTableID reports 2.
        Assert.Equal(0, POSWebManageTransaction.MoveOrderToOtherTable(Db, Conn, Today, 1, 1, 1, 1, moveList, 2, "split bill", Nothing, afterTableID, ResultText))
        Assert.Equal(2, afterTableID)
        Dim source As Data_TransactionDetail = Detail(1)
        Assert.Equal(1, source.OrderList.Count)
        ' Rice is split, 3 - 1 leaving 2 behind, while Soup leaves the source entirely.
        Assert.Equal(2D, source.OrderList(0).Amount)
        Dim destination As Data_TransactionDetail = Detail(OpenTransactionOf(2))
        Assert.Equal({"Rice", "Soup"}, destination.OrderList.Select(Function(o) o.ProductName).OrderBy(Function(n) n).ToArray())
        ' 80 is one Rice at 50 plus one Soup at 30.
        Assert.Equal(80D, destination.SubTotal)
        Assert.Equal(1, ReasonLogCount("MoveOrder", "split bill"))
    End Sub

    <Fact>
    Public Sub DeleteOrderVoidsOrLowersAmountButNotProductSetItems()
        OpenTransaction(1, 1)
        Dim riceID As Integer = AddOrder(1, 1, 3)
        Dim soupID As Integer = AddOrder(1, 2, 1)
        Dim setItemID As Integer = AddOrder(1, 2, 1, -1)
        ' The test treats the order added with -1 as a product-set item; its presence refuses the
        ' whole call, so the soup order is not deleted either.
        Assert.Equal(99, POSWebManageTransaction.DeleteOrderInTransaction(Db, Conn, Today, 1, 1, 1, 1, 1, {soupID, setItemID}, "", Nothing, ResultText))
        Assert.Equal(3, Detail(1).OrderList.Count)

        Assert.Equal(0, POSWebManageTransaction.DeleteOrderInTransaction(Db, Conn, Today, 1, 1, 1, 1, 1, {soupID}, "cold", Nothing, ResultText))
        ' Amounts pair with order IDs by index: deleting 2 of the 3 Rice leaves 1.
        Assert.Equal(0, POSWebManageTransaction.DeleteOrderInTransactionWithAmount(Db, Conn, Today, 1, 1, 1, 1, 1, {riceID}, {2D}, "too much", Nothing, ResultText))
        Dim trans As Data_TransactionDetail = Detail(1)
        Assert.Equal({riceID, setItemID}, trans.OrderList.Select(Function(o) o.iOrderID).ToArray())
        Assert.Equal(1D, trans.OrderList(0).Amount)
        Assert.Equal(1, ReasonLogCount("DeleteOrder", "cold"))
        Assert.Equal(1, ReasonLogCount("DeleteOrder", "too much"))
    End Sub

    <Fact>
    Public Sub CloseTableFinishesPaidTransactionAndRefusesUnpaid()
        ' Transaction 1 is paid with orders still open; with CanAddOrderAfterPaid set, closing its
        ' table is expected to finish it.
        OpenTransaction(1, 1, TransactionStatus.TransactionPaid_But_Not_Finished_All_Order)
        Exec("UPDATE ShopData SET CanAddOrderAfterPaid = 1")
        OpenTransaction(2, 2)
        AddOrder(2, 1, 1)
        Assert.Equal(0, POSWebManageTransaction.CloseTable(Db, Conn, Today, 1, 1, 1, 1, ResultText))
        Assert.Equal(0, OpenTransactionOf(1))
        Assert.Equal(2, CInt(Scalar("SELECT TransactionStatusID FROM OrderTransactionFront WHERE TransactionID = 1")))
        ' Transaction 2 is unpaid, so closing table 2 gives 99 and the transaction stays open.
        Assert.Equal(99, POSWebManageTransaction.CloseTable(Db, Conn, Today, 1, 1, 1, 2, ResultText))
        Assert.Equal(2, OpenTransactionOf(2))
    End Sub

    <Fact>
    Public Sub TableListFiltersByZoneAndStatus()
        OpenTransaction(1, 1)
        OpenTransaction(3, 3)
        Dim tables As List(Of Data_TableDetail) = Nothing
        ' Zone 0 does not restrict by zone, since table 3 appears both here and in the zone 2
        ' list; the status filter keeps only tables in use.
        Assert.Equal(0, POSWebManageTransaction.GetTableList(Db, Conn, Today, 1, 1, 1, tables, 0, {TableStatus.TableInUse}, ResultText))
        Assert.Equal({1, 3}, tables.Select(Function(t) t.iTableID).ToArray())
        Assert.Equal(3, tables(1).iTransactionID)
        ' Zone 2 holds tables 3 and 4, and with both statuses allowed, free table 4 appears too.
        POSWebManageTransaction.GetTableList(Db, Conn, Today, 1, 1, 1, tables, 2, {TableStatus.TableFree, TableStatus.TableInUse}, ResultText)
        Assert.Equal({3, 4}, tables.Select(Function(t) t.iTableID).ToArray())
        Assert.Equal(TableStatus.TableFree, tables(1).TableStatus)
    End Sub
End Class
