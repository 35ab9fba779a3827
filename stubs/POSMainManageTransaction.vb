' Stands in for the suite's POSMainManageTransaction library: the transaction engine. It works on a
' transaction (OrderTransactionFront), its orders (OrderDetailFront: IsVoid 1 for a voided order;
' ProcessStatus 0 waiting, 1 in the kitchen, 2 served), payments, promotions and the tables.
' Result codes: 0 success, 99 failure with resultText saying why.
Imports POSMySQL.POSControl
Imports POSTypeClass
Imports FrontUtil
Imports POSDBSQLFront.POSManageTransaction

Namespace POSMainManageTransaction

    Public Class POSMainManageTransaction
        ' Open, and paid but not finished all order: the transactions that still hold their table.
        Private Const HOLD_TABLE_STATUS As String = "1,4"
        Private Const PROCESS_SERVED As Integer = 2

        Private ReadOnly dbUtil As CDBUtil
        Private ReadOnly conn As MySqlConnection

        Public Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal isWebService As Boolean)
            Me.dbUtil = dbUtil
            Me.conn = conn
        End Sub

        Private ReadOnly Property ShopID As Integer
            Get
                Return CInt(clsUtilData.POSShopProperty("ShopID"))
            End Get
        End Property

        Private Shared Function Fail(ByVal text As String, ByRef resultID As Integer, ByRef resultText As String, Optional ByVal code As Integer = 99) As Boolean
            resultID = code
            resultText = text
            Return False
        End Function

        Private Shared Function Success(ByRef resultID As Integer, ByRef resultText As String) As Boolean
            resultID = 0
            resultText = ""
            Return True
        End Function

        Private Shared Function TransactionNotFoundText() As String
            Return POSLanguageFunction.GetLanguageText(10, 1, "Transaction not found.")
        End Function

        Private Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Return dbUtil.List(sql, conn, values).Rows(0)(0)
        End Function

        Private Function FindOpenTransaction(ByVal tableID As Integer, ByRef transactionID As Integer, ByRef computerID As Integer) As Boolean
            Dim dt As DataTable = GetCurrentTransactionIDComputerID(dbUtil, conn, tableID, HOLD_TABLE_STATUS, ShopID)
            If dt.Rows.Count = 0 Then Return False
            transactionID = CInt(dt.Rows(0)("TransactionID"))
            computerID = CInt(dt.Rows(0)("ComputerID"))
            Return True
        End Function

        Private Sub WriteReason(ByVal actionName As String, ByVal transactionID As Integer, ByVal computerID As Integer, ByVal authorizeData As Data_POSAuthorize)
            dbUtil.sqlExecute("INSERT INTO ReasonLog (TransactionID, ComputerID, ActionName, ReasonIDList, ReasonText, StaffID, LogDateTime) " &
                              "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, NOW())", conn, transactionID, computerID, actionName,
                              String.Join(",", authorizeData.ReasonID), authorizeData.ReasonText, clsUtilData.POSStaffData("StaffID"))
        End Sub

        ''' <summary>The table with its status and the transaction that holds it; Nothing for an unknown table.</summary>
        Private Function GetTableDetail(ByVal tableID As Integer) As Data_TableDetail
            Dim dt As DataTable = dbUtil.List("SELECT * FROM TableNo WHERE TableID = @p0", conn, tableID)
            If dt.Rows.Count = 0 Then Return Nothing
            Dim table As New Data_TableDetail With {.iTableID = tableID, .TableName = CStr(dt.Rows(0)("TableName")),
                .iZoneID = CInt(dt.Rows(0)("ZoneID")), .iCombineToTableID = CInt(dt.Rows(0)("CombineToTableID")), .TableStatus = TableStatus.TableFree}
            If FindOpenTransaction(tableID, table.iTransactionID, table.iComputerID) Then
                Dim status As Integer = CInt(Scalar("SELECT TransactionStatusID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", table.iTransactionID, table.iComputerID))
                table.TableStatus = If(status = TransactionStatus.TransactionOpen, TableStatus.TableInUse, TableStatus.TablePaidWaitForClose)
            End If
            Return table
        End Function

#Region "Transaction detail"
        Public Function RefreshTransactionDetail(ByVal transactionID As Integer, ByVal computerID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef resultText As String) As Boolean
            Dim dt As DataTable = dbUtil.List("SELECT * FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID)
            If dt.Rows.Count = 0 Then
                resultText = TransactionNotFoundText()
                Return False
            End If
            Dim row As DataRow = dt.Rows(0)
            transDetail = New Data_TransactionDetail With {.iTransactionID = transactionID, .iComputerID = computerID,
                .iTableID = CInt(row("TableID")), .iShopID = CInt(row("ShopID")), .TransactionStatus = CInt(row("TransactionStatusID")),
                .iMemberID = CInt(row("MemberID")), .iNoCustomer = CInt(row("NoCustomer")), .iPrintBillCount = CInt(row("PrintBillCount")),
                .Discount = CDec(row("TransactionDiscount"))}

            For Each order As DataRow In dbUtil.List("SELECT d.*, p.ProductName FROM OrderDetailFront d LEFT JOIN Products p ON p.ProductID = d.ProductID " &
                                                     "WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND d.IsVoid = 0 ORDER BY d.OrderDetailID", conn, transactionID, computerID).Rows
                transDetail.OrderList.Add(New Data_OrderDetail With {.iOrderID = CInt(order("OrderDetailID")), .iProductID = CInt(order("ProductID")),
                    .ProductName = If(IsDBNull(order("ProductName")), "", CStr(order("ProductName"))), .Amount = CDec(order("Amount")),
                    .PricePerUnit = CDec(order("PricePerUnit")), .iProductSetType = CInt(order("ProductSetType")), .iSeatID = CInt(order("SeatID")),
                    .OrderTime = If(IsDBNull(order("OrderTime")), Date.MinValue, CDate(order("OrderTime"))), .iProcessStatus = CInt(order("ProcessStatus"))})
                transDetail.SubTotal += CDec(order("Amount")) * CDec(order("PricePerUnit"))
            Next
            transDetail.OtherIncome = CDec(Scalar("SELECT IFNULL(SUM(Amount), 0) FROM OtherIncomeFront WHERE TransactionID = @p0 AND ComputerID = @p1", transactionID, computerID))
            transDetail.PayAmount = CDec(Scalar("SELECT IFNULL(SUM(PayAmount), 0) FROM PayDetailFront WHERE TransactionID = @p0 AND ComputerID = @p1", transactionID, computerID))
            transDetail.GrandTotal = transDetail.SubTotal - transDetail.Discount + transDetail.OtherIncome
            resultText = ""
            Return True
        End Function

        Public Sub WebService_RefreshTransactionDetail(ByVal transactionID As Integer, ByVal computerID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String)
            If RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
                resultID = 99
                Exit Sub
            End If
            tableInfo = GetTableDetail(transDetail.iTableID)
            resultID = 0
        End Sub

        ''' <summary>The open transaction of the table.</summary>
        Public Sub WebService_RefreshTransactionDetail(ByVal tableID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String)
            Dim table As Data_TableDetail = GetTableDetail(tableID)
            If table Is Nothing Then
                Fail("Table not found.", resultID, resultText)
            ElseIf table.iTransactionID = 0 Then
                Fail("No open transaction on this table.", resultID, resultText)
            Else
                WebService_RefreshTransactionDetail(table.iTransactionID, table.iComputerID, transDetail, tableInfo, resultID, resultText)
            End If
        End Sub
#End Region

#Region "Tables"
        Public Function WebService_MoveTableFromTableID(ByVal fromTableID As Integer, ByVal toTableID As Integer, ByVal authorizeData As Data_POSAuthorize, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            Dim transID, comID, toTransID, toComID As Integer
            If Not FindOpenTransaction(fromTableID, transID, comID) Then Return Fail("No open transaction on the table to move.", resultID, resultText)
            If FindOpenTransaction(toTableID, toTransID, toComID) Then Return Fail("The destination table is in use.", resultID, resultText)

            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET TableID = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn, toTableID, transID, comID)
            dbUtil.sqlExecute("UPDATE TableNo SET CombineToTableID = @p0 WHERE CombineToTableID = @p1", conn, toTableID, fromTableID)
            WriteReason("MoveTable", transID, comID, authorizeData)
            Return Success(resultID, resultText)
        End Function

        ''' <summary>The other tables' open transactions merge into the source table's, and the tables join it.</summary>
        Public Function WebService_CombineTableFromTableID(ByVal fromTableID As Integer, ByVal combineWithTableID() As Integer, ByVal authorizeData As Data_POSAuthorize, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            Dim transID, comID, otherTransID, otherComID As Integer
            If Not FindOpenTransaction(fromTableID, transID, comID) Then Return Fail("No open transaction on the table to combine with.", resultID, resultText)

            For Each tableID As Integer In combineWithTableID
                If FindOpenTransaction(tableID, otherTransID, otherComID) AndAlso Not (otherTransID = transID AndAlso otherComID = comID) Then
                    dbUtil.sqlExecute("UPDATE OrderDetailFront SET TransactionID = @p0, ComputerID = @p1 WHERE TransactionID = @p2 AND ComputerID = @p3", conn, transID, comID, otherTransID, otherComID)
                    dbUtil.sqlExecute("UPDATE OrderTransactionFront SET TransactionStatusID = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn, TransactionStatus.TransactionCancel, otherTransID, otherComID)
                End If
                dbUtil.sqlExecute("UPDATE TableNo SET CombineToTableID = @p0 WHERE TableID = @p1 OR CombineToTableID = @p1", conn, fromTableID, tableID)
            Next
            WriteReason("CombineTable", transID, comID, authorizeData)
            Return Success(resultID, resultText)
        End Function

        Public Function WebService_SplitCombinedTableFromTableID(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal splitTableID() As Integer, ByVal authorizeData As Data_POSAuthorize, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            Dim dt As DataTable = dbUtil.List("SELECT TableID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID)
            If dt.Rows.Count = 0 Then Return Fail(TransactionNotFoundText(), resultID, resultText)
            For Each tableID As Integer In splitTableID
                If dbUtil.List("SELECT TableID FROM TableNo WHERE TableID = @p0 AND CombineToTableID = @p1", conn, tableID, dt.Rows(0)("TableID")).Rows.Count = 0 Then
                    Return Fail("Table " & tableID & " is not combined with this transaction's table.", resultID, resultText)
                End If
            Next
            For Each tableID As Integer In splitTableID
                dbUtil.sqlExecute("UPDATE TableNo SET CombineToTableID = 0 WHERE TableID = @p0", conn, tableID)
            Next
            WriteReason("SplitTable", transactionID, computerID, authorizeData)
            Return Success(resultID, resultText)
        End Function

        ''' <summary>A paid transaction is finished; an unpaid one is cancelled when it has no live order.</summary>
        Public Function CloseTable(ByVal tableID As Integer, ByRef resultText As String) As Boolean
            Dim transID, comID As Integer
            resultText = ""
            If Not FindOpenTransaction(tableID, transID, comID) Then Return True
            Dim newStatus As TransactionStatus = TransactionStatus.TransactionPaid
            If CInt(Scalar("SELECT TransactionStatusID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", transID, comID)) = TransactionStatus.TransactionOpen Then
                If CInt(Scalar("SELECT COUNT(*) FROM OrderDetailFront WHERE TransactionID = @p0 AND ComputerID = @p1 AND IsVoid = 0", transID, comID)) > 0 Then
                    resultText = "The transaction on this table is not paid."
                    Return False
                End If
                newStatus = TransactionStatus.TransactionCancel
            End If
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET TransactionStatusID = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn, newStatus, transID, comID)
            dbUtil.sqlExecute("UPDATE TableNo SET CombineToTableID = 0 WHERE CombineToTableID = (SELECT TableID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1)", conn, transID, comID)
            Return True
        End Function

        ''' <summary>The zone's tables (zone 0: every zone) whose status is in the list.</summary>
        Public Function GetTableList(ByRef tableList As List(Of Data_TableDetail), ByVal zoneID As Integer, ByVal listTableStatus() As TableStatus, ByRef resultText As String) As Boolean
            tableList = New List(Of Data_TableDetail)
            For Each row As DataRow In dbUtil.List("SELECT TableID FROM TableNo WHERE @p0 = 0 OR ZoneID = @p0 ORDER BY TableID", conn, zoneID).Rows
                Dim table As Data_TableDetail = GetTableDetail(CInt(row("TableID")))
                If Array.IndexOf(listTableStatus, table.TableStatus) >= 0 Then tableList.Add(table)
            Next
            resultText = ""
            Return True
        End Function
#End Region

#Region "Orders"
        ''' <summary>The listed orders (or part of an amount) go to the destination table's open
        ''' transaction, which is opened when there is none.</summary>
        Public Function WebService_MoveOrderToOtherTable(ByVal fromTableID As Integer, ByVal moveOrderList As List(Of Data_OrderAndAmount), ByVal toTableID As Integer, ByVal authorizeData As Data_POSAuthorize, ByRef afterMoveTableDetail As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            Dim transID, comID, toTransID, toComID As Integer
            If Not FindOpenTransaction(fromTableID, transID, comID) Then Return Fail("No open transaction on the table to move from.", resultID, resultText)
            Dim currentAmount As New List(Of Decimal)
            For Each moveOrder As Data_OrderAndAmount In moveOrderList
                Dim dt As DataTable = dbUtil.List("SELECT Amount FROM OrderDetailFront WHERE OrderDetailID = @p0 AND TransactionID = @p1 AND ComputerID = @p2 AND IsVoid = 0", conn, moveOrder.iOrderID, transID, comID)
                If dt.Rows.Count = 0 Then Return Fail("Order " & moveOrder.iOrderID & " is not in the transaction.", resultID, resultText)
                currentAmount.Add(CDec(dt.Rows(0)(0)))
            Next

            If Not FindOpenTransaction(toTableID, toTransID, toComID) Then
                toComID = clsUtilData.POSComputerID
                toTransID = CInt(Scalar("SELECT IFNULL(MAX(TransactionID), 0) + 1 FROM OrderTransactionFront WHERE ComputerID = @p0", toComID))
                dbUtil.sqlExecute("INSERT INTO OrderTransactionFront (TransactionID, ComputerID, ShopID, TableID, TransactionStatusID, OpenTime) VALUES (@p0, @p1, @p2, @p3, @p4, NOW())",
                                  conn, toTransID, toComID, ShopID, toTableID, TransactionStatus.TransactionOpen)
            End If
            For i As Integer = 0 To moveOrderList.Count - 1
                If moveOrderList(i).Amount > 0 AndAlso moveOrderList(i).Amount < currentAmount(i) Then
                    dbUtil.sqlExecute("INSERT INTO OrderDetailFront (TransactionID, ComputerID, ProductID, Amount, PricePerUnit, ProductSetType, SeatID, OrderTime, ProcessStatus, JobOrderGroupNo, JobOrderSent, TableBarCodeID) " &
                                      "SELECT @p0, @p1, ProductID, @p2, PricePerUnit, ProductSetType, SeatID, OrderTime, ProcessStatus, JobOrderGroupNo, JobOrderSent, TableBarCodeID FROM OrderDetailFront WHERE OrderDetailID = @p3",
                                      conn, toTransID, toComID, moveOrderList(i).Amount, moveOrderList(i).iOrderID)
                    dbUtil.sqlExecute("UPDATE OrderDetailFront SET Amount = Amount - @p0 WHERE OrderDetailID = @p1", conn, moveOrderList(i).Amount, moveOrderList(i).iOrderID)
                Else
                    dbUtil.sqlExecute("UPDATE OrderDetailFront SET TransactionID = @p0, ComputerID = @p1 WHERE OrderDetailID = @p2", conn, toTransID, toComID, moveOrderList(i).iOrderID)
                End If
            Next
            WriteReason("MoveOrder", transID, comID, authorizeData)
            afterMoveTableDetail = GetTableDetail(toTableID)
            Return Success(resultID, resultText)
        End Function

        Public Sub WebService_DeleteOrderInTransaction(ByVal deleteOrderID() As Integer, ByVal authorizeData As Data_POSAuthorize, ByVal transDetail As Data_TransactionDetail, ByRef resultID As Integer, ByRef resultText As String)
            For Each orderID As Integer In deleteOrderID
                dbUtil.sqlExecute("UPDATE OrderDetailFront SET IsVoid = 1 WHERE OrderDetailID = @p0 AND TransactionID = @p1 AND ComputerID = @p2", conn, orderID, transDetail.iTransactionID, transDetail.iComputerID)
            Next
            WriteReason("DeleteOrder", transDetail.iTransactionID, transDetail.iComputerID, authorizeData)
            Success(resultID, resultText)
        End Sub

        ''' <summary>Lowers the order's amount; an amount as large as the order's voids it.</summary>
        Public Sub WebService_DeleteOrderWithAmountInTransaction(ByVal deleteOrderID As Integer, ByVal deleteAmount As Decimal, ByVal authorizeData As Data_POSAuthorize, ByVal transDetail As Data_TransactionDetail, ByRef resultID As Integer, ByRef resultText As String)
            dbUtil.sqlExecute("UPDATE OrderDetailFront SET IsVoid = IF(Amount <= @p0, 1, 0), Amount = IF(Amount <= @p0, Amount, Amount - @p0) " &
                              "WHERE OrderDetailID = @p1 AND TransactionID = @p2 AND ComputerID = @p3", conn, deleteAmount, deleteOrderID, transDetail.iTransactionID, transDetail.iComputerID)
            WriteReason("DeleteOrder", transDetail.iTransactionID, transDetail.iComputerID, authorizeData)
            Success(resultID, resultText)
        End Sub

        Public Sub WebService_SetSeatNoToOrderData(ByVal seatID As Integer, ByVal orderID() As Integer, ByVal transDetail As Data_TransactionDetail, ByRef resultID As Integer, ByRef resultText As String)
            For Each id As Integer In orderID
                If Not transDetail.OrderList.Exists(Function(order) order.iOrderID = id) Then
                    Fail("Order " & id & " is not in the transaction.", resultID, resultText)
                    Exit Sub
                End If
            Next
            For Each id As Integer In orderID
                dbUtil.sqlExecute("UPDATE OrderDetailFront SET SeatID = @p0 WHERE OrderDetailID = @p1", conn, seatID, id)
            Next
            Success(resultID, resultText)
        End Sub

        ''' <summary>The customer count becomes the summed amount of the live buffet products.</summary>
        Public Sub WebService_Buffet_SetNoOfCustomerByBuffetProduct(ByVal transactionID As Integer, ByVal computerID As Integer)
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET NoCustomer = (SELECT IFNULL(SUM(d.Amount), 0) FROM OrderDetailFront d JOIN Products p ON p.ProductID = d.ProductID " &
                              "WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND d.IsVoid = 0 AND p.IsBuffet = 1) WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID)
        End Sub
#End Region

#Region "Discount, payment, member, other income"
        ''' <summary>The promotions active on the session's date.</summary>
        Public Sub WebService_GetDiscountButtonList(ByVal transactionID As Integer, ByVal computerID As Integer, ByRef discountButtonList As List(Of Data_DiscountButtonForMobilePOS), ByRef resultID As Integer, ByRef resultText As String)
            discountButtonList = New List(Of Data_DiscountButtonForMobilePOS)
            For Each row As DataRow In dbUtil.List("SELECT PriceGroupID, TypeID, PromotionPriceName FROM PromotionPriceGroup WHERE Activated = 1 AND Deleted = 0 " &
                                                   "AND PriceFromDate <= @p0 AND PriceToDate >= @p0 ORDER BY PriceGroupID", conn, clsUtilData.POSCurrentDate.Date).Rows
                discountButtonList.Add(New Data_DiscountButtonForMobilePOS With {.iPromotionID = CInt(row("PriceGroupID")), .iPromotionTypeID = CInt(row("TypeID")), .ButtonName = CStr(row("PromotionPriceName"))})
            Next
            Success(resultID, resultText)
        End Sub

        ''' <summary>Percent of the subtotal, or the fixed amount, for each promotion.</summary>
        Private Function ComputeDiscount(ByVal subTotal As Decimal, ByVal promotionID As IEnumerable(Of Integer)) As Decimal
            Dim discount As Decimal = 0
            For Each id As Integer In promotionID
                Dim dt As DataTable = dbUtil.List("SELECT DiscountAmount, PercentDiscount FROM PromotionPriceGroup WHERE PriceGroupID = @p0", conn, id)
                If dt.Rows.Count = 0 Then Continue For
                If CDec(dt.Rows(0)("PercentDiscount")) <> 0 Then
                    discount += Math.Round(subTotal * CDec(dt.Rows(0)("PercentDiscount")) / 100, 2)
                Else
                    discount += CDec(dt.Rows(0)("DiscountAmount"))
                End If
            Next
            Return discount
        End Function

        Private Shared Sub SetDiscount(ByVal transDetail As Data_TransactionDetail, ByVal discount As Decimal)
            transDetail.Discount = discount
            transDetail.GrandTotal = transDetail.SubTotal - discount + transDetail.OtherIncome
        End Sub

        ''' <summary>Records the promotions on the transaction; isTemp only computes the summary.</summary>
        Public Sub WebService_AppliedPromotionToTransaction(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal promotionID() As Integer, ByVal referenceNo() As String, ByVal isTemp As Boolean, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String)
            WebService_RefreshTransactionDetail(transactionID, computerID, transDetail, tableInfo, resultID, resultText)
            If resultID <> 0 Then Exit Sub
            If isTemp Then
                SetDiscount(transDetail, ComputeDiscount(transDetail.SubTotal, promotionID))
                Exit Sub
            End If
            dbUtil.sqlExecute("DELETE FROM TransactionPromotion WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID)
            For i As Integer = 0 To promotionID.Length - 1
                dbUtil.sqlExecute("INSERT INTO TransactionPromotion (TransactionID, ComputerID, PriceGroupID, ReferenceNo) VALUES (@p0, @p1, @p2, @p3)", conn, transactionID, computerID, promotionID(i), referenceNo(i))
            Next
            WebService_CalculateTransactionCurrentDiscount(transactionID, computerID, transDetail, tableInfo, resultID, resultText)
        End Sub

        Public Sub WebService_CalculateTransactionCurrentDiscount(ByVal transactionID As Integer, ByVal computerID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String)
            WebService_RefreshTransactionDetail(transactionID, computerID, transDetail, tableInfo, resultID, resultText)
            If resultID <> 0 Then Exit Sub
            Dim promotionID = From row As DataRow In dbUtil.List("SELECT PriceGroupID FROM TransactionPromotion WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID).Rows
                              Select CInt(row(0))
            SetDiscount(transDetail, ComputeDiscount(transDetail.SubTotal, promotionID))
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET TransactionDiscount = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn, transDetail.Discount, transactionID, computerID)
        End Sub

        Public Sub WebService_CalculateTransactionCurrentDiscount(ByVal tableID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultID As Integer, ByRef resultText As String)
            Dim transID, comID As Integer
            If Not FindOpenTransaction(tableID, transID, comID) Then
                Fail("No open transaction on this table.", resultID, resultText)
            Else
                WebService_CalculateTransactionCurrentDiscount(transID, comID, transDetail, tableInfo, resultID, resultText)
            End If
        End Sub

        ''' <summary>Pays the amount due; card data, or the note, stays on the payment row.</summary>
        Public Function WebService_Payment(ByVal transDetail As Data_TransactionDetail, ByVal paidComputerID As Integer, ByVal payTypeID As Integer, ByVal creditCardNoOrPaymentNote As String, ByVal creditCardTypeID As Integer, ByVal creditCardBankID As Integer, ByVal creditCardExpireMonth As Integer, ByVal creditCardExpireYear As Integer, ByVal creditCardHolderName As String, ByVal creditCardApproveCode As String, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            Dim amountDue As Decimal = transDetail.GrandTotal - transDetail.PayAmount
            If amountDue <= 0 Then Return Fail("Nothing is due on this transaction.", resultID, resultText)
            If payTypeID = 2 AndAlso String.IsNullOrEmpty(creditCardNoOrPaymentNote) Then Return Fail("A card payment needs the card number.", resultID, resultText)

            dbUtil.sqlExecute("INSERT INTO PayDetailFront (TransactionID, ComputerID, PaidComputerID, PayTypeID, PayAmount, CreditCardNo, CreditCardTypeID, BankID, ExpireMonth, ExpireYear, CardHolderName, ApproveCode, PaidDateTime) " &
                              "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, NOW())", conn, transDetail.iTransactionID, transDetail.iComputerID, paidComputerID, payTypeID, amountDue,
                              creditCardNoOrPaymentNote, creditCardTypeID, creditCardBankID, creditCardExpireMonth, creditCardExpireYear, creditCardHolderName, creditCardApproveCode)
            Dim notServed As Boolean = transDetail.OrderList.Exists(Function(order) order.iProcessStatus < PROCESS_SERVED)
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET TransactionStatusID = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn,
                              If(notServed, TransactionStatus.TransactionPaid_But_Not_Finished_All_Order, TransactionStatus.TransactionPaid), transDetail.iTransactionID, transDetail.iComputerID)
            Return Success(resultID, resultText)
        End Function

        Public Function Member_SetMemberToTransaction(ByVal memberID As Integer, ByVal transDetail As Data_TransactionDetail, ByRef resultText As String) As Boolean
            If dbUtil.List("SELECT MemberID FROM Members WHERE MemberID = @p0", conn, memberID).Rows.Count = 0 Then
                resultText = "Member not found."
                Return False
            End If
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET MemberID = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2", conn, memberID, transDetail.iTransactionID, transDetail.iComputerID)
            transDetail.iMemberID = memberID
            resultText = ""
            Return True
        End Function

        ''' <summary>Adds or edits each other-income line; an amount of 0 removes it.</summary>
        Public Function WebService_AddEditOtherIncomeForList(ByVal transDetail As Data_TransactionDetail, ByVal addEditOtherIncomeList As List(Of Data_AddEditOtherIncome), ByRef resultText As String) As Boolean
            For Each income As Data_AddEditOtherIncome In addEditOtherIncomeList
                If income.Amount = 0 Then
                    dbUtil.sqlExecute("DELETE FROM OtherIncomeFront WHERE TransactionID = @p0 AND ComputerID = @p1 AND OtherIncomeID = @p2", conn, transDetail.iTransactionID, transDetail.iComputerID, income.iOtherIncomeID)
                Else
                    dbUtil.sqlExecute("INSERT INTO OtherIncomeFront (TransactionID, ComputerID, OtherIncomeID, Amount) VALUES (@p0, @p1, @p2, @p3) ON DUPLICATE KEY UPDATE Amount = @p3",
                                      conn, transDetail.iTransactionID, transDetail.iComputerID, income.iOtherIncomeID, income.Amount)
                End If
            Next
            resultText = ""
            Return True
        End Function
#End Region

#Region "Bill"
        Private Function BuildBill(ByVal transDetail As Data_TransactionDetail) As List(Of PrintReceiptOrder_Data)
            Dim font As New Font(FontFamily.GenericMonospace, 9)
            Dim bill As New List(Of PrintReceiptOrder_Data)
            bill.Add(New PrintReceiptOrder_Data(9, CStr(clsUtilData.POSShopProperty("ShopName")), "", "", font))
            bill.Add(New PrintReceiptOrder_Data(5, "Table " & POSDBSQLFront.POSUtilSQL.GetTableName(dbUtil, conn, transDetail.iTableID), "", "Bill " & transDetail.iTransactionID & "/" & transDetail.iComputerID, font))
            bill.Add(New PrintReceiptOrder_Data(7, "", "", "", font))
            For Each order As Data_OrderDetail In transDetail.OrderList
                bill.Add(New PrintReceiptOrder_Data(4, order.Amount.ToString("0.##"), order.ProductName, (order.Amount * order.PricePerUnit).ToString("0.00"), font))
            Next
            bill.Add(New PrintReceiptOrder_Data(8, "", "", "", font))
            bill.Add(New PrintReceiptOrder_Data(5, "Sub Total", "", transDetail.SubTotal.ToString("0.00"), font))
            If transDetail.Discount <> 0 Then bill.Add(New PrintReceiptOrder_Data(5, "Discount", "", transDetail.Discount.ToString("0.00"), font))
            If transDetail.OtherIncome <> 0 Then bill.Add(New PrintReceiptOrder_Data(5, "Other Income", "", transDetail.OtherIncome.ToString("0.00"), font))
            bill.Add(New PrintReceiptOrder_Data(5, "Total", "", transDetail.GrandTotal.ToString("0.00"), font))
            If transDetail.PayAmount <> 0 Then bill.Add(New PrintReceiptOrder_Data(5, "Paid", "", transDetail.PayAmount.ToString("0.00"), font))
            If clsUtilData.POSFrontSetting.ContainsKey("ReceiptFooter") Then bill.Add(New PrintReceiptOrder_Data(1, clsUtilData.POSFrontSetting("ReceiptFooter"), "", "", font))
            bill.Add(New PrintReceiptOrder_Data(6, "", "", "", font))
            Return bill
        End Function

        Private Shared Function ReprintText() As String
            Return "This bill was printed before: a reprint needs a reason."
        End Function

        ''' <summary>A bill printed before needs a reason, which goes to the reason log; the print is counted.</summary>
        Private Function AuthorizeAndCountPrint(ByVal transDetail As Data_TransactionDetail, ByVal authorizeData As Data_POSAuthorize, ByRef resultID As Integer, ByRef resultText As String) As Boolean
            If transDetail.iPrintBillCount > 0 Then
                If authorizeData.ReasonText = "" AndAlso authorizeData.ReasonID.Length = 0 Then Return Fail(ReprintText(), resultID, resultText, 1)
                WriteReason("RePrintBill", transDetail.iTransactionID, transDetail.iComputerID, authorizeData)
            End If
            dbUtil.sqlExecute("UPDATE OrderTransactionFront SET PrintBillCount = PrintBillCount + 1 WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transDetail.iTransactionID, transDetail.iComputerID)
            Return Success(resultID, resultText)
        End Function

        Public Sub WebService_CheckAuthorizeForPrintBillDetail(ByVal transDetail As Data_TransactionDetail, ByRef resultID As Integer, ByRef resultText As String)
            If transDetail.iPrintBillCount > 0 Then
                Fail(ReprintText(), resultID, resultText, 1)
            Else
                Success(resultID, resultText)
            End If
        End Sub

        Public Function WebService_GetPrintBillDetailList(ByVal transDetail As Data_TransactionDetail, ByVal authorizeData As Data_POSAuthorize, ByRef printBillDataList As List(Of PrintReceiptOrder_Data), ByRef resultID As Integer, ByRef resultText As String) As Boolean
            If Not AuthorizeAndCountPrint(transDetail, authorizeData, resultID, resultText) Then Return False
            printBillDataList = BuildBill(transDetail)
            Return True
        End Function

        ''' <summary>Draws the bill on clsUtilData.POSReceiptPrinter.</summary>
        Public Sub WebService_PrintBillDetail(ByVal transDetail As Data_TransactionDetail, ByVal authorizeData As Data_POSAuthorize, ByRef resultID As Integer, ByRef resultText As String)
            Dim bill As New List(Of PrintReceiptOrder_Data)
            If Not WebService_GetPrintBillDetailList(transDetail, authorizeData, bill, resultID, resultText) Then Exit Sub
            Try
                PrintLines(bill.ConvertAll(Function(line) New String() {line.LeftText, line.CenterText, line.RightText}), clsUtilData.POSReceiptPrinter, "Bill " & transDetail.iTransactionID)
            Catch ex As Exception
                Fail(ex.Message, resultID, resultText)
            End Try
        End Sub
#End Region

#Region "Process lists and table barcode"
        Private Function OrderProcessList(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal onlyLatestRound As Boolean) As List(Of Data_OrderAndProcessDetail)
            Dim sql As String = "SELECT d.OrderDetailID, p.ProductName, d.Amount, d.OrderTime, d.ProcessStatus FROM OrderDetailFront d LEFT JOIN Products p ON p.ProductID = d.ProductID " &
                                "WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND d.IsVoid = 0"
            If onlyLatestRound Then sql &= " AND d.OrderTime = (SELECT MAX(OrderTime) FROM OrderDetailFront WHERE TransactionID = @p0 AND ComputerID = @p1 AND IsVoid = 0)"
            Dim list As New List(Of Data_OrderAndProcessDetail)
            For Each row As DataRow In dbUtil.List(sql & " ORDER BY d.OrderDetailID", conn, transactionID, computerID).Rows
                list.Add(New Data_OrderAndProcessDetail With {.iOrderID = CInt(row("OrderDetailID")), .ProductName = CStr(row("ProductName")),
                    .Amount = CDec(row("Amount")), .OrderTime = CDate(row("OrderTime")), .iProcessStatus = CInt(row("ProcessStatus"))})
            Next
            Return list
        End Function

        ''' <summary>The orders of the table's last transaction: all, or only the latest round.</summary>
        Public Sub WebService_GetLastTransactionOrderAndProcessListFromTableID(ByVal tableID As Integer, ByVal isListAllProcessDataInThisTable As Boolean, ByRef orderDetailAndProcessList As List(Of Data_OrderAndProcessDetail), ByRef resultID As Integer, ByRef resultText As String)
            Dim dt As DataTable = dbUtil.List("SELECT TransactionID, ComputerID FROM OrderTransactionFront WHERE TableID = @p0 AND ShopID = @p1 ORDER BY OpenTime DESC, TransactionID DESC LIMIT 1", conn, tableID, ShopID)
            If dt.Rows.Count = 0 Then
                Fail("No transaction on this table.", resultID, resultText)
                Exit Sub
            End If
            orderDetailAndProcessList = OrderProcessList(CInt(dt.Rows(0)(0)), CInt(dt.Rows(0)(1)), Not isListAllProcessDataInThisTable)
            Success(resultID, resultText)
        End Sub

        Public Sub WebService_GetTransactionOrderAndProcessListFromTransactionID(ByVal transactionID As Integer, ByVal computerID As Integer, ByRef orderDetailAndProcessList As List(Of Data_OrderAndProcessDetail), ByRef resultID As Integer, ByRef resultText As String)
            If dbUtil.List("SELECT TransactionID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID).Rows.Count = 0 Then
                Fail(TransactionNotFoundText(), resultID, resultText)
                Exit Sub
            End If
            orderDetailAndProcessList = OrderProcessList(transactionID, computerID, False)
            Success(resultID, resultText)
        End Sub

        Public Sub WebService_GetTableBarCodeAndTransactionOrderDetail(ByVal tableBarCode As String, ByRef tableBarCodeDetail As Data_TableBarCodeAndTransactionOrderDetail, ByRef resultID As Integer, ByRef resultText As String)
            Dim dt As DataTable = dbUtil.List("SELECT * FROM TableBarCode WHERE BarCode = @p0", conn, tableBarCode)
            If dt.Rows.Count = 0 Then
                Fail("Table barcode not found.", resultID, resultText)
                Exit Sub
            End If
            Dim row As DataRow = dt.Rows(0)
            tableBarCodeDetail = New Data_TableBarCodeAndTransactionOrderDetail With {.iTableBarCodeID = CInt(row("TableBarCodeID")), .TableInfo = GetTableDetail(CInt(row("TableID"))),
                .iTransactionID = CInt(row("TransactionID")), .iComputerID = CInt(row("ComputerID")), .OrderList = OrderProcessList(CInt(row("TransactionID")), CInt(row("ComputerID")), False)}
            Success(resultID, resultText)
        End Sub

        ''' <summary>The transaction's orders placed through the table barcode that are not served yet.</summary>
        Public Function WebService_GetCurrentNoOfProcessOrderFromTableBarCodeID(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal tableBarCodeID As Integer) As Integer
            Return CInt(Scalar("SELECT COUNT(*) FROM OrderDetailFront WHERE TransactionID = @p0 AND ComputerID = @p1 AND TableBarCodeID = @p2 AND IsVoid = 0 AND ProcessStatus < @p3",
                               transactionID, computerID, tableBarCodeID, PROCESS_SERVED))
        End Function
#End Region

    End Class

End Namespace
