Imports FrontUtil

Public Class TransactionLookupTests
    Inherits DbTest

    <Fact>
    Public Sub FacadeCallLoadsSessionOfDateShopComputerStaffAndLanguage()
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        ' The 2 after table ID 1 is the language ID, which is read back below as POSLangID. Table
        ' 1 has no open transaction, so the result code is not checked, yet the session values are
        ' still loaded.
        POSWebManageTransaction.GetTransactionDetailFromTableID(Db, Conn, #2026-01-02#, 1, 1, 1, 1, 2, trans, table, ResultText)
        Assert.Equal(#2026-01-02#, clsUtilData.POSCurrentDate)
        Assert.Equal(2, clsUtilData.POSLangID)
        Assert.Equal("POS1", clsUtilData.POSComputerProperty("ComputerName"))
        Assert.Equal("Test Shop", clsUtilData.POSShopProperty("ShopName"))
        Assert.Equal(7D, clsUtilData.POSShopVAT)
        Assert.Equal("Staff One", clsUtilData.POSStaffData("StaffName"))
        Assert.Equal("Front", clsUtilData.POSMainProperty("ProgramName"))
    End Sub

    <Fact>
    Public Sub LanguageFileNamedInProgramPropertyReplacesDefaultText()
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        ' No language file is set yet, so a missing transaction returns 99 with the built-in
        ' English text.
        Assert.Equal(99, POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, 42, 1, 2, trans, table, ResultText))
        Assert.Equal("Transaction not found.", ResultText)

        Dim file As String = IO.Path.GetTempFileName()
        ' Entries are keyed by LangID, GroupID and TextID. The language 2 entry with GroupID 10
        ' and TextID 1 is the one that replaces the "Transaction not found." text.
        IO.File.WriteAllText(file, "<Language><Text LangID=""2"" GroupID=""10"" TextID=""1"">Keine Rechnung</Text>" &
                                   "<Text LangID=""1"" GroupID=""4"" TextID=""1"">x</Text></Language>")
        Exec("UPDATE ProgramProperty SET LanguageXMLFile = @p0", file)
        POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, 42, 1, 2, trans, table, ResultText)
        Assert.Equal("Keine Rechnung", ResultText)
        ' An entry missing for the language keeps the default.
        POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, 42, 1, 1, trans, table, ResultText)
        Assert.Equal("Transaction not found.", ResultText)
    End Sub

    <Fact>
    Public Sub OpenTransactionOfTable()
        OpenTransaction(5, 1)
        Dim transID, comID As Integer
        ' An open transaction gives result 0, along with its transaction and computer IDs.
        Assert.Equal(0, POSWebManageTransaction.GetOpenTransactionIDComputerIDFromTableID(Db, Conn, 1, 1, transID, comID, ResultText))
        Assert.Equal({5, 1}, {transID, comID})
        ' A table with no open transaction gives result 1 and zeroes both IDs.
        Assert.Equal(1, POSWebManageTransaction.GetOpenTransactionIDComputerIDFromTableID(Db, Conn, 1, 2, transID, comID, ResultText))
        Assert.Equal({0, 0}, {transID, comID})
    End Sub

    <Fact>
    Public Sub PaidButNotFinishedCountsOnlyWhenShopAddsOrdersAfterPayment()
        ' While the shop forbids adding orders after payment, a paid but unfinished transaction is
        ' not treated as open.
        OpenTransaction(6, 2, TransactionStatus.TransactionPaid_But_Not_Finished_All_Order)
        Dim transID, comID As Integer
        Assert.Equal(1, POSWebManageTransaction.GetOpenTransactionIDComputerIDFromTableID(Db, Conn, 1, 2, transID, comID, ResultText))
        Exec("UPDATE ShopData SET CanAddOrderAfterPaid = 1")
        Assert.Equal(0, POSWebManageTransaction.GetOpenTransactionIDComputerIDFromTableID(Db, Conn, 1, 2, transID, comID, ResultText))
        Assert.Equal(6, transID)
    End Sub

    <Fact>
    Public Sub TransactionDetailFromTableAndFromTransaction()
        OpenTransaction(7, 3)
        ' Nonzero member and customer values check that these fields are copied into the detail.
        Exec("UPDATE OrderTransactionFront SET MemberID = 9, NoCustomer = 4")
        Dim riceID As Integer = AddOrder(7, 1, 2)
        ' Soup is ordered with product set type -6, which is carried through unchanged below.
        AddOrder(7, 2, 1, -6)
        Exec("UPDATE OrderDetailFront SET SeatID = 3 WHERE OrderDetailID = @p0", riceID)
        AddOrder(7, 2, 5)
        ' LAST_INSERT_ID() refers to the third order, the 5 Soup, which is voided.
        Exec("UPDATE OrderDetailFront SET IsVoid = 1 WHERE OrderDetailID = LAST_INSERT_ID()")

        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        Assert.Equal(0, POSWebManageTransaction.GetTransactionDetailFromTableID(Db, Conn, Today, 1, 1, 1, 3, trans, table, ResultText))
        Assert.Equal({7, 1, 3, 9, 4}, {trans.iTransactionID, trans.iComputerID, trans.iTableID, trans.iMemberID, trans.iNoCustomer})
        Assert.Equal(TransactionStatus.TransactionOpen, trans.TransactionStatus)
        ' 130 comes from Rice 2 × 50 plus Soup 1 × 30; the voided 5 × 30 is left out.
        Assert.Equal(130D, trans.SubTotal)
        Assert.Equal(130D, trans.GrandTotal)
        ' The voided order is excluded from the list, and the remaining orders come back in
        ' insertion order.
        Assert.Equal(2, trans.OrderList.Count)
        Dim rice As Data_OrderDetail = trans.OrderList(0)
        Assert.Equal({riceID, 1, 0, 3}, {rice.iOrderID, rice.iProductID, rice.iProductSetType, rice.iSeatID})
        Assert.Equal({2D, 50D}, {rice.Amount, rice.PricePerUnit})
        Assert.Equal("Rice", rice.ProductName)
        Assert.Equal(-6, trans.OrderList(1).iProductSetType)
        Assert.Equal({3, 2}, {table.iTableID, table.iZoneID})
        Assert.Equal("T3", table.TableName)

        ' Looking up by transaction 7 on computer 1 returns the same orders and still resolves the
        ' table.
        Assert.Equal(0, POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, 7, 1, trans, table, ResultText))
        Assert.Equal(2, trans.OrderList.Count)
        Assert.Equal(3, table.iTableID)
    End Sub

    <Fact>
    Public Sub UnknownTableOrFreeTableOrUnknownTransactionFails()
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        ' Table 77 does not exist, so the lookup fails with code 99.
        Assert.Equal(99, POSWebManageTransaction.GetTransactionDetailFromTableID(Db, Conn, Today, 1, 1, 1, 77, trans, table, ResultText))
        Assert.Equal("Table not found.", ResultText)
        ' Table 1 exists but has no open transaction; only a non-empty message is required here.
        Assert.Equal(99, POSWebManageTransaction.GetTransactionDetailFromTableID(Db, Conn, Today, 1, 1, 1, 1, 1, trans, table, ResultText))
        Assert.NotEqual("", ResultText)
        Assert.Equal(99, POSWebManageTransaction.GetTransactionDetailFromTransactionID(Db, Conn, Today, 1, 1, 1, 8, 1, trans, table, ResultText))
        Assert.Equal("Transaction not found.", ResultText)
    End Sub

    <Fact>
    Public Sub NotOrderTogetherInsideGroupAndWithOrdersOfTransaction()
        ' This row marks Rice (1) and Soup (2) as a pair that must not be ordered together.
        Exec("INSERT INTO ProductNotOrderTogether VALUES (1, 2)")
        OpenTransaction(8, 1)
        ' Candidate product IDs are passed as a comma-separated list. Rice with the buffet product
        ' is allowed, and ResultText is left empty.
        Assert.True(POSWebManageTransaction.CheckValidNotOrderTogether(Db, Conn, 8, 1, "1,3", ResultText))
        Assert.Equal("", ResultText)

        Assert.False(POSWebManageTransaction.CheckValidNotOrderTogether(Db, Conn, 8, 1, "1,2", ResultText))
        ' The expected message contains a double space before the first product name.
        Assert.Equal("Not allow to order  Rice with Soup", ResultText)

        ' With Soup already ordered, adding Rice alone is rejected, so the check also compares
        ' against the transaction's existing orders.
        AddOrder(8, 2, 1)
        Assert.False(POSWebManageTransaction.CheckValidNotOrderTogether(Db, Conn, 8, 1, "1", ResultText))
        Assert.Equal("Not allow to order  Rice with Soup", ResultText)
    End Sub
End Class
