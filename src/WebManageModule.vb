' Gathers module-level helpers shared with ClassGlobalVariable, whose constructor calls
' SetLanguageXMLFileFromTabletWebService as its last step. That routine copies one column of the
' program property row held in clsUtilData into POSLanguageFunction.LanguageXMLFile. The language
' text lookup therefore depends on clsUtilData.SetPOSMainProperty having run before it.
Imports POSTypeClass.POSReportTypeClass
Imports POSTypeClass.POSConstantParameter
Imports POSMySQL.POSControl
Imports POSDBSQLFront.POSDBSQLControlClass
Imports FrontUtil
Imports POSMainManageTransaction
Imports POSMainManageTransaction.POSMainManageTransactionClass
Imports POSMainManageTransaction.POSCusManageTransactionClass
Imports POSMainManageTransaction.POSSetupManageTransactionClass
Imports POSMainManageTransaction.POSReportManageTransactionClass
Imports POSFrontReport.POSReportDataClass
Imports POSPrintJobOrder.POSJobOrdertypeclass
Imports POSPrintJobOrder.POSJobOrderSqlClass
Imports System.Drawing.Printing
Imports pRoMiSe.UtilityClass

Module WebManageModule


    Friend Function RedeemListOfVoucherCouponNumberFromWebService(ByVal clsVariable As ClassGlobalVariable _
                                                    , ByVal memberID As Integer, ByVal shopID As Integer _
                                                    , ByVal staffID As Integer, ByVal voucherTypeID As Integer _
                                                    , ByVal currentDate As Date, ByVal noCreateCouponVoucher As Integer _
                                                    , ByRef voucherCouponExpireDate() As Date, ByRef voucherCouponNo() As String _
                                                    , ByRef redeemPoint As Decimal, ByRef currentPoint As Decimal _
                                                    , ByRef resultText As String) As Boolean


    End Function

    ''' <summary>
    ''' Points the language texts at the tablet web service's language file, named in the program
    ''' property row that clsUtilData.SetPOSMainProperty has loaded. Without a name the texts keep
    ''' their defaults.
    ''' </summary>
    Friend Sub SetLanguageXMLFileFromTabletWebService(ByVal dbUtil As CDBUtil, ByVal objCnn As MySql.Data.MySqlClient.MySqlConnection)
        ' IsDBNull is tested first because CStr on a DBNull value throws InvalidCastException, so
        ' a NULL column becomes an empty file name rather than an error.
        If IsDBNull(clsUtilData.POSMainProperty.Item("LanguageXMLFile")) Then
            POSLanguageFunction.LanguageXMLFile = ""
        Else
            ' Any other value is converted with CStr and stored as it is, so whatever text the
            ' column holds is passed on unchanged as the file name.
            POSLanguageFunction.LanguageXMLFile = CStr(clsUtilData.POSMainProperty.Item("LanguageXMLFile"))
        End If
    End Sub
End Module
