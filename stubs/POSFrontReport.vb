' Stands in for the suite's POSFrontReport library: the order summaries that the front shows.
Imports POSMySQL.POSControl
Imports POSTypeClass

Namespace POSFrontReport

    Public Class POSDisplayFrontReport
        Private ReadOnly dbUtil As CDBUtil
        Private ReadOnly conn As MySqlConnection

        Public Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal staffData As DataRow)
            Me.dbUtil = dbUtil
            Me.conn = conn
        End Sub

        Public Function GetOrderSummaryListByOrderName(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal isLiveOrderOnly As Boolean, ByRef summaryOrderList As List(Of Data_DisplayOrderSummary), ByRef resultText As String) As Boolean
            Return GetOrderSummaryList(transactionID, computerID, isLiveOrderOnly, False, summaryOrderList, resultText)
        End Function

        Public Function GetOrderSummaryListByTime(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal isLiveOrderOnly As Boolean, ByRef summaryOrderList As List(Of Data_DisplayOrderSummary), ByRef resultText As String) As Boolean
            Return GetOrderSummaryList(transactionID, computerID, isLiveOrderOnly, True, summaryOrderList, resultText)
        End Function

        ''' <summary>The orders summed by product name, or by order time and product name.</summary>
        Private Function GetOrderSummaryList(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal isLiveOrderOnly As Boolean, ByVal isByTime As Boolean, ByRef summaryOrderList As List(Of Data_DisplayOrderSummary), ByRef resultText As String) As Boolean
            If dbUtil.List("SELECT TransactionID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID).Rows.Count = 0 Then
                resultText = "Transaction not found."
                Return False
            End If
            Dim groupBy As String = If(isByTime, "d.OrderTime, p.ProductName", "p.ProductName")
            summaryOrderList = New List(Of Data_DisplayOrderSummary)
            For Each row As DataRow In dbUtil.List("SELECT " & If(isByTime, "d.OrderTime", "MIN(d.OrderTime)") & " AS OrderTime, p.ProductName, SUM(d.Amount) AS Amount, SUM(d.Amount * d.PricePerUnit) AS TotalPrice " &
                                                   "FROM OrderDetailFront d JOIN Products p ON p.ProductID = d.ProductID WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND (d.IsVoid = 0 OR @p2 = 0) " &
                                                   "GROUP BY " & groupBy & " ORDER BY " & groupBy, conn, transactionID, computerID, isLiveOrderOnly).Rows
                summaryOrderList.Add(New Data_DisplayOrderSummary With {.OrderTime = CDate(row("OrderTime")), .ProductName = CStr(row("ProductName")), .Amount = CDec(row("Amount")), .TotalPrice = CDec(row("TotalPrice"))})
            Next
            resultText = ""
            Return True
        End Function
    End Class

End Namespace
