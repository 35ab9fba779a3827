' Stands in for the suite's POSTypeClass library: the data classes and codes that the facade and
' the other stand-ins hand to each other.

Namespace POSTypeClass

    Public Enum TransactionStatus
        TransactionOpen = 1
        TransactionPaid = 2
        TransactionCancel = 3
        TransactionPaid_But_Not_Finished_All_Order = 4
    End Enum

    Public Enum TableStatus
        TableFree = 0
        TableInUse = 1
        TablePaidWaitForClose = 2
    End Enum

    Public Class Data_POSAuthorize
        Public ReasonID() As Integer
        Public ReasonText As String
    End Class

    Public Class Data_OrderDetail
        Public iOrderID As Integer
        Public iProductID As Integer
        Public ProductName As String
        Public Amount As Decimal
        Public PricePerUnit As Decimal
        Public iProductSetType As Integer
        Public iSeatID As Integer
        Public OrderTime As Date
        Public iProcessStatus As Integer
    End Class

    Public Class Data_TransactionDetail
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public iTableID As Integer
        Public iShopID As Integer
        Public TransactionStatus As TransactionStatus
        Public iMemberID As Integer
        Public iNoCustomer As Integer
        Public iPrintBillCount As Integer
        Public SubTotal As Decimal
        Public Discount As Decimal
        Public OtherIncome As Decimal
        Public GrandTotal As Decimal
        Public PayAmount As Decimal
        Public OrderList As New List(Of Data_OrderDetail)
    End Class

    Public Class Data_TableDetail
        Public iTableID As Integer
        Public TableName As String
        Public iZoneID As Integer
        Public iCombineToTableID As Integer
        Public TableStatus As TableStatus
        Public iTransactionID As Integer
        Public iComputerID As Integer
    End Class

    Public Class Data_OrderAndAmount
        Public iOrderID As Integer
        Public Amount As Decimal
    End Class

    Public Class Data_AddEditOtherIncome
        Public iOtherIncomeID As Integer
        Public Amount As Decimal
    End Class

    Public Class Data_DiscountButtonForMobilePOS
        Public iPromotionID As Integer
        Public ButtonName As String
        Public iPromotionTypeID As Integer
    End Class

    Public Class Data_DisplayOrderSummary
        Public OrderTime As Date
        Public ProductName As String
        Public Amount As Decimal
        Public TotalPrice As Decimal
    End Class

    Public Class Data_OrderAndProcessDetail
        Public iOrderID As Integer
        Public ProductName As String
        Public Amount As Decimal
        Public OrderTime As Date
        Public iProcessStatus As Integer
    End Class

    Public Class Data_TableBarCodeAndTransactionOrderDetail
        Public iTableBarCodeID As Integer
        Public TableInfo As Data_TableDetail
        Public iTransactionID As Integer
        Public iComputerID As Integer
        Public OrderList As List(Of Data_OrderAndProcessDetail)
    End Class

    ''' <summary>One receipt line as the engine builds it; LineType tells the facade how to lay it out.</summary>
    Public Class PrintReceiptOrder_Data
        Public LineType As Integer
        Public LeftText As String = ""
        Public CenterText As String = ""
        Public RightText As String = ""
        Public NameText As String = ""
        Public DefaultFont As Font
        Public IsUnderLine As Boolean

        Public Sub New(ByVal lineType As Integer, ByVal leftText As String, ByVal centerText As String, ByVal rightText As String, ByVal defaultFont As Font)
            Me.LineType = lineType
            Me.LeftText = leftText
            Me.CenterText = centerText
            Me.RightText = rightText
            Me.DefaultFont = defaultFont
        End Sub
    End Class

    Public Enum PrintLineKind
        BlankLine
        ThreeColumn
        TwoColumn
        AcrossPage
        BarCode
        DotLine
        PrintLeft
        PrintRight
        Logo
    End Enum

    ''' <summary>One line for a printer: up to three texts laid out by Kind.</summary>
    Public Class PrintDataListToPrinter_Data
        Public Kind As PrintLineKind
        Public LeftText As String = ""
        Public CenterText As String = ""
        Public RightText As String = ""
        Public PrintFont As Font
        Public IsUnderLine As Boolean

        Private Shared Function NewLine(ByVal kind As PrintLineKind, ByVal font As Font, Optional ByVal leftText As String = "", Optional ByVal centerText As String = "", Optional ByVal rightText As String = "", Optional ByVal isUnderLine As Boolean = False) As PrintDataListToPrinter_Data
            Return New PrintDataListToPrinter_Data With {.Kind = kind, .PrintFont = font, .LeftText = leftText, .CenterText = centerText, .RightText = rightText, .IsUnderLine = isUnderLine}
        End Function

        Public Shared Function NewPrintReceiptDataForBlankLine(ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.BlankLine, font)
        End Function
        Public Shared Function NewPrintReceiptDataFor3Column(ByVal leftText As String, ByVal centerText As String, ByVal rightText As String, ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.ThreeColumn, font, leftText, centerText, rightText)
        End Function
        Public Shared Function NewPrintReceiptDataFor2Column(ByVal leftText As String, ByVal rightText As String, ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.TwoColumn, font, leftText, "", rightText)
        End Function
        Public Shared Function NewPrintReceiptDataForPrintAcrossPage(ByVal text As String, ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.AcrossPage, font, "", text)
        End Function
        Public Shared Function NewPrintReceiptDataForPrintBarCode(ByVal text As String, ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.BarCode, font, "", text)
        End Function
        Public Shared Function NewPrintReceiptDataForDotLine(ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.DotLine, font)
        End Function
        Public Shared Function NewPrintReceiptDataForPrintLeft(ByVal text As String, ByVal font As Font, ByVal isUnderLine As Boolean) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.PrintLeft, font, text, "", "", isUnderLine)
        End Function
        Public Shared Function NewPrintReceiptDataForPrintRight(ByVal text As String, ByVal font As Font, ByVal isUnderLine As Boolean) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.PrintRight, font, "", "", text, isUnderLine)
        End Function
        Public Shared Function NewPrintReceiptDataForLogo(ByVal font As Font) As PrintDataListToPrinter_Data
            Return NewLine(PrintLineKind.Logo, font)
        End Function
    End Class

    ''' <summary>Draws lines of left, center and right text on a printer with PrintDocument.</summary>
    Friend Module PrintTextLines
        Friend Sub PrintLines(ByVal lines As List(Of String()), ByVal settings As PrinterSettings, ByVal documentName As String)
            Dim doc As New PrintDocument
            doc.PrinterSettings = settings
            doc.DocumentName = documentName
            AddHandler doc.PrintPage, Sub(sender As Object, e As PrintPageEventArgs)
                                          Using font As New Font(FontFamily.GenericMonospace, 9)
                                              Dim y As Single = e.MarginBounds.Top
                                              Dim width As Single = e.MarginBounds.Width
                                              For Each line As String() In lines
                                                  e.Graphics.DrawString(line(0), font, Brushes.Black, e.MarginBounds.Left, y)
                                                  e.Graphics.DrawString(line(1), font, Brushes.Black, e.MarginBounds.Left + width / 3, y)
                                                  e.Graphics.DrawString(line(2), font, Brushes.Black, e.MarginBounds.Left + width * 2 / 3, y)
                                                  y += font.GetHeight(e.Graphics)
                                              Next
                                          End Using
                                      End Sub
            doc.Print()
        End Sub
    End Module

End Namespace
