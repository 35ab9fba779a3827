' Stands in for the suite's FrontUtil library: the front program's session (date, language, shop,
' computer, staff, settings, receipt printer) and its language texts.
Imports POSMySQL.POSControl

Namespace FrontUtil

    Public Class clsUtilData
        Public Shared POSCurrentDate As Date
        Public Shared POSLangID As Integer = 1
        Public Shared POSMainProperty As DataRow
        Public Shared POSComputerProperty As DataRow
        Public Shared POSShopProperty As DataRow
        Public Shared POSShopVAT As Decimal
        Public Shared POSStaffData As DataRow
        Public Shared POSFrontSetting As New Dictionary(Of String, String)
        Public Shared POSReceiptPrinter As New PrinterSettings

        Private Shared Function FirstRow(ByVal dt As DataTable) As DataRow
            If dt.Rows.Count = 0 Then Return dt.NewRow
            Return dt.Rows(0)
        End Function

        Public Shared Sub SetPOSMainProperty(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection)
            POSMainProperty = FirstRow(dbUtil.List("SELECT * FROM ProgramProperty ORDER BY ProgramID LIMIT 1", conn))
        End Sub

        ''' <summary>Loads the computer's row; payment types are all available to it.</summary>
        Public Shared Sub SetPOSComputerPropertyAndPaymentAvailable(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal computerID As Integer, ByVal staffID As Integer)
            POSComputerProperty = FirstRow(dbUtil.List("SELECT * FROM ComputerName WHERE ComputerID = @p0", conn, computerID))
            If IsDBNull(POSComputerProperty("ComputerID")) Then
                POSComputerProperty("ComputerID") = computerID
                POSComputerProperty("PrintToKitchen") = 0
            End If
        End Sub

        Public Shared Sub SetShopPropertyAndOperateTimeVAT(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal shopID As Integer, ByVal computerID As Integer)
            POSShopProperty = FirstRow(dbUtil.List("SELECT s.*, c.CompanyVAT FROM ShopData s LEFT JOIN CompanyProfile c ON c.CompanyID = s.ShopID WHERE s.ShopID = @p0", conn, shopID))
            POSShopProperty("ShopID") = shopID
            POSShopVAT = If(IsDBNull(POSShopProperty("CompanyVAT")), 0D, CDec(POSShopProperty("CompanyVAT")))
        End Sub

        Public Shared Sub SetStaffDetail(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal staffID As Integer)
            POSStaffData = FirstRow(dbUtil.List("SELECT * FROM Staffs WHERE StaffID = @p0", conn, staffID))
            POSStaffData("StaffID") = staffID
        End Sub

        ''' <summary>Reads the front settings, one element each under the root of the XML file. A missing
        ''' file leaves the settings that are there.</summary>
        Public Shared Sub InitailProgramFrontVariable(ByVal xmlConfigFilePath As String, ByVal loadComputer As Boolean, ByVal loadReceipt As Boolean, ByVal loadPayment As Boolean, ByVal loadPrintBill As Boolean, ByVal loadJobOrder As Boolean)
            If xmlConfigFilePath = "" OrElse Not IO.File.Exists(xmlConfigFilePath) Then Exit Sub
            Dim doc As New Xml.XmlDocument
            doc.Load(xmlConfigFilePath)
            For Each node As Xml.XmlNode In doc.DocumentElement.ChildNodes
                If node.NodeType = Xml.XmlNodeType.Element Then POSFrontSetting(node.Name) = node.InnerText
            Next
        End Sub

        Public Shared Function PrintDocumentDefaultPrinter(ByVal settings As PrinterSettings) As String
            Return New PrinterSettings().PrinterName
        End Function

        Friend Shared ReadOnly Property POSComputerID As Integer
            Get
                Return CInt(POSComputerProperty("ComputerID"))
            End Get
        End Property
    End Class

    ''' <summary>Texts in the language of clsUtilData.POSLangID, from an XML file of
    ''' &lt;Text LangID="" GroupID="" TextID=""&gt; elements.</summary>
    Public Class POSLanguageFunction
        Public Shared LanguageXMLFile As String = ""

        Public Shared Function GetLanguageText(ByVal groupID As Integer, ByVal textID As Integer, ByVal defaultText As String) As String
            If LanguageXMLFile = "" OrElse Not IO.File.Exists(LanguageXMLFile) Then Return defaultText
            Dim doc As New Xml.XmlDocument
            doc.Load(LanguageXMLFile)
            Dim node As Xml.XmlNode = doc.SelectSingleNode(String.Format("//Text[@LangID='{0}' and @GroupID='{1}' and @TextID='{2}']", clsUtilData.POSLangID, groupID, textID))
            If node Is Nothing Then Return defaultText
            Return node.InnerText
        End Function
    End Class

End Namespace
