Imports POSDBSQLFront.POSUtilSQL
Imports POSMySQL.POSControl
Imports FrontUtil
Imports FrontUtil.POSLanguageFunction
Imports POSDBSQLFront.POSManageTransaction
Imports FrontUtil.clsUtilData
Imports pRoMiSeUtil.pRoMiSeUtil
Imports POSTypeClass

Imports MySql.Data.MySqlClient

''' <summary>
''' Holds only Shared functions and no fields, so nothing is kept between calls inside this class.
''' Any state that carries over lives in the shared objects these methods write to, such as
''' POSLangID and clsUtilData.POSReceiptPrinter.
''' </summary>
Public Class POSWebManageTransaction

    ''' <summary>
    ''' Looks up the transaction still open on a table and returns its two-part key through the
    ''' ByRef transactionID and computerID. It returns 1 when the table has no such transaction and
    ''' 0 when it finds one. resultText is never assigned here, so callers must not rely on it after
    ''' this call.
    ''' </summary>
    Public Shared Function GetOpenTransactionIDComputerIDFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal fromShopID As Int32, ByVal tableID As Int32, ByRef transactionID As Int32, ByRef computerID As Int32, ByRef resultText As String) As Integer
        ' The status filter is built as comma-separated text. It always holds the open status. It
        ' gains the paid-but-not-finished status only when the shop allows orders to be added
        ' after payment, so such a table still counts as occupied for further ordering.
        Dim transStatus As String = CStr(TransactionStatus.TransactionOpen)
        If IsShopCanAddOrderAfterPaidTransaction(dbUtil, conn, fromShopID) Then transStatus &= ", " & CStr(TransactionStatus.TransactionPaid_But_Not_Finished_All_Order)

        ' Both outputs are cleared before the query runs, so a caller that gets 1 back reads 0 for
        ' both IDs rather than stale values from an earlier call.
        transactionID = 0
        computerID = 0
        Dim dtTemp As DataTable = GetCurrentTransactionIDComputerID(dbUtil, conn, tableID, transStatus, fromShopID)

        ' No matching row means the table is free under the chosen status filter. Code 1 is the
        ' only non-zero result this method produces.
        If dtTemp.Rows.Count = 0 Then
            Return 1
        End If

        ' When several rows match, only the first row returned is used. Nothing here orders or
        ' deduplicates them.
        transactionID = CInt(dtTemp.Rows(0).Item("TransactionID"))
        computerID = CInt(dtTemp.Rows(0).Item("ComputerID"))
        Return 0
    End Function

#Region "Get Transaction Detail"
    ''' <summary>
    ''' Convenience overload that fixes the language ID at 1 and forwards everything else unchanged
    ''' to the full table-based version below.
    ''' </summary>
    Public Shared Function GetTransactionDetailFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableID As Int32, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Int32
        Return GetTransactionDetailFromTableID(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, tableID, 1, transDetail, tableInfo, resultText)
    End Function

    ''' <summary>
    ''' Convenience overload that fixes the language ID at 1 and forwards to the full
    ''' transaction-key version below.
    ''' </summary>
    Public Shared Function GetTransactionDetailFromTransactionID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        Return GetTransactionDetailFromTransactionID(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, transactionID, computerID, 1, transDetail, tableInfo, resultText)
    End Function

    ''' <summary>
    ''' Get TransactionDetail From TableID
    ''' </summary>
    Public Shared Function GetTransactionDetailFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableID As Int32, ByVal langID As Int32, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Int32
        ' The global-variable object is built from the call's context before the transaction
        ' manager, the same order every entry point in this class uses. The local variable itself
        ' is not read again in this method.
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        ' POSLangID is set before the refresh so text produced during this call uses the requested
        ' language. The value stays assigned after the method returns.
        POSLangID = langID

        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim resultID As Integer
        ' The manager resolves the table to its current transaction and fills both transDetail and
        ' tableInfo. The returned code is whatever resultID the manager sets, passed back
        ' untouched.
        manTran.WebService_RefreshTransactionDetail(tableID, transDetail, tableInfo, resultID, resultText)

        Return resultID
    End Function

    ''' <summary>
    ''' Get TransactionDetail From TransactionID
    ''' </summary>
    Public Shared Function GetTransactionDetailFromTransactionID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal langID As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        ' Same sequence as the table-based version, but the transaction is addressed directly by
        ' its transaction and computer IDs, so no table lookup is involved.
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        POSLangID = langID

        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim resultID As Integer
        ' The overload called here takes the transaction key pair rather than a table ID. Both
        ' ByRef structures and the code come from the manager.
        manTran.WebService_RefreshTransactionDetail(transactionID, computerID, transDetail, tableInfo, resultID, resultText)

        Return resultID
    End Function

    ''' <summary>
    ''' Recalculates the discounts currently applicable to a transaction and returns the refreshed
    ''' detail and table info. Unlike the detail readers, it does not set POSLangID, so it uses
    ''' whatever language value is already in place.
    ''' </summary>
    Public Shared Function CalculateTransactionCurrentDiscount(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim resultID As Integer
        manTran.WebService_CalculateTransactionCurrentDiscount(transactionID, computerID, transDetail, tableInfo, resultID, resultText)

        Return resultID
    End Function

    ''' <summary>
    ''' Table-based counterpart of CalculateTransactionCurrentDiscount. The manager picks the
    ''' transaction from the table ID.
    ''' </summary>
    Public Shared Function CalculateTransactionCurrentDiscountFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableID As Int32, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        ' These two log lines go through the error-detail table and record progress before and
        ' after the manager is constructed. That helps place a failure that happens during
        ' construction.
        InsertErrorDetail(dbUtil, conn, "Start MainManageTransaction")
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        InsertErrorDetail(dbUtil, conn, "Start Calcalate Discount")
        Dim resultID As Integer
        manTran.WebService_CalculateTransactionCurrentDiscount(tableID, transDetail, tableInfo, resultID, resultText)

        Return resultID
    End Function
#End Region

#Region "Function From Order"

#Region "Display Summary List For Confirm"
    ''' <summary>
    ''' Builds the order summary used for confirmation, grouped by order name. The report object
    ''' gets the staff data held in clsUtilData, which is expected to be populated for this
    ''' request's staff.
    ''' </summary>
    Public Shared Function DisplaySummaryOrderListByOrderName(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByRef transactionID As Int32, ByRef computerID As Int32, ByRef summaryOrderList As List(Of Data_DisplayOrderSummary), ByRef resultText As String) As Integer

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        Dim dspFrontReport As New POSFrontReport.POSDisplayFrontReport(dbUtil, conn, clsUtilData.POSStaffData)

        ' The True argument is passed through unchanged to the report builder. The list and
        ' resultText are filled by the callee.
        Dim canPrepareData As Boolean = dspFrontReport.GetOrderSummaryListByOrderName(transactionID, computerID, True, summaryOrderList, resultText)

        ' A failed preparation is reported with code 10000 rather than 99, and the report's own
        ' resultText is kept.
        If canPrepareData = False Then Return 10000

        Return 0
    End Function

    ''' <summary>
    ''' Same as the by-name variant, except that the summary is grouped by order time through
    ''' GetOrderSummaryListByTime.
    ''' </summary>
    Public Shared Function DisplaySummaryOrderListByOrderTime(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByRef transactionID As Int32, ByRef computerID As Int32, ByRef summaryOrderList As List(Of Data_DisplayOrderSummary), ByRef resultText As String) As Integer

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        Dim dspFrontReport As New POSFrontReport.POSDisplayFrontReport(dbUtil, conn, clsUtilData.POSStaffData)

        Dim canPrepareData As Boolean = dspFrontReport.GetOrderSummaryListByTime(transactionID, computerID, True, summaryOrderList, resultText)

        If canPrepareData = False Then Return 10000

        Return 0
    End Function
#End Region

#Region "Move Table"
    ''' <summary>
    ''' Packs the caller's reason text and reason IDs into the authorization structure the manager
    ''' expects. Nothing becomes an empty string and a Nothing array becomes a zero-length array, so
    ''' downstream code never receives Nothing for either field.
    ''' </summary>
    Private Shared Function ReturnReasonData(ByVal reasonText As String, ByVal reasonID() As Integer) As Data_POSAuthorize
        Dim returnData As New Data_POSAuthorize

        If reasonText Is Nothing Then reasonText = ""
        If reasonID Is Nothing Then reasonID = New Integer() {}

        returnData.ReasonID = reasonID
        returnData.ReasonText = reasonText

        Return returnData
    End Function
    ''' <summary>
    ''' Moves the whole transaction from one table to another. Only the destination table is checked
    ''' for existence here. The source table and the move rules are left to the manager.
    ''' </summary>
    Public Shared Function MoveTableFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal fromTableID As Int32, ByVal toTableID As Int32, ByVal moveReasonText As String, ByVal moveReasonID() As Integer, ByRef resultText As String) As Integer
        Dim resultID As Integer
        ' The existence check runs before any global variables or manager are created, so a bad
        ' destination costs a single name lookup and returns code 2.
        If TestTableNoExist(dbUtil, conn, toTableID, resultID, resultText) = False Then
            Return resultID
        End If

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(moveReasonText, moveReasonID)
        ' The manager performs the move and sets both resultID and resultText, which are returned
        ' as they are.
        manTran.WebService_MoveTableFromTableID(fromTableID, toTableID, authorizeData, resultID, resultText)
        Return resultID
    End Function
#End Region

#Region "Combine/Split Table"
    ''' <summary>
    ''' Single-table wrapper: the one table ID is wrapped in a one-element array so the array
    ''' overload handles validation and the combine.
    ''' </summary>
    Public Shared Function CombineTableFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal combineFromTableID As Int32, ByVal combineWithTableID As Int32, ByVal combineReasonText As String, ByVal combineReasonID() As Integer, ByRef resultText As String) As Integer
        Dim combineWithTableArr() As Integer = {combineWithTableID}
        Return CombineTableFromTableID(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, combineFromTableID, combineWithTableArr, combineReasonText, combineReasonID, resultText)
    End Function

    ''' <summary>
    ''' Combines one or more tables into the source table's transaction. Every table in
    ''' combineWithTableID must exist. The first missing one stops the call with code 2, before
    ''' anything is changed.
    ''' </summary>
    Public Shared Function CombineTableFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal combineFromTableID As Int32, ByVal combineWithTableID() As Integer, ByVal combineReasonText As String, ByVal combineReasonID() As Integer, ByRef resultText As String) As Integer
        Dim resultID As Integer
        ' An empty array skips validation entirely, and the combine is still attempted with
        ' resultID left at 0. A Nothing array fails on .Length.
        For i As Integer = 0 To combineWithTableID.Length - 1
            If TestTableNoExist(dbUtil, conn, combineWithTableID(i), resultID, resultText) = False Then Return resultID
        Next

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(combineReasonText, combineReasonID)
        ' The manager receives the original array, so the tables are combined in the order the
        ' caller gave them.
        manTran.WebService_CombineTableFromTableID(combineFromTableID, combineWithTableID, authorizeData, resultID, resultText)
        Return resultID
    End Function

    ''' <summary>
    ''' Single-table wrapper around the array overload, with the same wrapping pattern used for
    ''' combine.
    ''' </summary>
    Public Shared Function SplitCombinedTableFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal splitTableID As Integer, ByVal splitReasonText As String, ByVal splitReasonID() As Integer, ByRef resultText As String) As Integer
        Dim splitTableArr() As Integer = {splitTableID}
        Return SplitCombinedTableFromTableID(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, transactionID, computerID, splitTableArr, splitReasonText, splitReasonID, resultText)
    End Function

    ''' <summary>
    ''' Splits previously combined tables off a transaction that is identified by its key pair.
    ''' Every table to be split off must exist, or the call stops with code 2.
    ''' </summary>
    Public Shared Function SplitCombinedTableFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal splitTableID() As Integer, ByVal splitReasonText As String, ByVal splitReasonID() As Integer, ByRef resultText As String) As Integer
        Dim resultID As Integer
        ' Validation stops at the first unknown table ID. Tables later in the array are not
        ' checked.
        For i As Integer = 0 To splitTableID.Length - 1
            If TestTableNoExist(dbUtil, conn, splitTableID(i), resultID, resultText) = False Then Return resultID
        Next

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)

        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(splitReasonText, splitReasonID)
        ' The transaction key pair, not the table, tells the manager which combined group to
        ' split.
        manTran.WebService_SplitCombinedTableFromTableID(transactionID, computerID, splitTableID, authorizeData, resultID, resultText)
        Return resultID
    End Function

    ''' <summary>
    ''' Shared existence test for destination, combine and split tables. A table counts as missing
    ''' when GetTableName returns an empty string. It then sets code 2 and the text "To TableID Not
    ''' Found." whatever the caller's purpose. On success it clears both outputs to 0 and empty.
    ''' </summary>
    Private Shared Function TestTableNoExist(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal tableID As Integer, ByRef resultID As Integer, ByRef resultText As String) As Boolean
        If GetTableName(dbUtil, conn, tableID) = "" Then
            resultText = "To TableID Not Found."
            resultID = 2
            Return False
        Else
            resultID = 0
            resultText = ""
            Return True
        End If
    End Function
#End Region

#Region "Move Order"
    ''' <summary>
    ''' Moves selected orders, with amounts, from one table to another and reports the table the
    ''' orders ended up on. That table can be read from the manager's resulting table detail after
    ''' the move.
    ''' </summary>
    Public Shared Function MoveOrderToOtherTable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal fromTableID As Int32, ByVal moveOrderList As List(Of Data_OrderAndAmount), ByVal toTableID As Int32, ByVal moveReasonText As String, ByVal moveReasonID() As Integer, ByRef afterMoveOrderTableID As Int32, ByRef resultText As String) As Integer
        Dim resultID As Integer
        ' The destination must exist before any manager work begins. A missing table returns code
        ' 2 and leaves afterMoveOrderTableID unchanged.
        If TestTableNoExist(dbUtil, conn, toTableID, resultID, resultText) = False Then
            Return resultID
        End If

        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(moveReasonText, moveReasonID)
        Dim afterMoveTableDetail As New Data_TableDetail
        ' On failure the manager's resultID is returned, and afterMoveOrderTableID is not written.
        If manTran.WebService_MoveOrderToOtherTable(fromTableID, moveOrderList, toTableID, authorizeData, afterMoveTableDetail, resultID, resultText) = False Then
            Return resultID
        End If
        ' On success the output table ID comes from the manager's post-move table detail, and the
        ' result is forced to 0 with empty text, whatever resultID held.
        afterMoveOrderTableID = afterMoveTableDetail.iTableID
        resultText = ""
        Return 0
    End Function
#End Region

#Region "Delete Order"
    ''' <summary>
    ''' Deletes whole orders from a transaction. It reloads the transaction first, rejects the
    ''' request if any target order has a protected product-set type, and only then asks the manager
    ''' to delete.
    ''' </summary>
    Public Shared Function DeleteOrderInTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal deleteOrderID() As Integer, ByVal deleteReasonText As String, ByVal deleteReasonID() As Integer, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(deleteReasonText, deleteReasonID)

        Dim resultID As Integer
        Dim transDetail As New Data_TransactionDetail
        ' A failed reload returns 99 with the reload's resultText. No deletion is attempted.
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
            resultID = 99
            Return resultID
        End If

        ' The validation uses the freshly reloaded detail, so it sees the orders as they are
        ' stored now rather than as the caller last saw them.
        If CheckValidDeleteOrderInTransaction(clsVariable, transDetail, deleteOrderID, resultID, resultText) = False Then
            Return resultID
        End If

        manTran.WebService_DeleteOrderInTransaction(deleteOrderID, authorizeData, transDetail, resultID, resultText)
        Return resultID
    End Function

    ''' <summary>
    ''' Returns False with code 99 when any requested order ID matches an order whose
    ''' iProductSetType is -6 or -1. It returns True without touching resultID or resultText
    ''' otherwise. An empty deleteOrderID passes, and order IDs not found in the transaction are
    ''' simply ignored.
    ''' </summary>
    Private Shared Function CheckValidDeleteOrderInTransaction(ByVal clsVariable As ClassGlobalVariable, ByVal transDetail As Data_TransactionDetail, ByVal deleteOrderID() As Integer, ByRef resultID As Integer, ByRef resultText As String) As Boolean
        Dim isCanNotDeleteOrder As Boolean = False

        For Each OneOrder As Data_OrderDetail In transDetail.OrderList
            ' For each order in the transaction, every requested ID is compared. For example,
            ' orders with types {0, -1} and deleteOrderID holding the second order's ID set the
            ' flag on that match.
            For i As Integer = 0 To deleteOrderID.Length - 1
                If OneOrder.iOrderID = deleteOrderID(i) Then
                    Select Case OneOrder.iProductSetType
                        ' Exit For leaves only the inner loop over requested IDs. The outer loop
                        ' keeps going, but once the flag is True nothing clears it.
                        Case -6, -1
                            isCanNotDeleteOrder = True
                            Exit For
                    End Select
                End If
            Next
        Next

        ' One blocked order rejects the whole request, so none of the requested orders are
        ' deleted.
        If isCanNotDeleteOrder = True Then
            resultText = "Not allow to delete item(s) in product set from iOrder."
            resultID = 99
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Partial-quantity counterpart of DeleteOrderInTransaction. deleteAmount runs in parallel with
    ''' deleteOrderID, so deleteAmount(i) is the quantity removed from order deleteOrderID(i). It
    ''' must have at least as many elements.
    ''' </summary>
    Public Shared Function DeleteOrderInTransactionWithAmount(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal deleteOrderID() As Integer, ByVal deleteAmount() As Decimal, ByVal deleteReasonText As String, ByVal deleteReasonID() As Integer, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(deleteReasonText, deleteReasonID)

        Dim resultID As Integer
        Dim transDetail As New Data_TransactionDetail
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
            resultID = 99
            Return resultID
        End If

        If CheckValidDeleteOrderInTransaction(clsVariable, transDetail, deleteOrderID, resultID, resultText) = False Then
            Return resultID
        End If

        ' Each order is deleted with its own manager call, and all of them share the same
        ' transDetail. The loop does not stop on a failed call, and only the last call's resultID
        ' and resultText reach the caller. An empty array returns 0.
        For i As Integer = 0 To deleteOrderID.Length - 1
            manTran.WebService_DeleteOrderWithAmountInTransaction(deleteOrderID(i), deleteAmount(i), authorizeData, transDetail, resultID, resultText)
        Next

        Return resultID
    End Function
#End Region

#Region "Print Bill Detail"
    ''' <summary>
    ''' Maps a printer ID to a device name, then delegates to the name-based overload. -1 returns 0
    ''' without printing anything. 0 and 1 mean the default printer. Any other ID is looked up, and
    ''' a missing row or a null PrinterDeviceName also falls back to the default printer.
    ''' </summary>
    Public Shared Function PrintBillDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal printerID As Integer, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal printBillReasonText As String, ByVal printBillReasonID() As Integer, ByRef resultText As String) As Integer
        Dim printerName As String
        ' Worked cases: printerID -1 gives 0 and no print. printerID 1 gives an empty name, which
        ' the overload turns into the default printer. printerID 7 with a stored device name
        ' prints to that name.
        Select Case printerID
            Case -1
                Return 0
            Case 0, 1
                printerName = ""
            Case Else
                ' Only the first row's PrinterDeviceName is read. Other columns and extra rows are
                ' ignored.
                Dim printerData As DataTable = GetPrinter(dbUtil, conn, printerID)
                If printerData.Rows.Count = 0 Then
                    printerName = ""
                ElseIf IsDBNull(printerData.Rows(0).Item("PrinterDeviceName")) Then
                    printerName = ""
                Else
                    printerName = CStr(printerData.Rows(0).Item("PrinterDeviceName"))
                End If
        End Select

        ' Reason text and IDs are forwarded unchanged. The overload normalizes them through
        ' ReturnReasonData.
        Return PrintBillDetail(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, xmlConfigFilePath, printerName, transactionID, computerID, printBillReasonText, printBillReasonID, resultText)
    End Function
    ''' <summary>
    ''' Prints the bill for a transaction to a named printer. An empty or invalid name is replaced
    ''' by the default printer. The chosen name is stored in clsUtilData.POSReceiptPrinter before
    ''' the manager prints, so the printer has to be set before WebService_PrintBillDetail runs.
    ''' </summary>
    Public Shared Function PrintBillDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal printerName As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal printBillReasonText As String, ByVal printBillReasonID() As Integer, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(printBillReasonText, printBillReasonID)
        Dim resultID As Integer
        Dim transDetail As New Data_TransactionDetail

        ' Front-end settings are loaded from the given XML config path before any printer handling
        ' or printing, because the print path reads from clsUtilData.
        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, True, False)

        Dim printDoc As New System.Drawing.Printing.PrintDocument
        ' A non-empty name is tried on a fresh PrintDocument. IsValid tells whether the system
        ' recognizes that printer.
        If printerName <> "" Then
            printDoc.PrinterSettings.PrinterName = printerName
            ' For an unknown printer, a localized message is built around the printer name and
            ' logged. Printing then continues on the default printer instead of failing.
            If printDoc.PrinterSettings.IsValid = False Then
                resultText = POSLanguageFunction.GetLanguageText(4, 1, "ไม่พบเครื่องพิมพ์") & " " & printerName & " " & POSLanguageFunction.GetLanguageText(4, 2, "ที่จะใช้สำหรับพิมพ์ใบเสร็จ โปรแกรมจะทำการพิมพ์ผ่าน default printer แทน")
                InsertErrorDetail(dbUtil, conn, "WebService PrintBillDetail : " & resultText)

                ' The default printer's name is read through the same PrinterSettings object and
                ' replaces the requested name. Both the original message and the new name are
                ' logged.
                printerName = clsUtilData.PrintDocumentDefaultPrinter(printDoc.PrinterSettings)

                InsertErrorDetail(clsVariable.POSDBUtil, clsVariable.POSConn, "Set PrinterName To Default -> " & printerName)
            End If
        Else
            printerName = clsUtilData.PrintDocumentDefaultPrinter(printDoc.PrinterSettings)
        End If
        InsertErrorDetail(clsVariable.POSDBUtil, clsVariable.POSConn, "Set POSReceiptPrinter To PrinterName -> " & printerName & " For TransactionID = " & transactionID & " AND ComputerID = " & computerID)

        ' This writes the shared receipt-printer setting, so it stays in effect for later print
        ' work in the same process until something else changes it.
        clsUtilData.POSReceiptPrinter.PrinterName = printerName

        ' The transaction is reloaded only after the printer is chosen. A failed reload returns 99
        ' with a prefixed message, and nothing is printed.
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
            resultText = "RefreshTransactionDetail Error : " & resultText
            Return 99
        End If

        ' The manager prints using the stored printer and the reason data, and it sets the
        ' returned code.
        manTran.WebService_PrintBillDetail(transDetail, authorizeData, resultID, resultText)
        Return resultID
    End Function

    ''' <summary>
    ''' Asks the manager whether printing the bill for this transaction needs authorization and
    ''' returns the manager's code. Unlike the other readers here, the whole body is inside Try, so
    ''' any exception becomes code 99 with the exception text, logged under the same tag.
    ''' </summary>
    Public Shared Function CheckAuthorizeForPrintBillDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef resultText As String) As Integer
        Try
            Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
            Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

            Dim transDetail As New Data_TransactionDetail
            ' A failed reload is both returned as 99 and logged, so the failure is recorded even
            ' when the caller discards resultText.
            If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
                resultText = "RefreshTransactionDetail Error : " & resultText
                InsertErrorDetail(dbUtil, conn, "CheckAuthorizeForPrintbillDetail : " & resultText)

                Return 99
            End If

            Dim resultID As Integer
            manTran.WebService_CheckAuthorizeForPrintBillDetail(transDetail, resultID, resultText)
            Return resultID

        Catch ex As Exception
            ' ex.ToString includes the stack trace, so resultText can be long.
            resultText = ex.ToString
            InsertErrorDetail(dbUtil, conn, "CheckAuthorizeForPrintbillDetail : " & resultText)

            Return 99
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill as a list of printer-ready lines instead of printing it, so the caller can
    ''' render it elsewhere. The manager's receipt records are converted one for one into
    ''' PrintDataListToPrinter_Data entries.
    ''' </summary>
    Public Shared Function RetrievePrintBillDetailList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal printBillReasonText As String, ByVal printBillReasonID() As Integer, ByRef printBillList As List(Of PrintDataListToPrinter_Data), ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim authorizeData As Data_POSAuthorize = ReturnReasonData(printBillReasonText, printBillReasonID)
        Dim resultID As Integer
        Dim transDetail As New Data_TransactionDetail

        ' Uses the same config flags as PrintBillDetail, so both paths build the bill under the
        ' same settings.
        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, True, False)

        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
            resultText = "RefreshTransactionDetail Error : " & resultText
            Return 99
        End If

        Dim printBillDataList As New List(Of PrintReceiptOrder_Data)
        ' A failed build returns 99 with an empty, non-Nothing output list, so the caller can
        ' always iterate printBillList.
        If manTran.WebService_GetPrintBillDetailList(transDetail, authorizeData, printBillDataList, resultID, resultText) = False Then
            printBillList = New List(Of PrintDataListToPrinter_Data)
            Return 99
        End If

        Dim printData As PrintDataListToPrinter_Data
        Dim tempText As String

        ' The output list is rebuilt from scratch. Any list the caller passed in is replaced, not
        ' appended to.
        printBillList = New List(Of PrintDataListToPrinter_Data)
        For Each printRec As PrintReceiptOrder_Data In printBillDataList
            ' Each LineType picks a layout builder. Unknown types, and types 6, 15 and 17, become
            ' blank lines, so the output always has exactly one entry per input record and line
            ' positions are kept.
            Select Case printRec.LineType
                Case 6
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForBlankLine(printRec.DefaultFont)
                ' Types 4, 13 and 19 keep the record's own left, center and right texts as three
                ' columns.
                Case 4, 13, 19
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataFor3Column(printRec.LeftText, printRec.CenterText, printRec.RightText, printRec.DefaultFont)
                ' Types 11 and 12 move NameText into the left column and join LeftText and
                ' CenterText with two spaces for the middle column. For example, LeftText "2" and
                ' CenterText "x" give "2  x".
                Case 11, 12
                    tempText = printRec.LeftText & "  " & printRec.CenterText
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataFor3Column(printRec.NameText, tempText, printRec.RightText, printRec.DefaultFont)
                Case 9
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintAcrossPage(printRec.LeftText, printRec.DefaultFont)
                Case 14
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintBarCode(printRec.LeftText, printRec.DefaultFont)
                Case 7
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForDotLine(printRec.DefaultFont)
                ' Type 3 sends CenterText to the right-aligned builder, while type 2 sends
                ' RightText. Types 7 and 8 both produce a dotted line.
                Case 3
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintRight(printRec.CenterText, printRec.DefaultFont, printRec.IsUnderLine)
                Case 1
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintLeft(printRec.LeftText, printRec.DefaultFont, printRec.IsUnderLine)
                Case 2
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintRight(printRec.RightText, printRec.DefaultFont, printRec.IsUnderLine)
                Case 5, 16, 18
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataFor2Column(printRec.LeftText, printRec.RightText, printRec.DefaultFont)
                Case 8
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForDotLine(printRec.DefaultFont)
                Case 17
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForBlankLine(printRec.DefaultFont)
                Case 10
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForLogo(printRec.DefaultFont)
                Case 15
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForBlankLine(printRec.DefaultFont)
                Case Else
                    printData = PrintDataListToPrinter_Data.NewPrintReceiptDataForBlankLine(printRec.DefaultFont)
            End Select

            printBillList.Add(printData)
        Next
        ' Returns the resultID the manager set while building the list, which the conversion loop
        ' leaves unchanged.
        Return resultID
    End Function
#End Region

#Region "Print JobOrder"
    ''' <summary>
    ''' Collects the job-order summaries still waiting to print for a transaction and returns them
    ''' as an array of line lists, together with a groupOfPrintNo. That group value is what
    ''' JobOrder_MoveJobOrderSummaryAfterFinishPrint expects once printing is done.
    ''' </summary>
    Public Shared Function JobOrder_RetrievePrintJobOrderSummaryList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef printJobOrderSummaryList() As List(Of PrintDataListToPrinter_Data), ByRef groupOfPrintNo As String, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, False, True)

        ' ReDim to -1 gives a zero-length array, so the caller never sees Nothing, even though the
        ' callee receives the array ByRef.
        ReDim printJobOrderSummaryList(-1)
        Dim printJob As New POSPrintJobOrder.POSPrintJobOrder(dbUtil, conn, True)
        ' On failure the array is reset to empty again, so partial results from the callee are not
        ' returned alongside code 99.
        If printJob.WebService_GetOrderSummaryPriceListFromDB(transactionID, computerID, fromComputerID, printJobOrderSummaryList, groupOfPrintNo, resultText) = False Then
            ReDim printJobOrderSummaryList(-1)
            Return 99
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Second step after JobOrder_RetrievePrintJobOrderSummaryList. It moves the job orders in the
    ''' given print group into their final table once the caller has printed them. It returns 0 on
    ''' success and 99 on failure, with the callee's text.
    ''' </summary>
    Public Shared Function JobOrder_MoveJobOrderSummaryAfterFinishPrint(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal groupOfPrintNo As String, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, False, False)

        Dim printJob As New POSPrintJobOrder.POSPrintJobOrder(dbUtil, conn, True)
        ' groupOfPrintNo has to be the value returned by the retrieve step, so that only the
        ' orders that were actually printed are moved.
        If printJob.WebService_MoveFinishJobOrderToRealTable(transactionID, computerID, fromComputerID, groupOfPrintNo, resultText) = False Then
            Return 99
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Prints the job orders of one print group straight to a named printer through the job-order
    ''' printer class. It follows the same 0 or 99 result convention as the other job-order methods.
    ''' </summary>
    Private Shared Function JobOrder_PrintJobOrderSummaryToPrinterName(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal groupOfPrintNo As String, ByVal printToPrinterName As String, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, False, False)

        Dim printJob As New POSPrintJobOrder.POSPrintJobOrder(dbUtil, conn, True)
        If printJob.WebService_PrintJobOrderToPrinterName(transactionID, computerID, fromComputerID, groupOfPrintNo, printToPrinterName, resultText) = False Then
            Return 99
        Else
            Return 0
        End If
    End Function
#End Region

#End Region

#Region "Payment"
    ''' <summary>
    ''' Credit-card shortcut that calls the general payment method with payTypeID fixed at 2 and the
    ''' card number placed in the note/card-number field.
    ''' </summary>
    Public Shared Function Payment_PayByCreditCard(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal creditCardNo As String, ByVal creditCardTypeID As Integer, ByVal creditCardBankID As Integer, ByVal creditCardExpireMonth As Integer, ByVal creditCardExpireYear As Integer, ByVal creditCardHolderName As String, ByVal creditCardApproveCode As String, ByRef resultText As String) As Integer
        Return Payment_PaymentTransaction(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, xmlConfigFilePath, transactionID, computerID, 2, creditCardNo, creditCardTypeID, creditCardBankID, creditCardExpireMonth, creditCardExpireYear, creditCardHolderName, creditCardApproveCode, resultText)
    End Function
    ''' <summary>
    ''' Pays a transaction with the given pay type. The creditCardNoOrPaymentNote argument carries
    ''' either a card number or a free-text note, depending on the pay type. The card fields are
    ''' forwarded even when the pay type does not use them.
    ''' </summary>
    Public Shared Function Payment_PaymentTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal xmlConfigFilePath As String, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal payTypeID As Integer, ByVal creditCardNoOrPaymentNote As String, ByVal creditCardTypeID As Integer, ByVal creditCardBankID As Integer, ByVal creditCardExpireMonth As Integer, ByVal creditCardExpireYear As Integer, ByVal creditCardHolderName As String, ByVal creditCardApproveCode As String, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim resultID As Integer
        Dim transDetail As New Data_TransactionDetail

        ' Loads the same config flags as job-order retrieval before payment, so settings the
        ' payment step may print with come from the given XML path.
        clsUtilData.InitailProgramFrontVariable(xmlConfigFilePath, False, True, False, False, True)

        ' Payment always works on a freshly reloaded transaction. A failed reload returns 99 and
        ' the payment is not attempted.
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then
            resultText = "RefreshTransactionDetail Error : " & resultText
            Return 99
        End If

        ' A failed payment is logged with a prefixed message, but execution still falls through to
        ' return the manager's resultID. The code the manager sets is therefore the only failure
        ' signal the caller gets.
        If manTran.WebService_Payment(transDetail, fromComputerID, payTypeID, creditCardNoOrPaymentNote, creditCardTypeID, creditCardBankID, creditCardExpireMonth, creditCardExpireYear, creditCardHolderName, creditCardApproveCode, resultID, resultText) = False Then
            resultText = "Error When WebService_Payment : " & resultText
            InsertErrorDetail(dbUtil, conn, resultText)
        End If

        Return resultID
    End Function
#End Region

#Region "Member"
    ''' <summary>
    ''' Attaches a member to a reloaded transaction. It returns 99 if the reload or the assignment
    ''' fails and 0 otherwise, with resultText from whichever step ran last.
    ''' </summary>
    Public Shared Function Member_SetMemberToTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal memberID As Int32, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim transDetail As New Data_TransactionDetail
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then Return 99

        If manTran.Member_SetMemberToTransaction(memberID, transDetail, resultText) = False Then
            Return 99
        End If
        Return 0
    End Function
#End Region

#Region "OtherIncome"
    ''' <summary>
    ''' Adds or edits a list of other-income entries on a transaction. It has no resultText
    ''' parameter, so callers only see 0 for success or 99 for a failed reload or update.
    ''' </summary>
    Public Shared Function OtherIncome_AddEditOtherIncome(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal addEditOtherIncomeList As List(Of Data_AddEditOtherIncome)) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        ' resultText is local. Messages from the reload and the update are discarded when the
        ' method returns.
        Dim resultText As String = ""
        Dim transDetail As New Data_TransactionDetail
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then Return 99

        If manTran.WebService_AddEditOtherIncomeForList(transDetail, addEditOtherIncomeList, resultText) = False Then
            Return 99
        End If
        Return 0
    End Function
#End Region

#Region "Assign Seat"
    ''' <summary>
    ''' Assigns one seat number to the given orders of a reloaded transaction. A failed reload gives
    ''' 99; otherwise the manager's resultID is returned. Any text from the manager is discarded.
    ''' </summary>
    Public Shared Function SetSeatNoToOrderData(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal setSeatID As Integer, ByVal orderID() As Integer) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)
        Dim resultID As Integer
        Dim resultText As String = ""
        Dim transDetail As New Data_TransactionDetail
        If manTran.RefreshTransactionDetail(transactionID, computerID, transDetail, resultText) = False Then Return 99

        manTran.WebService_SetSeatNoToOrderData(setSeatID, orderID, transDetail, resultID, resultText)
        Return resultID
    End Function
#End Region

#Region "Apply Discount"
    ''' <summary>
    ''' Lists discount buttons without a specific transaction by passing 0 and 0 as the transaction
    ''' key to the transaction-aware version.
    ''' </summary>
    Public Shared Function GetDiscountButtonList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByRef discountButtonList As List(Of Data_DiscountButtonForMobilePOS), ByRef resultText As String) As Integer
        Return GetDiscountButtonListForTransaction(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, 0, 0, discountButtonList, resultText)
    End Function
    ''' <summary>
    ''' Returns the discount buttons offered for a transaction key. resultText is cleared before the
    ''' call, so only text set by the manager comes back.
    ''' </summary>
    Public Shared Function GetDiscountButtonListForTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef discountButtonList As List(Of Data_DiscountButtonForMobilePOS), ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        resultText = ""
        Dim resultID As Integer
        manTran.WebService_GetDiscountButtonList(transactionID, computerID, discountButtonList, resultID, resultText)

        Return resultID
    End Function

    ''' <summary>
    ''' Previews promotions without committing them. Each promotion ID is repeated once per coupon
    ''' requested, every copy is tagged with the reference "TempPromotion", and the manager is
    ''' called with the temporary flag set to True.
    ''' </summary>
    Public Shared Function AppliedTempDiscountForDisplayTransactionSummary(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal promotionID() As Integer, ByVal numberOfCoupon() As Integer, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        ' Both arrays start with zero length (upper bound -1) and grow one slot at a time, so
        ' index k of promIDTemp always pairs with index k of refNoTemp.
        Dim promIDTemp(-1) As Integer
        Dim refNoTemp(-1) As String
        ' Worked example: promotionID {5, 7} with numberOfCoupon {2, 1} gives promIDTemp {5, 5, 7}
        ' and three "TempPromotion" references. A count of 0 or less adds nothing for that
        ' promotion. numberOfCoupon needs at least as many elements as promotionID.
        For i As Integer = 0 To promotionID.Length - 1
            For j As Integer = 0 To numberOfCoupon(i) - 1
                ' ReDim Preserve with the current Length as the new upper bound adds exactly one
                ' element. For example, Length 2 becomes upper bound 2, which is Length 3.
                ReDim Preserve promIDTemp(promIDTemp.Length)
                promIDTemp(promIDTemp.Length - 1) = promotionID(i)
                ReDim Preserve refNoTemp(refNoTemp.Length)
                refNoTemp(refNoTemp.Length - 1) = "TempPromotion"
            Next
        Next

        Dim resultID As Integer
        ' The True argument marks the application as temporary. The refreshed transDetail and
        ' tableInfo show the preview totals.
        manTran.WebService_AppliedPromotionToTransaction(transactionID, computerID, promIDTemp, refNoTemp, True, transDetail, tableInfo, resultID, resultText)
        Return resultID
    End Function

    ''' <summary>
    ''' Applies promotions for real, with caller-supplied reference numbers matched to promotionID
    ''' by index. The same manager call as the preview is used, but with the temporary flag set to
    ''' False.
    ''' </summary>
    Public Shared Function AppliedDiscountForThisTransaction(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByVal promotionID() As Integer, ByVal referenceNo() As String, ByRef transDetail As Data_TransactionDetail, ByRef tableInfo As Data_TableDetail, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim resultID As Integer
        manTran.WebService_AppliedPromotionToTransaction(transactionID, computerID, promotionID, referenceNo, False, transDetail, tableInfo, resultID, resultText)
        Return resultID
    End Function
#End Region

#Region "Download Data"
    ''' <summary>
    ''' Closes a table through the manager and returns 0 on success or 99 on failure, with the
    ''' manager's text in resultText.
    ''' </summary>
    Public Shared Function CloseTable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal closeTableID As Int32, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        If manTran.CloseTable(closeTableID, resultText) = False Then
            Return 99
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Fills tableList with the tables of a zone that match any of the given statuses. The
    ''' filtering is done by the manager, and a failure returns 99.
    ''' </summary>
    Public Shared Function GetTableList(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByRef tableList As List(Of Data_TableDetail), ByVal zoneID As Integer, ByVal listTableStatus() As TableStatus, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        If manTran.GetTableList(tableList, zoneID, listTableStatus, resultText) = False Then
            Return 99
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Exports the product setup for one shop into a DataSet in the format this service sends out.
    ''' It first pulls the raw product set within a date window, then reshapes it through
    ''' PrepareAllProductSetForWebService. It returns True with an empty resultText on success.
    ''' </summary>
    Public Shared Function ExportProductDataToDataSet(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal exportToShopID As Integer, ByRef dsProductData As DataSet, ByRef resultText As String) As Boolean
        Dim dsProduct As New DataSet

        dsProductData = New DataSet

        Try
            ' Records which shop and day the export was for before any work starts, so a failure
            ' can be matched to its request in the log.
            InsertErrorDetail(dbUtil, conn, "Export Product Data For ShopID = " & exportToShopID & ", CurrentDate = " & Format(currentDate, "dd MM yyyy"))

            ' The export window runs from ten years before to one year after the given date, so
            ' the product set includes old data and entries scheduled for the coming year.
            Dim dateFrom As String = FormatDateForMySQL(currentDate.AddYears(-10))
            Dim dateUpto As String = FormatDateForMySQL(currentDate.AddYears(1))
            Dim AllTableNameList As DataTable = pRoMiSe_ManageData_Class.ExportDataMySQL.ListAllTableName(dbUtil, conn)

            'prepare log data
            dsProduct = pRoMiSe_ManageData_Class.ExportDataMySQL.ExportProductSetToBranch(dbUtil, conn, dsProduct, exportToShopID, dateFrom, dateUpto, "", AllTableNameList, pRoMiSe_ManageData_Class.ManageDataTypeMode.ExportForWebService)

            ' The raw DataSet is reshaped into dsProductData. On failure the method returns False
            ' with the preparer's resultText and skips the final clearing of resultText.
            If ExportDataForMPOS.PrepareAllProductSetForWebService(dbUtil, conn, exportToShopID, dsProduct, dsProductData, resultText) = False Then
                Return False
            End If

        Catch ex As Exception
            ' Any exception resets the output to a new empty DataSet and returns the full
            ' exception text.
            dsProductData = New DataSet
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""

        Return True
    End Function

    ''' <summary>
    ''' Exports promotion data for one shop as a DataSet with two named tables, built from a
    ''' promotion set pulled over the same ten-years-back to one-year-ahead window as the product
    ''' export.
    ''' </summary>
    Public Shared Function ExportPromotionDataToDataSet(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal exportToShopID As Integer, ByRef dsPromotionData As DataSet, ByRef resultText As String) As Boolean
        dsPromotionData = New DataSet
        Dim dsPromotion As New DataSet

        Try
            ' The window bounds are formatted for MySQL before being handed to the export routine.
            Dim dateFrom As String = FormatDateForMySQL(currentDate.AddYears(-10))
            Dim dateUpTo As String = FormatDateForMySQL(currentDate.AddYears(1))
            Dim AllTableNameList As DataTable = pRoMiSe_ManageData_Class.ExportDataMySQL.ListAllTableName(dbUtil, conn)

            'prepare log data
            dsPromotion = pRoMiSe_ManageData_Class.ExportDataMySQL.ExportPromotionSet(dbUtil, conn, dsPromotion, dateFrom, dateUpTo, 1, exportToShopID, AllTableNameList, pRoMiSe_ManageData_Class.ManageDataTypeMode.ExportForWebService)

            Dim dtPromotionPrice As New DataTable
            Dim dtPromotionProduct As New DataTable
            ' Splits the exported promotion set into a price-group table and a product-discount
            ' table. A False result returns without adding either table to the output.
            If ExportDataForMPOS.InitalPromotionAndDiscountDataTable(dsPromotion, dtPromotionPrice, dtPromotionProduct, resultText) = False Then
                Return False
            End If

            ' The tables are named and added in a fixed order: PromotionPriceGroup first, then
            ' PromotionProductDiscount. Consumers can find them by these names.
            dtPromotionPrice.TableName = "PromotionPriceGroup"
            dsPromotionData.Tables.Add(dtPromotionPrice)
            dtPromotionProduct.TableName = "PromotionProductDiscount"
            dsPromotionData.Tables.Add(dtPromotionProduct)
        Catch ex As Exception
            ' An exception discards any tables already added by starting over with a new empty
            ' DataSet.
            dsPromotionData = New DataSet
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Asks the manager to set the customer count of a transaction from its buffet products. It
    ''' returns False with the exception text when the call throws, and True with an empty
    ''' resultText otherwise.
    ''' </summary>
    Public Shared Function Buffet_SetNoCustomerByBuffetProduct(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef resultText As String) As Boolean
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Try
            ' The manager call returns nothing, so only an exception counts as failure here.
            manTran.WebService_Buffet_SetNoOfCustomerByBuffetProduct(transactionID, computerID)
        Catch ex As Exception
            resultText = ex.ToString
            Return False
        End Try

        resultText = ""
        Return True
    End Function

#Region "Display LastOrder For CheckerProcess"
    ''' <summary>
    ''' Convenience overload that lists the process data of every order on the table by passing True
    ''' for isListAllProcessDataInThisTable.
    ''' </summary>
    Public Shared Function ListLastOrderDetailAndCheckerProcessFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableID As Int32, ByRef orderDetailAndProcessList As List(Of Data_OrderAndProcessDetail), ByRef resultText As String) As Integer
        Return ListLastOrderDetailAndCheckerProcessFromTableID(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID, tableID, True, orderDetailAndProcessList, resultText)
    End Function
    ''' <summary>
    ''' Lists the latest transaction's orders on a table together with their checker-process state.
    ''' The flag controls how much process data for that table is included, and the manager returns
    ''' the code.
    ''' </summary>
    Public Shared Function ListLastOrderDetailAndCheckerProcessFromTableID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableID As Int32, ByVal isListAllProcessDataInThisTable As Boolean, ByRef orderDetailAndProcessList As List(Of Data_OrderAndProcessDetail), ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim resultID As Integer
        manTran.WebService_GetLastTransactionOrderAndProcessListFromTableID(tableID, isListAllProcessDataInThisTable, orderDetailAndProcessList, resultID, resultText)
        Return resultID
    End Function
    ''' <summary>
    ''' Transaction-key counterpart of the table-based listing. It returns the orders and
    ''' checker-process state of one specific transaction.
    ''' </summary>
    Public Shared Function ListOrderDetailAndCheckerProcessFromTransactionID(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transactionID As Int32, ByVal computerID As Int32, ByRef orderDetailAndProcessList As List(Of Data_OrderAndProcessDetail), ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim resultID As Integer
        manTran.WebService_GetTransactionOrderAndProcessListFromTransactionID(transactionID, computerID, orderDetailAndProcessList, resultID, resultText)
        Return resultID
    End Function
#End Region

#Region "Table BarCode"
    ''' <summary>
    ''' Resolves a table barcode to its table and current transaction with order and process detail,
    ''' all produced by the manager in a single structure.
    ''' </summary>
    Public Shared Function TableBarCode_GetTransactionDetailAndCheckerProcess(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal tableBarCode As String, ByRef tableBarCodeTransactionOrderAndProcessDetail As Data_TableBarCodeAndTransactionOrderDetail, ByRef resultText As String) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Dim resultID As Integer
        manTran.WebService_GetTableBarCodeAndTransactionOrderDetail(tableBarCode, tableBarCodeTransactionOrderAndProcessDetail, resultID, resultText)
        Return resultID
    End Function
#End Region

    ''' <summary>
    ''' Returns the manager's current process-order number for a table barcode within a transaction.
    ''' The number itself is returned, not a status code, and there is no resultText.
    ''' </summary>
    Public Shared Function TableBarCode_GetCurrentNoForProcessOrder(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal currentDate As Date, ByVal fromShopID As Int32, ByVal fromComputerID As Int32, ByVal staffID As Int32, ByVal transID As Integer, ByVal transComID As Integer, ByVal tableBarCodeID As Integer) As Integer
        Dim clsVariable As New ClassGlobalVariable(dbUtil, conn, currentDate, fromShopID, fromComputerID, staffID)
        Dim manTran As New POSMainManageTransaction.POSMainManageTransaction(dbUtil, conn, True)

        Return manTran.WebService_GetCurrentNoOfProcessOrderFromTableBarCodeID(transID, transComID, tableBarCodeID)
    End Function

#Region "NotOrderTogether"
    ''' <summary>
    ''' Checks whether the products in checkForGroupOfProductID may be ordered together. It first
    ''' checks the group against itself, then checks it against the products already ordered in the
    ''' transaction. It returns False with a message naming the first conflicting pair found, and
    ''' True with an empty resultText when neither check finds a conflict.
    ''' </summary>
    Public Shared Function CheckValidNotOrderTogether(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal transID As Integer, ByVal transComID As Integer, ByVal checkForGroupOfProductID As String, ByRef resultText As String) As Boolean
        Try
            'เช็คทั้งสองเคส คือ product ที่อยู่ใน group สามารถ order พร้อมกันได้ และไม่สามารถ order พร้อมกันได้
            Dim dtTemp As DataTable = NotOrderTogether_GetProductCanNotOrderTogetherWithGroupOfProduct(dbUtil, conn, checkForGroupOfProductID, checkForGroupOfProductID)
            ' The same group string is passed as both arguments, so this query looks for conflicts
            ' within the new group itself. Only the first conflicting row is reported.
            If dtTemp.Rows.Count > 0 Then
                resultText = "Not allow to order  " & dtTemp.Rows(0).Item("ProductName") & " " & "with" & " " & dtTemp.Rows(0).Item("ForOrderProductName")
                Return False
            End If

            ' The second check compares the new group with the orders already recorded for this
            ' transaction key, so a conflict with something ordered earlier is also caught.
            dtTemp = NotOrderTogether_ListProductCanNotOrderTogetherWithThisProductFromOrderDetailFront(dbUtil, conn, transID, transComID, checkForGroupOfProductID)
            If dtTemp.Rows.Count > 0 Then
                resultText = "Not allow to order  " & dtTemp.Rows(0).Item("NotOrderProductName") & " " & "with" & " " & dtTemp.Rows(0).Item("ProductName")
                Return False
            End If
        Catch ex As Exception
            ' Exceptions return False and are also logged, so a failing check blocks the order
            ' rather than letting it through.
            resultText = ex.ToString
            InsertErrorDetail(dbUtil, conn, "WebManageTransaction : Check Valid Order Together Failed : " & resultText)
            Return False
        End Try

        resultText = ""
        Return True
    End Function
#End Region

End Class
