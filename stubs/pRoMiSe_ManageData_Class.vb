' Stands in for the suite's pRoMiSe_ManageData_Class library: reads the product and promotion
' tables into a DataSet, each under its own name, for export to a branch or a mobile POS.
Imports POSMySQL.POSControl

Namespace pRoMiSe_ManageData_Class

    Public Enum ManageDataTypeMode
        ExportToBranch
        ExportForWebService
    End Enum

    Public Class ExportDataMySQL
        Private Shared ReadOnly ProductTableName() As String = {"ProductGroup", "ProductGroupOverWrite", "ProductDept", "ProductDeptOverWrite", "Products", "ProductShopOverWrite",
            "ProductPrice", "ProductPriceOverWrite", "PComponentGroup", "PComponentGroupOverWrite", "ProductComponent", "ProductComponentOverWrite", "ProductFixCommentData",
            "CommentTransDept", "CommentTransItem", "SaleMode", "MenuCommentGroup", "MenuComment", "CompanyProfile", "MPOS_MappingFieldInDataTable"}
        Private Shared ReadOnly PromotionTableName() As String = {"PromotionPriceGroup", "PromotionProductDiscount", "VoucherDetail", "DiscountButton"}

        Public Shared Function ListAllTableName(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection) As DataTable
            Return dbUtil.List("SELECT TABLE_NAME AS TableName FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE()", conn)
        End Function

        ''' <summary>Adds each table of the list that the database has: overwrite tables for the shop only,
        ''' dated rows inside the window from dateFrom to dateUpTo.</summary>
        Private Shared Function ExportTables(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal ds As DataSet, ByVal tableNames() As String, ByVal shopID As Integer, ByVal dateFrom As String, ByVal dateUpTo As String, ByVal allTableName As DataTable) As DataSet
            For Each name As String In tableNames
                If allTableName.Select("TableName = '" & name & "'").Length = 0 Then Continue For
                Dim sql As String = "SELECT * FROM " & name
                If name.EndsWith("OverWrite") Then
                    sql &= " WHERE ShopID = @p0"
                ElseIf name = "ProductPrice" Then
                    sql &= " WHERE FromDate <= @p2 AND ToDate >= @p1"
                ElseIf name = "PromotionPriceGroup" Then
                    sql &= " WHERE PriceFromDate <= @p2 AND PriceToDate >= @p1"
                End If
                Dim dt As DataTable = dbUtil.List(sql, conn, shopID, dateFrom, dateUpTo)
                dt.TableName = name
                ds.Tables.Add(dt)
            Next
            Return ds
        End Function

        Public Shared Function ExportProductSetToBranch(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal ds As DataSet, ByVal shopID As Integer, ByVal dateFrom As String, ByVal dateUpTo As String, ByVal tableNameSuffix As String, ByVal allTableName As DataTable, ByVal mode As ManageDataTypeMode) As DataSet
            Return ExportTables(dbUtil, conn, ds, ProductTableName, shopID, dateFrom, dateUpTo, allTableName)
        End Function

        Public Shared Function ExportPromotionSet(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal ds As DataSet, ByVal dateFrom As String, ByVal dateUpTo As String, ByVal langID As Integer, ByVal shopID As Integer, ByVal allTableName As DataTable, ByVal mode As ManageDataTypeMode) As DataSet
            Return ExportTables(dbUtil, conn, ds, PromotionTableName, shopID, dateFrom, dateUpTo, allTableName)
        End Function
    End Class

End Namespace
