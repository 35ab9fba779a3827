' Converts POS master data held in DataSets into the table set sent to an MPOS web service, and
' also flattens promotion price groups into a single promotion table.
' PrepareAllProductSetForWebService first copies each source table. It merges each shop overwrite
' table through UpdateDataUpdateDateAndOverWriteTable or RemoveAndAddNewOverWriteData, reshapes
' the comment and menu-comment tables, and fills today's prices and the VAT rate into Products.
' Last, it renames or drops columns through MappingColumnNameToMPOSColumnName, using the
' MPOS_MappingFieldInDataTable rows selected by the TABLETYPE constants; this renaming must run
' after the price fill, which still reads POS column names. InitalPromotionAndDiscountDataTable
' builds rows shaped by CreatePromotionDataTable and pushes each price group's discount onto a
' copy of the product discount table.
Imports POSDBSQLFront.POSUtilSQL
Imports System.data.sqlclient
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports POSTypeClass.POSSaleModeSQLClass

Module ExportDataForMPOS

    ''' <summary>
    ''' Table type IDs are matched against the TableTypeID column of the mapping table. Each export
    ''' table passes its own ID, so only that table's field mappings are applied to it.
    ''' </summary>
    Private Const TABLETYPE_EXPORTPRODUCT_PRODUCTGROUP As Integer = 1
    Private Const TABLETYPE_EXPORTPRODUCT_PRODUCTDEPT As Integer = 2
    Private Const TABLETYPE_EXPORTPRODUCT_PRODUCTS As Integer = 3
    Private Const TABLETYPE_EXPORTPRODUCT_PRODUCTPRICE As Integer = 4
    Private Const TABLETYPE_EXPORTPRODUCT_PCOMPONENTGROUP As Integer = 5
    Private Const TABLETYPE_EXPORTPRODUCT_PRODUCTCOMPONENT As Integer = 6
    Private Const TABLETYPE_EXPORTPRODUCT_COMMENTPRODUCT As Integer = 7
    Private Const TABLETYPE_EXPORTPRODUCT_COMMENTTRANSDEPT As Integer = 8
    Private Const TABLETYPE_EXPORTPRODUCT_COMMENTTRANSITEM As Integer = 9
    Private Const TABLETYPE_EXPORTPRODUCT_SALEMODE As Integer = 10
    Private Const TABLETYPE_EXPORTPRODUCT_MENUCOMMENTGROUP As Integer = 11
    Private Const TABLETYPE_EXPORTPRODUCT_MENUCOMMENT As Integer = 12
    Private Const TABLETYPE_EXPORTPRODUCT_MENUFIXCOMMENT As Integer = 13

    ''' <summary>
    ''' Defines the promotion output schema. These column names must match the ones
    ''' InitalPromotionAndDiscountDataTable writes, because setting a column a DataRow does not have
    ''' throws.
    ''' </summary>
    Friend Function CreatePromotionDataTable() As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("PriceGroupID", System.Type.GetType("System.Int32"))
        dt.Columns.Add("TypeID", System.Type.GetType("System.Int32"))
        dt.Columns.Add("PromotionCode", System.Type.GetType("System.String"))
        dt.Columns.Add("PromotionName", System.Type.GetType("System.String"))
        dt.Columns.Add("PromotionDescription", System.Type.GetType("System.String"))
        dt.Columns.Add("ButtonName", System.Type.GetType("System.String"))
        dt.Columns.Add("CouponHeader", System.Type.GetType("System.String"))
        dt.Columns.Add("PriceFromDate", System.Type.GetType("System.DateTime"))
        dt.Columns.Add("PriceToDate", System.Type.GetType("System.DateTime"))
        dt.Columns.Add("PriceFromTime", System.Type.GetType("System.DateTime"))
        dt.Columns.Add("PriceToTime", System.Type.GetType("System.DateTime"))
        dt.Columns.Add("WeeklyString", System.Type.GetType("System.String"))
        dt.Columns.Add("MonthlyString", System.Type.GetType("System.String"))
        dt.Columns.Add("AllowOtherPromo", System.Type.GetType("System.Int32"))
        dt.Columns.Add("AllowOtherPromoSameLV", System.Type.GetType("System.Int32"))
        dt.Columns.Add("VoucherAmount", System.Type.GetType("System.Decimal"))
        dt.Columns.Add("OverPrice", System.Type.GetType("System.Decimal"))
        dt.Columns.Add("AmountType", System.Type.GetType("System.Decimal"))
        dt.Columns.Add("NoPrintReceiptCopy", System.Type.GetType("System.Int32"))
        dt.Columns.Add("PrintSignatureInReceipt", System.Type.GetType("System.Int32"))
        dt.Columns.Add("Activated", System.Type.GetType("System.Int32"))
        dt.Columns.Add("Deleted", System.Type.GetType("System.Int32"))
        Return dt
    End Function

    ''' <summary>
    ''' Builds one promotion row per PromotionPriceGroup row and adjusts discount rows in a copy of
    ''' PromotionProductDiscount. Nulls in the source text columns are replaced with empty strings
    ''' inside the caller's dsPromo, so the input DataSet changes too. The function always returns
    ''' True with an empty resultText; a missing table or column reaches the caller as an exception
    ''' instead.
    ''' </summary>
    Friend Function InitalPromotionAndDiscountDataTable(ByVal dsPromo As DataSet, _
                                                        ByRef dtPromo As DataTable, _
                                                        ByRef dtPromoDiscount As DataTable, _
                                                        ByRef resultText As String) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim dr As DataRow

        dtPromo = CreatePromotionDataTable()
        ' Copied so that the per-group discount values written below leave dsPromo's own table
        ' unchanged.
        dtPromoDiscount = dsPromo.Tables("PromotionProductDiscount").Copy
        Dim dtPriceGroup As DataTable = dsPromo.Tables("PromotionPriceGroup")
        For i = 0 To dtPriceGroup.Rows.Count - 1
            dr = dtPromo.NewRow
            dr("PriceGroupID") = dtPriceGroup.Rows(i).Item("PriceGroupID")
            dr("TypeID") = dtPriceGroup.Rows(i).Item("TypeID")

            If IsDBNull(dtPriceGroup.Rows(i).Item("PromotionCode")) Then
                dtPriceGroup.Rows(i).Item("PromotionCode") = ""
            End If
            dr("PromotionCode") = dtPriceGroup.Rows(i).Item("PromotionCode")

            If IsDBNull(dtPriceGroup.Rows(i).Item("PromotionPriceName")) Then
                dtPriceGroup.Rows(i).Item("PromotionPriceName") = ""
            End If
            dr("PromotionName") = dtPriceGroup.Rows(i).Item("PromotionPriceName")

            If IsDBNull(dtPriceGroup.Rows(i).Item("PromotionDescription")) Then
                dtPriceGroup.Rows(i).Item("PromotionDescription") = ""
            End If
            dr("PromotionDescription") = dtPriceGroup.Rows(i).Item("PromotionDescription")

            ' Only the first VoucherDetail row for the group is used. With no such row,
            ' CouponHeader is empty and the button caption falls back to the promotion name.
            Dim dr2() As DataRow = dsPromo.Tables("VoucherDetail").Select("PriceGroupID = " & dtPriceGroup.Rows(i).Item("PriceGroupID"))
            If dr2.Length = 0 Then
                dr.Item("CouponHeader") = ""
            Else
                If IsDBNull(dr2(0).Item("VoucherHeader")) = True Then
                    dr2(0).Item("VoucherHeader") = ""
                End If
                dr.Item("CouponHeader") = dr2(0).Item("VoucherHeader")
            End If

            ' When there is a header, the first DiscountButton row with the same CouponHeader
            ' supplies its CouponTypeName as the caption. A header that matches no button also
            ' falls back to PromotionName.
            If dr("CouponHeader") <> "" Then
                dr2 = dsPromo.Tables("DiscountButton").Select("CouponHeader = '" & _
                                                                pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dr("CouponHeader")) & "'")
                If dr2.Length = 0 Then
                    dr("ButtonName") = dr("PromotionName")
                Else
                    dr("ButtonName") = dr2(0).Item("CouponTypeName")
                End If
            Else
                dr("ButtonName") = dr("PromotionName")
            End If

            ' Date and time columns are copied only when the source value is present, so a null
            ' source leaves the output cell as DBNull rather than a default date.
            If IsDBNull(dtPriceGroup.Rows(i).Item("PriceFromDate")) = False Then
                dr("PriceFromDate") = dtPriceGroup.Rows(i).Item("PriceFromDate")
            End If
            If IsDBNull(dtPriceGroup.Rows(i).Item("PriceToDate")) = False Then
                dr("PriceToDate") = dtPriceGroup.Rows(i).Item("PriceToDate")
            End If
            If IsDBNull(dtPriceGroup.Rows(i).Item("PriceFromTime")) = False Then
                dr("PriceFromTime") = dtPriceGroup.Rows(i).Item("PriceFromTime")
            End If
            If IsDBNull(dtPriceGroup.Rows(i).Item("PriceToTime")) = False Then
                dr("PriceToTime") = dtPriceGroup.Rows(i).Item("PriceToTime")
            End If

            If IsDBNull(dtPriceGroup.Rows(i).Item("WeeklyString")) Then
                dtPriceGroup.Rows(i).Item("WeeklyString") = ""
            End If
            ' The weekly list is trimmed of spaces, then at most one leading and one trailing
            ' comma are cut: ",1,3,5," becomes "1,3,5", while ",,1" becomes ",1".
            Dim strTemp As String
            strTemp = Trim(dtPriceGroup.Rows(i).Item("WeeklyString"))
            If strTemp <> "" Then
                If strTemp.Chars(0) = "," Then
                    strTemp = Mid(strTemp, 2)
                End If
                If strTemp.EndsWith(",") Then
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 1)
                End If
            End If
            dr("WeeklyString") = strTemp

            If IsDBNull(dtPriceGroup.Rows(i).Item("MonthlyString")) Then
                dtPriceGroup.Rows(i).Item("MonthlyString") = ""
            End If
            ' The monthly list gets the same comma stripping but no Trim. Surrounding spaces
            ' therefore stay, and a leading space hides a leading comma: " ,5," becomes " ,5".
            strTemp = dtPriceGroup.Rows(i).Item("MonthlyString")
            If strTemp <> "" Then
                If strTemp.Chars(0) = "," Then
                    strTemp = Mid(strTemp, 2)
                End If
                If strTemp.EndsWith(",") Then
                    strTemp = Mid(strTemp, 1, Len(strTemp) - 1)
                End If
            End If
            dr("MonthlyString") = strTemp

            dr("AllowOtherPromo") = dtPriceGroup.Rows(i).Item("AllowOtherPromo")
            dr("AllowOtherPromoSameLV") = dtPriceGroup.Rows(i).Item("AllowOtherPromoSameLV")

            dr("OverPrice") = dtPriceGroup.Rows(i).Item("OverPrice")
            dr("AmountType") = dtPriceGroup.Rows(i).Item("AmountType")
            dr("NoPrintReceiptCopy") = dtPriceGroup.Rows(i).Item("NoPrintReceiptCopy")
            dr("PrintSignatureInReceipt") = dtPriceGroup.Rows(i).Item("PrintSignatureInReceipt")
            dr("Activated") = dtPriceGroup.Rows(i).Item("Activated")
            dr("Deleted") = dtPriceGroup.Rows(i).Item("Deleted")

            ' Only TypeID 5 and 4 are handled here. Type 5 carries its DiscountAmount as the
            ' voucher amount and type 4 sets it to 0; any other type leaves VoucherAmount as
            ' DBNull.
            Select Case dr("TypeID")
                Case 5
                    dr("VoucherAmount") = dtPriceGroup.Rows(i).Item("DiscountAmount")
                Case 4
                    dr("VoucherAmount") = 0
                    ' When AmountType is 0, the group's amount and percent are written onto each
                    ' of its product discount rows. AmountOrPercent records which one is set:
                    ' PercentDiscount 10 gives 1, and PercentDiscount 0 gives 0.
                    If dr("AmountType") = 0 Then
                        Dim dr4() As DataRow
                        dr4 = dtPromoDiscount.Select("PriceGroupID = " & dr("PriceGroupID"))
                        For j = 0 To dr4.Length - 1
                            dr4(j).Item("DiscountAmount") = dtPriceGroup.Rows(i).Item("DiscountAmount")
                            dr4(j).Item("DiscountPercent") = dtPriceGroup.Rows(i).Item("PercentDiscount")
                            If dtPriceGroup.Rows(i).Item("PercentDiscount") <> 0 Then
                                dr4(j).Item("AmountOrPercent") = 1
                            Else
                                dr4(j).Item("AmountOrPercent") = 0
                            End If
                        Next j
                    End If
            End Select

            dtPromo.Rows.Add(dr)
        Next i
        resultText = ""
        InitalPromotionAndDiscountDataTable = True
    End Function

    ''' <summary>
    ''' Formats the date as yyyy-MM-dd HH:mm:ss with the invariant culture, so the text does not
    ''' follow the machine's regional settings. Date.MinValue, the value an unset Date holds, is
    ''' sent as 1900-01-01 00:00:00 instead.
    ''' </summary>
    Private Function GetDateTimeStringforMPOS(ByVal dTime As Date) As String
        Dim mCultureFormat As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        If Date.Compare(dTime, Date.MinValue) = 0 Then
            dTime = New DateTime(1900, 1, 1)
        End If
        Return dTime.ToString("yyyy-MM-dd HH:mm:ss", mCultureFormat)
    End Function

    ''' <summary>
    ''' Builds dsResultProductSet from dsExportProductData one table at a time, recording a stage
    ''' name for the error text. Merged tables are copies of the input, but the lookup tables read
    ''' for comments and menu comments have their nulls replaced in place. On success it returns
    ''' True with an empty resultText. On any exception it returns False with the stage name and the
    ''' exception text, and dsResultProductSet keeps whatever tables were added before the failure.
    ''' </summary>
    Friend Function PrepareAllProductSetForWebService(ByVal dbUtil As POSMySQL.POSControl.CDBUtil, _
                                                      ByVal conn As MySqlConnection, _
                                                      ByVal shopID As Integer, _
                                                      ByVal dsExportProductData As DataSet, _
                                                      ByRef dsResultProductSet As DataSet, _
                                                      ByRef resultText As String) As Boolean
        Dim i, j As Integer
        Dim dr As DataRow
        Dim dtmain, dtOverWrite, dtTemp, dtFixCommentData As DataTable
        Dim dr2(), dr4() As DataRow
        Dim strKeyID() As String
        Dim stageText As String
        ' The server time is read once, so every UpdateDate stamp and the price check use the same
        ' moment. currentDate drops the time part so it can be compared against price windows.
        Dim currentServerDateTime As Date = GetServerCurrentDateTime(dbUtil, conn)
        Dim currentDate As Date = currentServerDateTime.Date
        Dim currentDateString As String = GetDateTimeStringforMPOS(currentServerDateTime)
        stageText = ""
        Dim dtMappingMPOS As DataTable
        ' Without a mapping table an empty one is used. Every mapping call then returns early, and
        ' all columns keep their POS names.
        If dsExportProductData.Tables.Contains("MPOS_MappingFieldInDataTable") = True Then
            dtMappingMPOS = dsExportProductData.Tables("MPOS_MappingFieldInDataTable")
        Else
            dtMappingMPOS = New DataTable
        End If

        dsResultProductSet = New DataSet
        Try
            ' The current stage is prefixed to the error text if any step below throws.
            stageText = "Set UpdateDate and OverWrite for ProductGroup "
            ' ProductGroup and ProductDept get a fresh UpdateDate on every row and take values
            ' from their first matching overwrite row. They are mapped straight away, because
            ' nothing later in this function reads them.
            dtmain = dsExportProductData.Tables("ProductGroup").Copy
            dtOverWrite = dsExportProductData.Tables("ProductGroupOverWrite").Copy
            ReDim strKeyID(0)
            strKeyID(0) = "ProductGroupID"
            UpdateDataUpdateDateAndOverWriteTable(dtmain, dtOverWrite, strKeyID, True, currentDateString)
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PRODUCTGROUP, strKeyID)
            dtmain.TableName = "ProductGroup"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set UpdateDate and OverWrite for ProductDept "
            dtmain = dsExportProductData.Tables("ProductDept").Copy
            dtOverWrite = dsExportProductData.Tables("ProductDeptOverWrite").Copy
            ReDim strKeyID(0)
            strKeyID(0) = "ProductDeptID"
            UpdateDataUpdateDateAndOverWriteTable(dtmain, dtOverWrite, strKeyID, True, currentDateString)
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PRODUCTDEPT, strKeyID)
            dtmain.TableName = "ProductDept"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for Products "
            ' Products is merged now but mapped only near the end, because the price fill below
            ' still uses the POS column names ProductID, VATRate, ProductPricePerUnit and
            ' MenuImageLink.
            dtmain = dsExportProductData.Tables("Products").Copy
            dtOverWrite = dsExportProductData.Tables("ProductShopOverWrite").Copy
            ReDim strKeyID(0)
            strKeyID(0) = "ProductID"
            UpdateDataUpdateDateAndOverWriteTable(dtmain, dtOverWrite, strKeyID, True, currentDateString)
            dtmain.TableName = "Products"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for ProductPrice "
            dtmain = dsExportProductData.Tables("ProductPrice").Copy
            dtOverWrite = dsExportProductData.Tables("ProductPriceOverWrite").Copy
            ReDim strKeyID(0)
            strKeyID(0) = "ProductPriceID"
            ' ProductPrice is merged in the other direction: no UpdateDate column is added, and
            ' each overwrite row patches the price row with the same ProductPriceID.
            UpdateDataUpdateDateAndOverWriteTable(dtmain, dtOverWrite, strKeyID, False, currentDateString)
            ' The original DateTime values are kept under new names for the price-window check
            ' further down, while FromDate and ToDate become formatted strings. If the mapping has
            ' rows for this table type but does not list the DateTime columns, the final mapping
            ' step removes them.
            dtmain.Columns("FromDate").ColumnName = "FromDateDateTime"
            dtmain.Columns("ToDate").ColumnName = "ToDateDateTime"
            dtmain.Columns.Add("FromDate", System.Type.GetType("System.String"))
            dtmain.Columns.Add("ToDate", System.Type.GetType("System.String"))
            For i = 0 To dtmain.Rows.Count - 1
                dtmain.Rows(i).Item("FromDate") = GetDateTimeStringforMPOS(dtmain.Rows(i).Item("FromDateDateTime"))
                dtmain.Rows(i).Item("ToDate") = GetDateTimeStringforMPOS(dtmain.Rows(i).Item("ToDateDateTime"))
            Next i
            dtmain.TableName = "ProductPrice"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for PComponentGroup "
            dtmain = dsExportProductData.Tables("PComponentGroup").Copy
            dtOverWrite = dsExportProductData.Tables("PComponentGroupOverWrite").Copy
            ' PComponentGroup rows are matched on a three-part key, which gives filters such as
            ' PGroupID = 3 AND ProductID = 101 AND SaleMode = 1.
            ReDim strKeyID(2)
            strKeyID(0) = "PGroupID"
            strKeyID(1) = "ProductID"
            strKeyID(2) = "SaleMode"
            UpdateDataUpdateDateAndOverWriteTable(dtmain, dtOverWrite, strKeyID, False, currentDateString)
            ' Input that lacks this column still gets it in the output, with 0 on every row.
            If dtmain.Columns.Contains("RequireAddMinimumAmountForProduct") = False Then
                dtmain.Columns.Add("RequireAddMinimumAmountForProduct", System.Type.GetType("System.Int32"))
                For i = 0 To dtmain.Rows.Count - 1
                    dtmain.Rows(i).Item("RequireAddMinimumAmountForProduct") = 0
                Next i
            End If
            dtmain.TableName = "PComponentGroup"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for ProductComponent "
            dtmain = dsExportProductData.Tables("ProductComponent").Copy
            dtOverWrite = dsExportProductData.Tables("ProductComponentOverWrite").Copy
            ReDim strKeyID(1)
            strKeyID(0) = "ProductID"
            strKeyID(1) = "SaleMode"
            ' For ProductComponent the overwrite replaces rather than patches. All component rows
            ' for a ProductID and SaleMode pair are deleted, and that pair's overwrite rows are
            ' inserted in their place.
            RemoveAndAddNewOverWriteData(dtmain, dtOverWrite, strKeyID)
            dtmain.TableName = "ProductComponent"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for CommentProduct "
            dtmain = New DataTable
            dtmain.Columns.Add("ProductID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("CommentID", System.Type.GetType("System.Int32"))

            ' Each fix-comment row names a product and a comment by code. Both codes are looked up
            ' as ProductCode in the input Products table, and the first match's ProductID is used
            ' for each; a row is skipped when either code finds no product.
            dtFixCommentData = dsExportProductData.Tables("ProductFixCommentData")
            dtTemp = dsExportProductData.Tables("Products")
            For i = 0 To dtFixCommentData.Rows.Count - 1
                ' Null codes are set to empty strings in the input table itself, so the filter
                ' text can be built. An empty code then matches only products whose code is empty.
                If IsDBNull(dtFixCommentData.Rows(i).Item("ProductCode")) = True Then
                    dtFixCommentData.Rows(i).Item("ProductCode") = ""
                End If
                If IsDBNull(dtFixCommentData.Rows(i).Item("CommentCode")) = True Then
                    dtFixCommentData.Rows(i).Item("CommentCode") = ""
                End If

                dr2 = dtTemp.Select("ProductCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtFixCommentData.Rows(i).Item("ProductCode")) & "'")
                dr4 = dtTemp.Select("ProductCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtFixCommentData.Rows(i).Item("CommentCode")) & "'")
                If dr2.Length = 0 Or dr4.Length = 0 Then Continue For

                dr = dtmain.NewRow
                dr.Item("ProductID") = dr2(0).Item("ProductID")
                dr.Item("CommentID") = dr4(0).Item("ProductID")
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "CommentProduct"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for CommentTransDept "
            dtmain = New DataTable
            dtmain.Columns.Add("ProductDeptID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("ProductDeptCode", System.Type.GetType("System.String"))
            dtmain.Columns.Add("ProductDeptName", System.Type.GetType("System.String"))
            dtmain.Columns.Add("Deleted", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("Activate", System.Type.GetType("System.Int32"))

            ' Department rows are reshaped column by column; ProductDeptActivate is renamed to
            ' Activate, and the other fields keep their names.
            dtTemp = dsExportProductData.Tables("CommentTransDept")
            For i = 0 To dtTemp.Rows.Count - 1
                dr = dtmain.NewRow
                dr("ProductDeptID") = dtTemp.Rows(i).Item("ProductDeptID")
                dr("ProductDeptCode") = dtTemp.Rows(i).Item("ProductDeptCode")
                dr("ProductDeptName") = dtTemp.Rows(i).Item("ProductDeptName")
                dr("Deleted") = dtTemp.Rows(i).Item("Deleted")
                dr("Activate") = dtTemp.Rows(i).Item("ProductDeptActivate")
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "CommentTransDept"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for CommentTransItem "
            dtmain = New DataTable
            dtmain.Columns.Add("CommentDeptID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("CommentItemID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("CommentItemCode", System.Type.GetType("System.String"))
            dtmain.Columns.Add("CommentItemName", System.Type.GetType("System.String"))
            dtmain.Columns.Add("Deleted", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("Activate", System.Type.GetType("System.Int32"))

            ' Each comment item is a product row whose fields are renamed into comment item
            ' fields, with ProductActivate becoming Activate.
            dtTemp = dsExportProductData.Tables("CommentTransItem")
            For i = 0 To dtTemp.Rows.Count - 1
                dr = dtmain.NewRow
                dr("CommentDeptID") = dtTemp.Rows(i).Item("ProductDeptID")
                dr("CommentItemID") = dtTemp.Rows(i).Item("ProductID")
                dr("CommentItemCode") = dtTemp.Rows(i).Item("ProductCode")
                dr("CommentItemName") = dtTemp.Rows(i).Item("ProductName")
                dr("Deleted") = dtTemp.Rows(i).Item("Deleted")
                dr("Activate") = dtTemp.Rows(i).Item("ProductActivate")
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "CommentTransItem"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for SaleMode "
            ' Sale modes pass through unchanged apart from the final column mapping.
            dtmain = dsExportProductData.Tables("SaleMode").Copy
            dtmain.TableName = "SaleMode"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for MenuCommentGroup "
            dtmain = New DataTable
            dtmain.Columns.Add("MenuCommentGroupID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("MenuCommentGroupName_0", System.Type.GetType("System.String"))
            dtmain.Columns.Add("MenuCommentGroupName_1", System.Type.GetType("System.String"))
            dtmain.Columns.Add("UpdateDate", System.Type.GetType("System.String"))

            ' The same department name fills both name columns, and every row carries the shared
            ' UpdateDate stamp.
            dtTemp = dsExportProductData.Tables("MenuCommentGroup")
            For i = 0 To dtTemp.Rows.Count - 1
                dr = dtmain.NewRow
                dr("MenuCommentGroupID") = dtTemp.Rows(i).Item("ProductDeptID")
                dr("MenuCommentGroupName_0") = dtTemp.Rows(i).Item("ProductDeptName")
                dr("MenuCommentGroupName_1") = dtTemp.Rows(i).Item("ProductDeptName")
                dr("UpdateDate") = currentDateString
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "MenuCommentGroup"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for MenuComment"
            dtmain = New DataTable
            dtmain.Columns.Add("MenuCommentID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("MenuCommentGroupID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("MenuCommentName_0", System.Type.GetType("System.String"))
            dtmain.Columns.Add("MenuCommentName_1", System.Type.GetType("System.String"))
            dtmain.Columns.Add("MenuCommentName_2", System.Type.GetType("System.String"))
            dtmain.Columns.Add("MenuCommentName_3", System.Type.GetType("System.String"))
            dtmain.Columns.Add("MenuCommentOrdering", System.Type.GetType("System.String"))
            dtmain.Columns.Add("UpdateDate", System.Type.GetType("System.String"))

            ' Names 0 to 2 come from ProductName, ProductName1 and ProductPocketName, with nulls
            ' replaced in the input table. Name 3 is always empty.
            dtTemp = dsExportProductData.Tables("MenuComment")
            For i = 0 To dtTemp.Rows.Count - 1
                dr = dtmain.NewRow
                dr("MenuCommentID") = dtTemp.Rows(i).Item("ProductID")
                dr("MenuCommentGroupID") = dtTemp.Rows(i).Item("ProductDeptID")
                dr("MenuCommentName_0") = dtTemp.Rows(i).Item("ProductName")
                If IsDBNull(dtTemp.Rows(i).Item("ProductName1")) = True Then
                    dtTemp.Rows(i).Item("ProductName1") = ""
                End If
                dr("MenuCommentName_1") = dtTemp.Rows(i).Item("ProductName1")
                If IsDBNull(dtTemp.Rows(i).Item("ProductPocketName")) = True Then
                    dtTemp.Rows(i).Item("ProductPocketName") = ""
                End If
                dr("MenuCommentName_2") = dtTemp.Rows(i).Item("ProductPocketName")
                dr("MenuCommentName_3") = ""
                dr("MenuCommentOrdering") = dtTemp.Rows(i).Item("ProductOrdering")
                dr("UpdateDate") = currentDateString
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "MenuComment"
            dsResultProductSet.Tables.Add(dtmain)

            stageText = "Set data for MenuFixComment "
            dtmain = New DataTable
            dtmain.Columns.Add("MenuItemID", System.Type.GetType("System.Int32"))
            dtmain.Columns.Add("MenuCommentID", System.Type.GetType("System.Int32"))

            ' MenuFixComment repeats the CommentProduct lookup, so both tables hold the same ID
            ' pairs under different column names.
            dtFixCommentData = dsExportProductData.Tables("ProductFixCommentData")
            dtTemp = dsExportProductData.Tables("Products")
            For i = 0 To dtFixCommentData.Rows.Count - 1
                If IsDBNull(dtFixCommentData.Rows(i).Item("ProductCode")) = True Then
                    dtFixCommentData.Rows(i).Item("ProductCode") = ""
                End If
                If IsDBNull(dtFixCommentData.Rows(i).Item("CommentCode")) = True Then
                    dtFixCommentData.Rows(i).Item("CommentCode") = ""
                End If

                dr2 = dtTemp.Select("ProductCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtFixCommentData.Rows(i).Item("ProductCode")) & "'")
                dr4 = dtTemp.Select("ProductCode = '" & pRoMiSeUtil.pRoMiSeUtil.ReplaceSuitableStringForSQL(dtFixCommentData.Rows(i).Item("CommentCode")) & "'")
                If dr2.Length = 0 Or dr4.Length = 0 Then Continue For

                dr = dtmain.NewRow
                dr.Item("MenuItemID") = dr2(0).Item("ProductID")
                dr.Item("MenuCommentID") = dr4(0).Item("ProductID")
                dtmain.Rows.Add(dr)
            Next i
            dtmain.TableName = "MenuFixComment"
            dsResultProductSet.Tables.Add(dtmain)

            '//// Update ProductPrice in Products
            stageText = "Update ProductPrice In Products Table"
            dtmain = dsExportProductData.Tables("CompanyProfile")
            ' vatRate stays 7 unless a CompanyProfile row has CompanyID equal to shopID. If
            ' several rows match, the last one wins, because the loop does not stop at the first
            ' match.
            Dim vatRate As Decimal = 7
            For i = 0 To dtmain.Rows.Count - 1
                If dtmain.Rows(i).Item("CompanyID") = shopID Then
                    vatRate = dtmain.Rows(i).Item("CompanyVAT")
                End If
            Next i

            ' dtOverWrite now points at the result ProductPrice table. It still has its POS column
            ' names and the FromDateDateTime and ToDateDateTime columns that were kept for this
            ' check.
            dtmain = dsResultProductSet.Tables("Products")
            dtOverWrite = dsResultProductSet.Tables("ProductPrice")

            ' Every product gets the shop VAT rate. Then each main price row (MainPrice = 1) that
            ' is valid today is written into the column named after its sale mode.
            For i = 0 To dtmain.Rows.Count - 1
                dtmain.Rows(i).Item("VATRate") = vatRate
                dr2 = dtOverWrite.Select("ProductID = " & _
                                         dtmain.Rows(i).Item("ProductID") & " AND " & _
                                         "MainPrice = 1 ")
                For j = 0 To dr2.Length - 1
                    ' The window is inclusive and compared with today's date at midnight. A price
                    ' whose ToDate falls on today still applies, but one starting later today at a
                    ' set time does not yet. SaleMode 2 writes ProductPricePerUnit2, while
                    ' SaleMode 1 writes ProductPricePerUnit1 and also the plain
                    ' ProductPricePerUnit. If several valid rows share a sale mode, the last one
                    ' selected wins.
                    If dr2(j).Item("FromDateDateTime") <= currentDate And currentDate <= dr2(j).Item("ToDateDateTime") Then
                        dtmain.Rows(i).Item("ProductPricePerUnit" & dr2(j).Item("SaleMode")) = dr2(j).Item("ProductPrice")
                        If dr2(j).Item("SaleMode") = 1 Then
                            dtmain.Rows(i).Item("ProductPricePerUnit") = dr2(j).Item("ProductPrice")
                        End If
                    End If
                Next j
                ' Null image links are sent as empty strings.
                If IsDBNull(dtmain.Rows(i).Item("MenuImageLink")) = True Then
                    dtmain.Rows(i).Item("MenuImageLink") = ""
                End If
            Next i

            '//// Data Table Master Data has data following POS_DB 
            '//// Must be convert this data to follow MPOS_DB
            dtmain = dsResultProductSet.Tables("Products")
            ' Mapping now runs on the result tables. Key columns listed here survive even when the
            ' mapping has no entry for them.
            ReDim strKeyID(0)
            strKeyID(0) = "ProductID"
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PRODUCTS, strKeyID)

            dtmain = dsResultProductSet.Tables("ProductPrice")
            ReDim strKeyID(1)
            strKeyID(0) = "ProductID"
            strKeyID(1) = "ProductPriceID"
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PRODUCTPRICE, strKeyID)

            dtmain = dsResultProductSet.Tables("PComponentGroup")
            ReDim strKeyID(2)
            strKeyID(0) = "PGroupID"
            strKeyID(1) = "ProductID"
            strKeyID(2) = "SaleMode"
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PCOMPONENTGROUP, strKeyID)

            dtmain = dsResultProductSet.Tables("ProductComponent")
            ReDim strKeyID(3)
            strKeyID(0) = "PGroupID"
            strKeyID(1) = "ProductID"
            strKeyID(2) = "SaleMode"
            strKeyID(3) = "MaterialID"
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_PRODUCTCOMPONENT, strKeyID)

            ' ReDim to -1 gives an empty key list, so the tables below keep only their mapped
            ' columns and UpdateDate.
            ReDim strKeyID(-1)
            dtmain = dsResultProductSet.Tables("CommentProduct")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_COMMENTPRODUCT, strKeyID)

            dtmain = dsResultProductSet.Tables("CommentTransDept")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_COMMENTTRANSDEPT, strKeyID)

            dtmain = dsResultProductSet.Tables("CommentTransItem")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_COMMENTTRANSITEM, strKeyID)

            dtmain = dsResultProductSet.Tables("SaleMode")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_SALEMODE, strKeyID)

            dtmain = dsResultProductSet.Tables("MenuCommentGroup")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_MENUCOMMENTGROUP, strKeyID)

            dtmain = dsResultProductSet.Tables("MenuComment")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_MENUCOMMENT, strKeyID)

            dtmain = dsResultProductSet.Tables("MenuFixComment")
            MappingColumnNameToMPOSColumnName(dtmain, dtMappingMPOS, TABLETYPE_EXPORTPRODUCT_MENUFIXCOMMENT, strKeyID)
        Catch ex As Exception
            ' ex.ToString includes the stack trace as well as the message.
            resultText = stageText & " : " & ex.ToString
            PrepareAllProductSetForWebService = False
            Exit Function
        End Try
        resultText = ""
        PrepareAllProductSetForWebService = True
    End Function

    ''' <summary>
    ''' Merges shop overwrite values into dtMain, matching rows on every column in KeyID. Key values
    ''' go into the filter without quotes, so the filter is written for numeric keys, e.g. ProductID
    ''' = 101. Only columns present in both tables are copied, and only the first matching row on
    ''' the other side is used.
    ''' </summary>
    Private Sub UpdateDataUpdateDateAndOverWriteTable(ByRef dtMain As DataTable, _
                                           ByRef dtOverWrite As DataTable, _
                                           ByVal KeyID() As String, _
                                           ByVal isInsertUpdateDate As Boolean, _
                                           ByVal updateDateString As String)
        If KeyID.Length = 0 Then
            Exit Sub
        End If
        Dim i, j As Integer
        Dim foundDR() As DataRow
        Dim strFilter As String

        ' In this mode every main row is stamped first, then overwritten from its first matching
        ' overwrite row. Overwrite rows that match no main row are ignored.
        If isInsertUpdateDate = True Then
            ' Any existing UpdateDate column is dropped and re-added as a string, so the stamp
            ' text fits whatever type the source column had.
            If dtMain.Columns.Contains("UpdateDate") Then
                dtMain.Columns.Remove("UpdateDate")
                dtMain.AcceptChanges()
            End If
            dtMain.Columns.Add("UpdateDate", System.Type.GetType("System.String"))

            For i = 0 To dtMain.Rows.Count - 1
                dtMain.Rows(i).Item("UpdateDate") = updateDateString

                If dtOverWrite.Rows.Count = 0 Then Continue For

                strFilter = ""
                ' Key terms are joined with AND, and no AND follows the last term.
                For j = 0 To KeyID.Length - 1
                    If j < KeyID.Length - 1 Then
                        strFilter = strFilter & KeyID(j) & " = " & dtMain.Rows(i).Item(KeyID(j)) & " AND "
                    Else
                        strFilter = strFilter & KeyID(j) & " = " & dtMain.Rows(i).Item(KeyID(j))
                    End If
                Next j

                foundDR = dtOverWrite.Select(strFilter)

                If foundDR.Length = 0 Then Continue For

                For j = 0 To dtOverWrite.Columns.Count - 1
                    If dtMain.Columns.Contains(dtOverWrite.Columns(j).ColumnName) = True Then
                        dtMain.Rows(i).Item(dtOverWrite.Columns(j).ColumnName) = foundDR(0).Item(dtOverWrite.Columns(j).ColumnName)
                    End If
                Next j
            Next i
        Else
            ' In this mode the loop runs over the overwrite rows instead, patching the first main
            ' row with the same key. No UpdateDate is added, and overwrite rows that match no main
            ' row are not inserted.
            If dtOverWrite.Rows.Count = 0 Then Exit Sub

            For i = 0 To dtOverWrite.Rows.Count - 1
                strFilter = ""
                For j = 0 To KeyID.Length - 1
                    If j < KeyID.Length - 1 Then
                        strFilter = strFilter & KeyID(j) & " = " & dtOverWrite.Rows(i).Item(KeyID(j)) & " AND "
                    Else
                        strFilter = strFilter & KeyID(j) & " = " & dtOverWrite.Rows(i).Item(KeyID(j))
                    End If
                Next j
                foundDR = dtMain.Select(strFilter)

                If foundDR.Length = 0 Then Continue For

                For j = 0 To dtOverWrite.Columns.Count - 1
                    If dtMain.Columns.Contains(dtOverWrite.Columns(j).ColumnName) = True Then
                        foundDR(0).Item(dtOverWrite.Columns(j).ColumnName) = dtOverWrite.Rows(i).Item(dtOverWrite.Columns(j).ColumnName)
                    End If
                Next j
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Replaces groups of dtMain rows with the overwrite rows that share their key. For example,
    ''' three main rows and two overwrite rows for ProductID 101, SaleMode 1 leave exactly those two
    ''' rows for that pair. Main rows whose key never appears in the overwrite table stay as they
    ''' are.
    ''' </summary>
    Private Sub RemoveAndAddNewOverWriteData(ByRef dtMain As DataTable, _
                                           ByRef dtOverWrite As DataTable, _
                                           ByVal KeyID() As String)
        If KeyID.Length = 0 Then
            Exit Sub
        End If
        If dtOverWrite.Rows.Count = 0 Then Exit Sub

        Dim i, j, k As Integer
        Dim foundDR() As DataRow
        Dim dr As DataRow
        Dim strFilter As String

        ' AlreadyProcess marks overwrite rows that have been inserted, so a later row with the
        ' same key does not delete and re-add the group a second time. The column goes onto
        ' dtOverWrite, which PrepareAllProductSetForWebService passes as a copy.
        dtOverWrite.Columns.Add("AlreadyProcess", System.Type.GetType("System.Int32"))
        For i = 0 To dtOverWrite.Rows.Count - 1
            dtOverWrite.Rows(i).Item("AlreadyProcess") = 0
        Next i

        For i = 0 To dtOverWrite.Rows.Count - 1
            If dtOverWrite.Rows(i).Item("AlreadyProcess") = 0 Then

                strFilter = ""
                For j = 0 To KeyID.Length - 1
                    If j < KeyID.Length - 1 Then
                        strFilter = strFilter & KeyID(j) & " = " & dtOverWrite.Rows(i).Item(KeyID(j)) & " AND "
                    Else
                        strFilter = strFilter & KeyID(j) & " = " & dtOverWrite.Rows(i).Item(KeyID(j))
                    End If
                Next j

                foundDR = dtMain.Select(strFilter)
                For j = 0 To foundDR.Length - 1
                    foundDR(j).Delete()
                Next j
                ' AcceptChanges removes the deleted rows from the table, so later Select calls and
                ' row counts see only live rows.
                dtMain.AcceptChanges()

                foundDR = dtOverWrite.Select(strFilter)
                For j = 0 To foundDR.Length - 1

                    dr = dtMain.NewRow
                    ' Columns the overwrite table lacks are left unset in the inserted row, which
                    ' means DBNull unless the column has a default value.
                    For k = 0 To dtMain.Columns.Count - 1
                        If dtOverWrite.Columns.Contains(dtMain.Columns(k).ColumnName) = True Then
                            dr.Item(dtMain.Columns(k).ColumnName) = foundDR(j).Item(dtMain.Columns(k).ColumnName)
                        End If
                    Next k
                    dtMain.Rows.Add(dr)

                    foundDR(j).Item("AlreadyProcess") = 1
                Next j
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Renames dtData's columns to their MPOS names for one table type and drops the rest. A column
    ''' that has no mapping is kept under its own name only if it is UpdateDate (compared without
    ''' case) or one of keyIDName (compared exactly). Nothing changes when the mapping table is
    ''' empty or has no rows for tableType.
    ''' </summary>
    Private Sub MappingColumnNameToMPOSColumnName(ByRef dtData As DataTable, _
                                                  ByVal dtMappingColumn As DataTable, _
                                                  ByVal tableType As Integer, _
                                                  ByVal keyIDName() As String)
        If dtMappingColumn.Rows.Count = 0 Then Exit Sub

        Dim foundDR() As DataRow
        Dim isCanRemove As Boolean
        Dim i, j As Integer

        foundDR = dtMappingColumn.Select("TableTypeID = " & tableType)
        If foundDR.Length = 0 Then
            Exit Sub
        End If

        ' The For end value is read only once, so the guard stops the loop once removals have
        ' shrunk the column list. Stepping i back after a removal re-checks the column that slid
        ' into that slot: with columns A, B, C and B dropped, i returns to 1 and C is examined
        ' next.
        For i = 0 To dtData.Columns.Count - 1
            If i >= dtData.Columns.Count Then Exit For
            foundDR = dtMappingColumn.Select("TableTypeID = " & tableType & " AND TableFieldName = '" & dtData.Columns(i).ColumnName & "'")
            If foundDR.Length <> 0 Then
                ' Only the first mapping row found for the field is used.
                dtData.Columns(i).ColumnName = foundDR(0).Item("MPOSFieldName")
            Else
                isCanRemove = True
                Select Case UCase(dtData.Columns(i).ColumnName)
                    Case "UPDATEDATE"
                        isCanRemove = False
                    Case Else
                        For j = 0 To keyIDName.Length - 1
                            If dtData.Columns(i).ColumnName = keyIDName(j) Then
                                isCanRemove = False
                                Exit For
                            End If
                        Next j
                        If isCanRemove = True Then
                            dtData.Columns.Remove(dtData.Columns(i).ColumnName)
                            i = i - 1
                        End If
                End Select
            End If
        Next i
    End Sub

End Module
