''' <summary>
''' Checks ExportProductDataToDataSet and ExportPromotionDataToDataSet, which read the product and
''' promotion tables for shop 1 into a DataSet and reshape them for export. The constructor seeds
''' overwrite rows for two shops, price rows inside and outside the current window, and component,
''' comment, sale-mode and field-mapping rows. Each test can then check which rows survive, which
''' values are replaced and which columns are renamed. Besides the source tables, CommentProduct and
''' MenuFixComment are expected, filled from the code pairs in ProductFixCommentData.
''' </summary>
Public Class ExportTests
    Inherits DbTest

    Public Sub New()
        Exec("INSERT INTO ProductGroup VALUES (1, 'G1', 'Food')")
        ' The two rows differ only in their first value, the shop, so the export for shop 1 must
        ' take only the first.
        Exec("INSERT INTO ProductGroupOverWrite VALUES (1, 1, 'Food of shop 1'), (2, 1, 'Food of shop 2')")
        Exec("INSERT INTO ProductDept VALUES (1, 1, 'D1', 'Main')")
        Exec("INSERT INTO ProductShopOverWrite VALUES (1, 2, 'Soup special')")
        ' Rows 1, 2 and 4 span yesterday to tomorrow, row 3 covers a single day twenty days back
        ' and row 5 a range in 2001. Row 4 has 0 in its fifth place where the others have 1.
        Exec("INSERT INTO ProductPrice VALUES (1, 1, 55, 1, 1, @p0, @p1), (2, 1, 60, 2, 1, @p0, @p1), (3, 2, 99, 1, 1, @p2, @p2), (4, 2, 35, 1, 0, @p0, @p1), (5, 2, 77, 1, 1, '2001-01-01', '2001-12-31')",
             Today.AddDays(-1), Today.AddDays(1), Today.AddDays(-20))
        Exec("INSERT INTO ProductPriceOverWrite VALUES (1, 2, 65), (2, 1, 11)")
        Exec("INSERT INTO PComponentGroup VALUES (1, 1, 1, 'Side', 1)")
        Exec("INSERT INTO ProductComponent VALUES (1, 1, 1, 10, 1), (1, 1, 1, 11, 1), (1, 2, 1, 13, 1)")
        Exec("INSERT INTO ProductComponentOverWrite VALUES (1, 1, 1, 1, 12, 2)")
        ' The doubled quote makes the second code P'9, a code containing a single quote.
        Exec("INSERT INTO ProductFixCommentData VALUES ('P1', 'P2'), ('P''9', 'P2')")
        Exec("INSERT INTO CommentTransDept VALUES (5, 'C', 'Comments', 0, 1)")
        Exec("INSERT INTO CommentTransItem VALUES (5, 50, 'C1', 'No ice', 0, 1)")
        Exec("INSERT INTO MenuCommentGroup VALUES (5, 'Comments')")
        Exec("INSERT INTO MenuComment VALUES (50, 5, 'No ice', NULL, 'ice', 1)")
        Exec("INSERT INTO SaleMode VALUES (1, 'Eat in'), (2, 'Take away')")
        Exec("INSERT INTO MPOS_MappingFieldInDataTable VALUES (1, 'ProductGroupName', 'GroupName')")
    End Sub

    <Fact>
    Public Sub ProductExportAppliesShopOverwritesCurrentMainPricesVatCommentsAndMapping()
        Dim ds As DataSet = Nothing
        Assert.True(POSWebManageTransaction.ExportProductDataToDataSet(Db, Conn, Today, 1, ds, ResultText), ResultText)
        Dim group As DataTable = ds.Tables("ProductGroup")
        ' Sorting by name length (9, 10, 14) fixes the order. The mapping row renames
        ' ProductGroupName to GroupName, an UpdateDate column is added, and the seeded column
        ' holding 'G1' is dropped.
        Assert.Equal({"GroupName", "UpdateDate", "ProductGroupID"}, group.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).OrderBy(Function(n) n.Length).ToArray())
        Assert.Equal("Food of shop 1", group.Rows(0)("GroupName"))

        Dim products As DataTable = ds.Tables("Products")
        Dim rice As DataRow = products.Select("ProductID = 1")(0), soup As DataRow = products.Select("ProductID = 2")(0)
        ' Rice's plain and first-mode prices are 55, from its current row; its second-mode price
        ' is expected as 65 rather than the 60 seeded in price row 2.
        Assert.Equal({55D, 55D, 65D, 7D}, {CDec(rice("ProductPricePerUnit")), CDec(rice("ProductPricePerUnit1")), CDec(rice("ProductPricePerUnit2")), CDec(rice("VATRate"))})
        ' Soup's only row in the window has 0 in the fifth place, and its 99 and 77 rows are dated
        ' in the past, so no first-mode price is found.
        Assert.Equal(0D, CDec(soup("ProductPricePerUnit1")))
        Assert.Equal("Soup special", soup("ProductName"))
        ' A missing image link is expected as an empty string, not DBNull.
        Assert.Equal("", rice("MenuImageLink"))
        ' Four of the five seeded price rows are expected in the exported price table.
        Assert.Equal(4, ds.Tables("ProductPrice").Rows.Count)

        ' The overwrite row replaces materials 10 and 11, whose leading values match its own, with
        ' 12; the row for material 13 differs in its second value and is kept.
        Assert.Equal({12, 13}, ds.Tables("ProductComponent").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("MaterialID"))).OrderBy(Function(n) n).ToArray())
        ' Both tables hold one row, the pair P1, P2 turned into 1 and 2; the pair starting with
        ' P'9 yields no row and does not make the export fail.
        For Each name As String In {"CommentProduct", "MenuFixComment"}
            Assert.Equal(1, ds.Tables(name).Rows.Count)
            Assert.Equal({1, 2}, ds.Tables(name).Rows(0).ItemArray.Select(Function(v) CInt(v)).ToArray())
        Next
        Assert.Equal("No ice", ds.Tables("CommentTransItem").Rows(0)("CommentItemName"))
        ' The _2 column carries the fifth seeded value, 'ice'.
        Assert.Equal("ice", ds.Tables("MenuComment").Rows(0)("MenuCommentName_2"))
        Assert.Equal(2, ds.Tables("SaleMode").Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductExportWithoutANeededTableFails()
        ' MySQL commits RENAME TABLE at once, so the Finally block must rename the table back, or
        ' later tests would find no SaleMode.
        Exec("RENAME TABLE SaleMode TO SaleModeAway")
        Try
            Dim ds As DataSet = Nothing
            ' The stub's ExportTables skips absent tables silently, so this failure and its
            ' message naming SaleMode have to come from ExportProductDataToDataSet itself.
            Assert.False(POSWebManageTransaction.ExportProductDataToDataSet(Db, Conn, Today, 1, ds, ResultText))
            Assert.Contains("SaleMode", ResultText)
        Finally
            Exec("RENAME TABLE SaleModeAway TO SaleMode")
        End Try
    End Sub

    <Fact>
    Public Sub PromotionExportBuildsButtonsStringsAndGroupDiscounts()
        ' Row 1 is 10 percent, rows 2 and 3 are fixed amounts of 20 and 15, and row 4's window
        ' lies in 2001. The week and month strings are given padded, comma-edged, empty and NULL.
        Exec("INSERT INTO PromotionPriceGroup (PriceGroupID, TypeID, PromotionPriceName, PriceFromDate, PriceToDate, WeeklyString, MonthlyString, DiscountAmount, PercentDiscount, AmountType) VALUES " &
             "(1, 4, 'Happy hour', @p0, @p1, ' ,1,3, ', ',5,', 0, 10, 0), (2, 5, 'Coupon', @p0, @p1, NULL, NULL, 20, 0, 0), (3, 4, 'Fixed', @p0, @p1, '', '', 15, 0, 0), (4, 2, 'Old', '2001-01-01', '2001-02-01', '', '', 0, 0, 0)",
             Today.AddDays(-1), Today.AddDays(1))
        ' These rows point at groups 1 and 3 and carry no discount of their own; the export is
        ' expected to fill them from their group.
        Exec("INSERT INTO PromotionProductDiscount VALUES (1, 1, 0, 0, 0), (3, 2, 0, 0, 1)")
        Exec("INSERT INTO VoucherDetail VALUES (2, 'HDR')")
        Exec("INSERT INTO DiscountButton VALUES ('HDR', 'Coupon of twenty')")
        Dim ds As DataSet = Nothing
        Assert.True(POSWebManageTransaction.ExportPromotionDataToDataSet(Db, Conn, Today, 1, ds, ResultText), ResultText)

        Dim promotions As DataTable = ds.Tables("PromotionPriceGroup")
        ' Row 4's window ended in 2001, so only groups 1 to 3 remain.
        Assert.Equal({1, 2, 3}, promotions.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("PriceGroupID"))).ToArray())
        ' Spaces and edge commas are stripped, so ' ,1,3, ' becomes '1,3' and ',5,' becomes '5'; a
        ' group without a button row keeps its own name.
        Assert.Equal({"1,3", "5", "Happy hour"}, {CStr(promotions.Rows(0)("WeeklyString")), CStr(promotions.Rows(0)("MonthlyString")), CStr(promotions.Rows(0)("ButtonName"))})
        ' Group 2 reaches its button through VoucherDetail, which gives header HDR, and
        ' DiscountButton then maps HDR to 'Coupon of twenty'.
        Assert.Equal({"HDR", "Coupon of twenty"}, {CStr(promotions.Rows(1)("CouponHeader")), CStr(promotions.Rows(1)("ButtonName"))})
        Assert.Equal(20D, CDec(promotions.Rows(1)("VoucherAmount")))

        Dim discounts As DataTable = ds.Tables("PromotionProductDiscount")
        ' Group 1 is a percent promotion, so its row gets DiscountPercent 10 and AmountOrPercent
        ' 1. Group 3 is a fixed amount, so its row gets DiscountAmount 15 and AmountOrPercent 0.
        Assert.Equal({10D, 1D}, {CDec(discounts.Rows(0)("DiscountPercent")), CDec(discounts.Rows(0)("AmountOrPercent"))})
        Assert.Equal({15D, 0D}, {CDec(discounts.Rows(1)("DiscountAmount")), CDec(discounts.Rows(1)("AmountOrPercent"))})
    End Sub
End Class
