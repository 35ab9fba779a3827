''' <summary>
''' Checks the discount, payment, member, other-income, seat and buffet calls of
''' POSWebManageTransaction against the database that DbTest provides. Every test starts from
''' transaction 1 on table 1, holding two of product 1 with a subtotal of 100, and four price-group
''' promotions. Two of them are active around today, one was active only five days ago and one is
''' deleted. Each test calls the method, checks its return code (0 on success, 99 or another nonzero
''' value on refusal) and then reads back what was stored through Scalar, Db.List or Detail.
''' </summary>
Public Class DiscountPaymentTests
    Inherits DbTest

    Public Sub New()
        OpenTransaction(1, 1)
        AddOrder(1, 1, 2)
        ' Type 2 rows carry a percent and type 5 rows a fixed amount. @p0 and @p1 make a window
        ' from yesterday to tomorrow, @p2 puts row 3's whole window five days back, and row 4 is
        ' excluded only by Deleted = 1.
        Exec("INSERT INTO PromotionPriceGroup (PriceGroupID, TypeID, PromotionPriceName, PriceFromDate, PriceToDate, PercentDiscount, DiscountAmount, Deleted) VALUES " &
             "(1, 2, 'Ten percent', @p0, @p1, 10, 0, 0), (2, 5, 'Twenty off', @p0, @p1, 0, 20, 0), (3, 2, 'Expired', @p2, @p2, 5, 0, 0), (4, 2, 'Deleted', @p0, @p1, 5, 0, 1)",
             Today.AddDays(-1), Today.AddDays(1), Today.AddDays(-5))
    End Sub

    <Fact>
    Public Sub DiscountButtonsAreThePromotionsActiveOnTheDate()
        Dim buttons As List(Of Data_DiscountButtonForMobilePOS) = Nothing
        ' Today only rows 1 and 2 qualify, because row 3's window has passed and row 4 is deleted;
        ' they are expected in PriceGroupID order.
        Assert.Equal(0, POSWebManageTransaction.GetDiscountButtonList(Db, Conn, Today, 1, 1, 1, buttons, ResultText))
        Assert.Equal({1, 2}, buttons.Select(Function(b) b.iPromotionID).ToArray())
        Assert.Equal("Twenty off", buttons(1).ButtonName)
        Assert.Equal(5, buttons(1).iPromotionTypeID)
        ' Five days ago only row 3 was active, since rows 1 and 2 start yesterday; the return code
        ' of this call is not checked.
        POSWebManageTransaction.GetDiscountButtonListForTransaction(Db, Conn, Today.AddDays(-5), 1, 1, 1, 1, 1, buttons, ResultText)
        Assert.Equal({3}, buttons.Select(Function(b) b.iPromotionID).ToArray())
    End Sub

    <Fact>
    Public Sub AppliedDiscountIsRecordedAndRecomputedOnCurrentOrders()
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        ' On a subtotal of 100, 10 percent gives 10 and the fixed promotion adds 20, so 30 comes
        ' off and 70 is due. Reference numbers pair with promotions by index, so PriceGroupID 2
        ' stores R2.
        Assert.Equal(0, POSWebManageTransaction.AppliedDiscountForThisTransaction(Db, Conn, Today, 1, 1, 1, 1, 1, {1, 2}, {"R1", "R2"}, trans, table, ResultText))
        Assert.Equal({30D, 70D}, {trans.Discount, trans.GrandTotal})
        Assert.Equal(1, table.iTableID)
        Assert.Equal("R2", Scalar("SELECT ReferenceNo FROM TransactionPromotion WHERE PriceGroupID = 2"))

        ' Two more of product 1 double the subtotal to 200, and recomputing applies the stored
        ' promotions again without their being passed in: 20 + 20 = 40 off, 160 due.
        AddOrder(1, 1, 2)
        Assert.Equal(0, POSWebManageTransaction.CalculateTransactionCurrentDiscount(Db, Conn, Today, 1, 1, 1, 1, 1, trans, table, ResultText))
        Assert.Equal({40D, 160D}, {trans.Discount, trans.GrandTotal})
        ' One of product 2 (30 on the bill in the print tests) raises the subtotal to 230, so the
        ' total is 23 + 20 = 43; this variant finds the transaction through its table.
        AddOrder(1, 2, 1)
        Assert.Equal(0, POSWebManageTransaction.CalculateTransactionCurrentDiscountFromTableID(Db, Conn, Today, 1, 1, 1, 1, trans, table, ResultText))
        Assert.Equal(43D, CDec(Scalar("SELECT TransactionDiscount FROM OrderTransactionFront")))
    End Sub

    <Fact>
    Public Sub TempDiscountRepeatsEachPromotionByItsCouponsWithoutStoring()
        Dim trans As Data_TransactionDetail = Nothing, table As Data_TableDetail = Nothing
        ' IDs and counts pair by index: promotion 2 twice gives 40 and promotion 1 zero times
        ' gives nothing, leaving 60 of 100 due.
        Assert.Equal(0, POSWebManageTransaction.AppliedTempDiscountForDisplayTransactionSummary(Db, Conn, Today, 1, 1, 1, 1, 1, {2, 1}, {2, 0}, trans, table, ResultText))
        Assert.Equal({40D, 60D}, {trans.Discount, trans.GrandTotal})
        ' The temporary discount only fills trans for display, so no promotion row is written and
        ' the stored detail keeps 0. COUNT(*) returns a Long, hence 0L.
        Assert.Equal(0L, Scalar("SELECT COUNT(*) FROM TransactionPromotion"))
        Assert.Equal(0D, Detail(1).Discount)
    End Sub

    <Fact>
    Public Sub CardPaymentKeepsCardDataAndLeavesTableUntilOrdersAreServed()
        ' An empty card number is refused with a message naming it; the next call passes "4111" in
        ' the same slot.
        Assert.NotEqual(0, POSWebManageTransaction.Payment_PayByCreditCard(Db, Conn, Today, 1, 1, 1, "", 1, 1, "", 1, 1, 12, 2030, "A. Holder", "OK1", ResultText))
        Assert.Contains("card number", ResultText)
        Assert.Equal(0, POSWebManageTransaction.Payment_PayByCreditCard(Db, Conn, Today, 1, 1, 1, "", 1, 1, "4111", 1, 1, 12, 2030, "A. Holder", "OK1", ResultText))
        Dim pay As DataRow = Db.List("SELECT * FROM PayDetailFront", Conn).Rows(0)
        Assert.Equal({"4111", "A. Holder", "OK1"}, {CStr(pay("CreditCardNo")), CStr(pay("CardHolderName")), CStr(pay("ApproveCode"))})
        Assert.Equal({2, 12, 2030}, {CInt(pay("PayTypeID")), CInt(pay("ExpireMonth")), CInt(pay("ExpireYear"))})
        ' 100 is the whole amount due for the two seeded orders.
        Assert.Equal(100D, CDec(pay("PayAmount")))
        ' The orders have not been served yet, so the paid transaction stays unfinished and keeps
        ' its table.
        Assert.Equal(TransactionStatus.TransactionPaid_But_Not_Finished_All_Order, Detail(1).TransactionStatus)

        ' The transaction is already fully paid, so a second payment is refused.
        Assert.NotEqual(0, POSWebManageTransaction.Payment_PaymentTransaction(Db, Conn, Today, 1, 1, 1, "", 1, 1, 1, "cash", 0, 0, 0, 0, "", "", ResultText))
        Assert.Contains("Nothing is due", ResultText)
    End Sub

    <Fact>
    Public Sub PaymentOfServedOrdersKeepsNoteAndMarksPaid()
        ' ProcessStatus 2 on every order lets the payment finish the transaction at once, unlike
        ' the card test.
        Exec("UPDATE OrderDetailFront SET ProcessStatus = 2")
        Assert.Equal(0, POSWebManageTransaction.Payment_PaymentTransaction(Db, Conn, Today, 1, 1, 1, "", 1, 1, 1, "cash from guest", 0, 0, 0, 0, "", "", ResultText))
        ' The free text passed with a cash payment is stored in the CreditCardNo column.
        Assert.Equal("cash from guest", Scalar("SELECT CreditCardNo FROM PayDetailFront"))
        Assert.Equal(TransactionStatus.TransactionPaid, Detail(1).TransactionStatus)
        ' Finishing the transaction frees table 1, so no open transaction is found there.
        Assert.Equal(0, OpenTransactionOf(1))
    End Sub

    <Fact>
    Public Sub MemberMustExist()
        Exec("INSERT INTO Members VALUES (5, 'Regular')")
        ' Member 6 has no row, so the call returns 99 and the transaction keeps member 0.
        Assert.Equal(99, POSWebManageTransaction.Member_SetMemberToTransaction(Db, Conn, Today, 1, 1, 1, 1, 1, 6, ResultText))
        Assert.Equal(0, Detail(1).iMemberID)
        Assert.Equal(0, POSWebManageTransaction.Member_SetMemberToTransaction(Db, Conn, Today, 1, 1, 1, 1, 1, 5, ResultText))
        Assert.Equal(5, Detail(1).iMemberID)
    End Sub

    <Fact>
    Public Sub OtherIncomeLinesAreAddedEditedAndRemovedInTotals()
        Dim incomes As New List(Of Data_AddEditOtherIncome) From {New Data_AddEditOtherIncome With {.iOtherIncomeID = 1, .Amount = 10},
                                                                  New Data_AddEditOtherIncome With {.iOtherIncomeID = 2, .Amount = 5}}
        ' The lines add to 10 + 5 = 15 of other income, on top of the subtotal of 100.
        Assert.Equal(0, POSWebManageTransaction.OtherIncome_AddEditOtherIncome(Db, Conn, Today, 1, 1, 1, 1, 1, incomes))
        Assert.Equal({15D, 115D}, {Detail(1).OtherIncome, Detail(1).GrandTotal})
        incomes(0).Amount = 0
        incomes(1).Amount = 7
        POSWebManageTransaction.OtherIncome_AddEditOtherIncome(Db, Conn, Today, 1, 1, 1, 1, 1, incomes)
        Assert.Equal(7D, Detail(1).OtherIncome)
        ' An unknown ID, 9, in the slot where the other calls pass 1 gives 99.
        Assert.Equal(99, POSWebManageTransaction.OtherIncome_AddEditOtherIncome(Db, Conn, Today, 1, 1, 1, 9, 1, incomes))
    End Sub

    <Fact>
    Public Sub SeatIsSetOnlyOnOrdersOfTheTransaction()
        Dim soupID As Integer = AddOrder(1, 2, 1)
        ' Order 999 does not belong to the transaction, so the whole call is refused and the soup
        ' order gets no seat either.
        Assert.NotEqual(0, POSWebManageTransaction.SetSeatNoToOrderData(Db, Conn, Today, 1, 1, 1, 1, 1, 4, {soupID, 999}))
        Assert.Equal(0, Detail(1).OrderList(1).iSeatID)
        Assert.Equal(0, POSWebManageTransaction.SetSeatNoToOrderData(Db, Conn, Today, 1, 1, 1, 1, 1, 4, {soupID}))
        ' Only the soup order takes seat 4; the seeded order keeps seat 0.
        Assert.Equal({0, 4}, Detail(1).OrderList.Select(Function(o) o.iSeatID).ToArray())
    End Sub

    <Fact>
    Public Sub BuffetProductsSetTheCustomerCount()
        ' Two orders of product 3 with quantities 3 and 2 set the customer count to their sum, 5.
        AddOrder(1, 3, 3)
        AddOrder(1, 3, 2)
        Assert.True(POSWebManageTransaction.Buffet_SetNoCustomerByBuffetProduct(Db, Conn, Today, 1, 1, 1, 1, 1, ResultText))
        Assert.Equal(5, Detail(1).iNoCustomer)
    End Sub
End Class
