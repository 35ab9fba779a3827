''' <summary>
''' Checks bill printing, kitchen job orders, order summaries and checker-process lists of
''' POSWebManageTransaction on transaction 1, seeded with two Rice (product 1) and one Soup (product
''' 2). A bill sent to a real printer is read back by polling the PDF folder in the user profile for
''' a file that was not there before and converting it to text with pdftotext. These tests therefore
''' need a printer that writes PDFs into that folder and pdftotext on the path. The other tests
''' inspect printer lines or summaries returned by reference, and PrintCount reads PrintBillCount to
''' show which calls count as a print.
''' </summary>
Public Class PrintKitchenTests
    Inherits DbTest

    ''' <summary>
    ''' Order IDs kept from the constructor, for tests that must change one order, such as marking
    ''' it served.
    ''' </summary>
    Private riceID, soupID As Integer

    Public Sub New()
        OpenTransaction(1, 1)
        riceID = AddOrder(1, 1, 2)
        soupID = AddOrder(1, 2, 1)
    End Sub

    ''' <summary>
    ''' Polls up to 120 times at half-second gaps, about a minute, for a PDF missing from the before
    ''' snapshot. The one-second pause lets the printer finish writing, and "-" sends pdftotext's
    ''' text to standard output. If no file appears, it returns an empty string and the Contains
    ''' checks fail.
    ''' </summary>
    Private Shared Function NewPdf(ByVal before As String()) As String
        For i As Integer = 1 To 120
            Dim added = PdfFiles().Except(before).ToArray()
            If added.Length > 0 Then
                Threading.Thread.Sleep(1000)
                Dim text As New Diagnostics.ProcessStartInfo("pdftotext", """" & added(0) & """ -") With {.UseShellExecute = False, .RedirectStandardOutput = True}
                Return Diagnostics.Process.Start(text).StandardOutput.ReadToEnd()
            End If
            Threading.Thread.Sleep(500)
        Next
        Return ""
    End Function

    Private Shared Function PdfFiles() As String()
        Dim pdfFolder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' A missing folder counts as holding no files, so the Except in NewPdf still works when
        ' nothing has printed there yet.
        Return If(IO.Directory.Exists(pdfFolder), IO.Directory.GetFiles(pdfFolder, "*.pdf"), New String() {})
    End Function

    Private Function PrintCount() As Integer
        Return CInt(Scalar("SELECT PrintBillCount FROM OrderTransactionFront WHERE TransactionID = 1"))
    End Function

    <Fact>
    Public Sub BillComesOutOfThePdfPrinterAndIsCounted()
        ' A printer ID of -1 is expected to succeed without printing, leaving PrintBillCount at 0.
        Assert.Equal(0, POSWebManageTransaction.PrintBillDetail(Db, Conn, Today, 1, 1, 1, "", -1, 1, 1, "", Nothing, ResultText))
        Assert.Equal(0, PrintCount())

        ' The snapshot must come before the print call; taken afterwards, it would already include
        ' the new bill.
        Dim before As String() = PdfFiles()
        Assert.Equal(0, POSWebManageTransaction.PrintBillDetail(Db, Conn, Today, 1, 1, 1, "", 0, 1, 1, "", Nothing, ResultText))
        Dim text As String = NewPdf(before)
        Assert.Contains("Test Shop", text)
        Assert.Contains("Rice", text)
        Assert.Contains("Total", text)
        ' 130.00 is two Rice at 50 plus one Soup at 30, the figures the bill-list test reads line
        ' by line.
        Assert.Contains("130.00", text)
        Assert.Equal(1, PrintCount())

        ' A reprint needs a reason; a printer ID with no row uses the default printer.
        Assert.NotEqual(0, POSWebManageTransaction.PrintBillDetail(Db, Conn, Today, 1, 1, 1, "", 7, 1, 1, "", Nothing, ResultText))
        Assert.Equal(1, PrintCount())
        ' The refused reprint above left the count at 1; only the reprint given a reason raises it
        ' to 2.
        Assert.Equal(0, POSWebManageTransaction.PrintBillDetail(Db, Conn, Today, 1, 1, 1, "", 7, 1, 1, "guest copy", Nothing, ResultText))
        Assert.Equal(2, PrintCount())
    End Sub

    <Fact>
    Public Sub BillByPrinterNameUsesThatPrinter()
        ' With a row for printer 3, its name, PDF, is expected on the shared receipt-printer
        ' settings read below.
        Exec("INSERT INTO Printers VALUES (3, 'PDF')")
        Assert.Equal(0, POSWebManageTransaction.PrintBillDetail(Db, Conn, Today, 1, 1, 1, "", 3, 1, 1, "", Nothing, ResultText))
        Assert.Equal("PDF", FrontUtil.clsUtilData.POSReceiptPrinter.PrinterName)
        Assert.Equal(1, PrintCount())
    End Sub

    <Fact>
    Public Sub ReprintNeedsAuthorizing()
        ' At PrintBillCount 0 no authorizing is needed; at 1 a reprint is refused with a message
        ' asking for a reason, and the unknown ID 2 gives 99.
        Assert.Equal(0, POSWebManageTransaction.CheckAuthorizeForPrintBillDetail(Db, Conn, Today, 1, 1, 1, 1, 1, ResultText))
        Exec("UPDATE OrderTransactionFront SET PrintBillCount = 1")
        Assert.NotEqual(0, POSWebManageTransaction.CheckAuthorizeForPrintBillDetail(Db, Conn, Today, 1, 1, 1, 1, 1, ResultText))
        Assert.Contains("reason", ResultText)
        Assert.Equal(99, POSWebManageTransaction.CheckAuthorizeForPrintBillDetail(Db, Conn, Today, 1, 1, 1, 2, 1, ResultText))
    End Sub

    <Fact>
    Public Sub BillListBecomesPrinterLinesInOrder()
        Dim lines As List(Of PrintDataListToPrinter_Data) = Nothing
        ' The nine lines run: shop name across the page, a two-column line, a dotted rule, one
        ' three-column line per order, another rule, two two-column lines ending with Total, and a
        ' blank line.
        Assert.Equal(0, POSWebManageTransaction.RetrievePrintBillDetailList(Db, Conn, Today, 1, 1, 1, "", 1, 1, "", Nothing, lines, ResultText))
        Assert.Equal({PrintLineKind.AcrossPage, PrintLineKind.TwoColumn, PrintLineKind.DotLine, PrintLineKind.ThreeColumn, PrintLineKind.ThreeColumn,
                      PrintLineKind.DotLine, PrintLineKind.TwoColumn, PrintLineKind.TwoColumn, PrintLineKind.BlankLine}, lines.Select(Function(l) l.Kind).ToArray())
        Assert.Equal("Test Shop", lines(0).CenterText)
        ' Order lines put the quantity left, the name in the centre and the price right: 2 × 50 =
        ' 100.00.
        Assert.Equal({"2", "Rice", "100.00"}, {lines(3).LeftText, lines(3).CenterText, lines(3).RightText})
        Assert.Equal({"Total", "130.00"}, {lines(7).LeftText, lines(7).RightText})
        ' Retrieving the lines, without any printer, still counts as one print.
        Assert.Equal(1, PrintCount())
    End Sub

    <Fact>
    Public Sub JobOrdersAreGroupedThenMarkedSent()
        Dim slips() As List(Of PrintDataListToPrinter_Data) = Nothing
        Dim groupNo As String = ""
        Assert.Equal(0, POSWebManageTransaction.JobOrder_RetrievePrintJobOrderSummaryList(Db, Conn, Today, 1, 1, 1, "", 1, 1, slips, groupNo, ResultText))
        Assert.Equal("1", groupNo)
        Assert.Equal({"Rice", "Soup"}, slips(0).Where(Function(l) l.Kind = PrintLineKind.ThreeColumn).Select(Function(l) l.CenterText).ToArray())
        ' Only the group number just retrieved may be confirmed; "8" gives 99 and leaves the
        ' orders unsent.
        Assert.Equal(99, POSWebManageTransaction.JobOrder_MoveJobOrderSummaryAfterFinishPrint(Db, Conn, Today, 1, 1, 1, "", 1, 1, "8", ResultText))
        Assert.Equal(0, POSWebManageTransaction.JobOrder_MoveJobOrderSummaryAfterFinishPrint(Db, Conn, Today, 1, 1, 1, "", 1, 1, groupNo, ResultText))

        POSWebManageTransaction.JobOrder_RetrievePrintJobOrderSummaryList(Db, Conn, Today, 1, 1, 1, "", 1, 1, slips, groupNo, ResultText)
        ' Once confirmed, the sent orders are not offered again, so no slips come back.
        Assert.Empty(slips)
        AddOrder(1, 1, 1)
        POSWebManageTransaction.JobOrder_RetrievePrintJobOrderSummaryList(Db, Conn, Today, 1, 1, 1, "", 1, 1, slips, groupNo, ResultText)
        ' Only the newly added Rice order forms a slip line.
        Assert.Equal(1, slips(0).Where(Function(l) l.Kind = PrintLineKind.ThreeColumn).Count())
        ' An unknown ID, 5, gives 99.
        Assert.Equal(99, POSWebManageTransaction.JobOrder_RetrievePrintJobOrderSummaryList(Db, Conn, Today, 1, 1, 1, "", 5, 1, slips, groupNo, ResultText))
    End Sub

    <Fact>
    Public Sub OrderSummariesByNameAndByTime()
        ' Rice now totals three, merged into one by-name line of quantity 3 and price 150. Soup's
        ' time is moved an hour back, so the by-time list starts with it.
        AddOrder(1, 1, 1)
        Exec("UPDATE OrderDetailFront SET OrderTime = @p0 WHERE OrderDetailID = @p1", Today.AddHours(-1), soupID)
        Dim summary As List(Of Data_DisplayOrderSummary) = Nothing
        Assert.Equal(0, POSWebManageTransaction.DisplaySummaryOrderListByOrderName(Db, Conn, Today, 1, 1, 1, 1, 1, summary, ResultText))
        Assert.Equal({"Rice", "Soup"}, summary.Select(Function(s) s.ProductName).ToArray())
        Assert.Equal({3D, 150D}, {summary(0).Amount, summary(0).TotalPrice})
        Assert.Equal(0, POSWebManageTransaction.DisplaySummaryOrderListByOrderTime(Db, Conn, Today, 1, 1, 1, 1, 1, summary, ResultText))
        Assert.Equal("Soup", summary(0).ProductName)
        ' An unknown ID, 3, gives 10000 in both summary calls, not 99.
        Assert.Equal(10000, POSWebManageTransaction.DisplaySummaryOrderListByOrderName(Db, Conn, Today, 1, 1, 1, 3, 1, summary, ResultText))
        Assert.Equal(10000, POSWebManageTransaction.DisplaySummaryOrderListByOrderTime(Db, Conn, Today, 1, 1, 1, 3, 1, summary, ResultText))
    End Sub

    <Fact>
    Public Sub CheckerProcessListsOfTableAndTransaction()
        ' Rice is marked served and ordered an hour earlier, so it lists first.
        Exec("UPDATE OrderDetailFront SET OrderTime = @p0, ProcessStatus = 2 WHERE OrderDetailID = @p1", Today.AddHours(-1), riceID)
        Dim list As List(Of Data_OrderAndProcessDetail) = Nothing
        Assert.Equal(0, POSWebManageTransaction.ListLastOrderDetailAndCheckerProcessFromTableID(Db, Conn, Today, 1, 1, 1, 1, list, ResultText))
        Assert.Equal({riceID, soupID}, list.Select(Function(o) o.iOrderID).ToArray())
        Assert.Equal(2, list(0).iProcessStatus)
        ' The overload given False leaves out the served Rice order.
        POSWebManageTransaction.ListLastOrderDetailAndCheckerProcessFromTableID(Db, Conn, Today, 1, 1, 1, 1, False, list, ResultText)
        Assert.Equal({soupID}, list.Select(Function(o) o.iOrderID).ToArray())
        ' Table 2 has no open transaction, giving 99.
        Assert.Equal(99, POSWebManageTransaction.ListLastOrderDetailAndCheckerProcessFromTableID(Db, Conn, Today, 1, 1, 1, 2, list, ResultText))

        Assert.Equal(0, POSWebManageTransaction.ListOrderDetailAndCheckerProcessFromTransactionID(Db, Conn, Today, 1, 1, 1, 1, 1, list, ResultText))
        Assert.Equal(2, list.Count)
        Assert.Equal(99, POSWebManageTransaction.ListOrderDetailAndCheckerProcessFromTransactionID(Db, Conn, Today, 1, 1, 1, 4, 1, list, ResultText))
    End Sub

    <Fact>
    Public Sub TableBarCodeLeadsToTableTransactionAndOrdersInProcess()
        ' Barcode 6, QR-T1, points at table 1, transaction 1 and computer 1, as read back below;
        ' both orders are tied to it.
        Exec("INSERT INTO TableBarCode VALUES (6, 'QR-T1', 1, 1, 1)")
        Exec("UPDATE OrderDetailFront SET TableBarCodeID = 6")
        Exec("UPDATE OrderDetailFront SET ProcessStatus = 2 WHERE OrderDetailID = @p0", riceID)
        Dim detail As Data_TableBarCodeAndTransactionOrderDetail = Nothing
        Assert.Equal(0, POSWebManageTransaction.TableBarCode_GetTransactionDetailAndCheckerProcess(Db, Conn, Today, 1, 1, 1, "QR-T1", detail, ResultText))
        Assert.Equal({6, 1, 1, 1}, {detail.iTableBarCodeID, detail.TableInfo.iTableID, detail.iTransactionID, detail.iComputerID})
        Assert.Equal({2, 0}, detail.OrderList.Select(Function(o) o.iProcessStatus).ToArray())
        Assert.Equal(99, POSWebManageTransaction.TableBarCode_GetTransactionDetailAndCheckerProcess(Db, Conn, Today, 1, 1, 1, "QR-X", detail, ResultText))
        Assert.Equal(1, POSWebManageTransaction.TableBarCode_GetCurrentNoForProcessOrder(Db, Conn, Today, 1, 1, 1, 1, 1, 6))
    End Sub
End Class
