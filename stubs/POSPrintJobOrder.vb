' Stands in for the suite's POSPrintJobOrder library: job orders for the kitchen. Orders not yet
' sent get a print-group number; the finished group is marked sent.
Imports POSMySQL.POSControl
Imports POSTypeClass

Namespace POSPrintJobOrder

    Public Class POSPrintJobOrder
        Private ReadOnly dbUtil As CDBUtil
        Private ReadOnly conn As MySqlConnection

        Public Sub New(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal isWebService As Boolean)
            Me.dbUtil = dbUtil
            Me.conn = conn
        End Sub

        Private Function GroupLines(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal groupOfPrintNo As String) As List(Of PrintDataListToPrinter_Data)
            Dim font As New Font(FontFamily.GenericMonospace, 9)
            Dim lines As New List(Of PrintDataListToPrinter_Data)
            Dim dt As DataTable = dbUtil.List("SELECT d.Amount, p.ProductName, d.SeatID, t.TableName FROM OrderDetailFront d JOIN OrderTransactionFront o ON o.TransactionID = d.TransactionID AND o.ComputerID = d.ComputerID " &
                                              "LEFT JOIN Products p ON p.ProductID = d.ProductID LEFT JOIN TableNo t ON t.TableID = o.TableID " &
                                              "WHERE d.TransactionID = @p0 AND d.ComputerID = @p1 AND d.JobOrderGroupNo = @p2 AND d.JobOrderGroupNo > 0 AND d.IsVoid = 0 ORDER BY d.OrderDetailID",
                                              conn, transactionID, computerID, groupOfPrintNo)
            If dt.Rows.Count = 0 Then Return lines
            lines.Add(PrintDataListToPrinter_Data.NewPrintReceiptDataForPrintAcrossPage("Table " & CStr(dt.Rows(0)("TableName")), font))
            lines.Add(PrintDataListToPrinter_Data.NewPrintReceiptDataFor2Column("Job order", groupOfPrintNo, font))
            lines.Add(PrintDataListToPrinter_Data.NewPrintReceiptDataForDotLine(font))
            For Each row As DataRow In dt.Rows
                lines.Add(PrintDataListToPrinter_Data.NewPrintReceiptDataFor3Column(CDec(row("Amount")).ToString("0.##"), CStr(row("ProductName")), "Seat " & CStr(row("SeatID")), font))
            Next
            Return lines
        End Function

        Public Function WebService_GetOrderSummaryPriceListFromDB(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal fromComputerID As Integer, ByRef printJobOrderSummaryList() As List(Of PrintDataListToPrinter_Data), ByRef groupOfPrintNo As String, ByRef resultText As String) As Boolean
            If dbUtil.List("SELECT TransactionID FROM OrderTransactionFront WHERE TransactionID = @p0 AND ComputerID = @p1", conn, transactionID, computerID).Rows.Count = 0 Then
                resultText = "Transaction not found."
                Return False
            End If
            groupOfPrintNo = CStr(dbUtil.List("SELECT IFNULL(MAX(JobOrderGroupNo), 0) + 1 FROM OrderDetailFront", conn).Rows(0)(0))
            dbUtil.sqlExecute("UPDATE OrderDetailFront SET JobOrderGroupNo = @p0 WHERE TransactionID = @p1 AND ComputerID = @p2 AND IsVoid = 0 AND JobOrderSent = 0", conn, groupOfPrintNo, transactionID, computerID)
            Dim lines As List(Of PrintDataListToPrinter_Data) = GroupLines(transactionID, computerID, groupOfPrintNo)
            printJobOrderSummaryList = If(lines.Count = 0, New List(Of PrintDataListToPrinter_Data)() {}, {lines})
            resultText = ""
            Return True
        End Function

        Public Function WebService_MoveFinishJobOrderToRealTable(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal fromComputerID As Integer, ByVal groupOfPrintNo As String, ByRef resultText As String) As Boolean
            If dbUtil.sqlExecute("UPDATE OrderDetailFront SET JobOrderSent = 1 WHERE TransactionID = @p0 AND ComputerID = @p1 AND JobOrderGroupNo = @p2 AND JobOrderGroupNo > 0 AND JobOrderSent = 0",
                                 conn, transactionID, computerID, groupOfPrintNo) = 0 Then
                resultText = "Job order group " & groupOfPrintNo & " not found."
                Return False
            End If
            resultText = ""
            Return True
        End Function

        Public Function WebService_PrintJobOrderToPrinterName(ByVal transactionID As Integer, ByVal computerID As Integer, ByVal fromComputerID As Integer, ByVal groupOfPrintNo As String, ByVal printToPrinterName As String, ByRef resultText As String) As Boolean
            Dim lines As List(Of PrintDataListToPrinter_Data) = GroupLines(transactionID, computerID, groupOfPrintNo)
            If lines.Count = 0 Then
                resultText = "Job order group " & groupOfPrintNo & " not found."
                Return False
            End If
            Dim settings As New PrinterSettings
            settings.PrinterName = printToPrinterName
            PrintLines(lines.ConvertAll(Function(line) New String() {line.LeftText, line.CenterText, line.RightText}), settings, "Job order " & groupOfPrintNo)
            resultText = ""
            Return True
        End Function
    End Class

End Namespace
