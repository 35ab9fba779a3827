' Builds the per-session POS context: the constructor keeps the database helper, connection and
' staff ID, writes the current date into clsUtilData, runs its main, computer, shop and staff
' setters, then sets the language file.
Imports POSMySQL.POSControl, MySql.Data.MySqlClient, FrontUtil, WebManageTransaction.WebManageModule

Friend Class ClassGlobalVariable

    Friend POSDBUtil As CDBUtil
    Friend POSConn As MySqlConnection

    Friend POSStaffID As Integer

    Public Sub New(ByVal dbUtil As CDBUtil, ByVal objCnn As MySqlConnection, ByVal currentDate As Date, ByVal shopID As Integer, ByVal comID As Integer, ByVal staffID As Integer)

        POSDBUtil = dbUtil
        POSConn = objCnn

        POSStaffID = staffID

        clsUtilData.POSCurrentDate = currentDate

        ' Must precede the language call at the end, which reads LanguageXMLFile from
        ' clsUtilData.POSMainProperty.
        clsUtilData.SetPOSMainProperty(POSDBUtil, POSConn)
        clsUtilData.SetPOSComputerPropertyAndPaymentAvailable(POSDBUtil, POSConn, comID, staffID)
        clsUtilData.SetShopPropertyAndOperateTimeVAT(POSDBUtil, POSConn, shopID, comID)
        If clsUtilData.POSComputerProperty("PrintToKitchen") <> 0 Then
        End If
        clsUtilData.SetStaffDetail(POSDBUtil, POSConn, staffID)

        '------------------------------ Language File 

        SetLanguageXMLFileFromTabletWebService(dbUtil, objCnn)
    End Sub

End Class
