' Runs PromoReport on the MariaDB that db/start.sh starts (or the one PROMOREPORT_ODBC names).
' The report uses fixed work tables, so these tests stay in one class and run one at a time.
Public Class PromoReportTests
    Implements IDisposable

    ''' <summary>
    ''' When PROMOREPORT_ODBC is unset, If falls back to the local MariaDB string; unlike Program,
    ''' an empty but set variable is passed through unchanged.
    ''' </summary>
    Private objCnn As New Odbc.OdbcConnection(If(Environment.GetEnvironmentVariable("PROMOREPORT_ODBC"), "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=pos;Uid=pos;Pwd=pos;"))
    Private Report As New PromotionReport.PromoReport
    ''' <summary>
    ''' The report fills these tables on each call, and each test reads them straight after that
    ''' call.
    ''' </summary>
    Private SummaryPromotion As DataTable, dtTable As DataTable, PromotionData As DataTable

    ''' <summary>
    ''' Each test gets a fresh instance, so this clears every table the report reads and reseeds the
    ''' same two shops, groups, products and price groups. No test sees another's bills.
    ''' </summary>
    Public Sub New()
        objCnn.Open()
        For Each Table In {"ordertransaction", "orderdetail", "orderdiscountdetail", "orderpromotiondiscountdetail", "PayByVoucher", "products", "ProductDept", "ProductGroup", "PromotionPriceGroup", "ProductLevel"}
            Insert("delete from " & Table)
        Next
        ' ProductLevel rows supply the shop names, so ShopID 1 reports as North and 2 as South.
        Insert("insert into ProductLevel values (?,?),(?,?)", 1, "North", 2, "South")
        Insert("insert into ProductGroup values (?,?),(?,?)", 1, "Drinks", 2, "Food")
        Insert("insert into ProductDept values (?,?),(?,?)", 1, 1, 2, 2)
        ' Each product row holds ID, department, code, name and the second-language name that
        ' LangID 2 selects ("Kafae" for Coffee).
        Insert("insert into products values (?,?,?,?,?),(?,?,?,?,?)", 1, 1, "C01", "Coffee", "Kafae", 2, 2, "B01", "Bread", "Khanom")
        Insert("insert into PromotionPriceGroup values (?,?),(?,?),(?,?),(?,?),(?,?),(?,?)", 10, "Member", 20, "Staff", 30, "Coupon", 40, "Voucher", 50, "Happy Hour", 60, "Buy 2")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Dispose()
    End Sub

    ''' <summary>
    ''' Values fill the ? markers in order, as in CDBUtil.List.
    ''' </summary>
    Private Sub Insert(ByVal sql As String, ByVal ParamArray Values() As Object)
        Dim objCmd As New Odbc.OdbcCommand(sql, objCnn)
        For Each Value In Values
            objCmd.Parameters.AddWithValue("", Value)
        Next
        objCmd.ExecuteNonQuery()
    End Sub

    ' A bill of ComputerID 1, paid unless its TransactionStatusID or ReceiptID say otherwise.
    Private Sub Bill(ByVal ID As Integer, ByVal ShopID As Integer, ByVal SaleDate As String, ByVal MemberPriceGroupID As Integer, ByVal StaffPriceGroupID As Integer, Optional ByVal TransactionStatusID As Integer = 2, Optional ByVal ReceiptID As Integer = 1)
        Insert("insert into ordertransaction values (?,1,?,?,?,?,?,?)", ID, ShopID, SaleDate, TransactionStatusID, ReceiptID, MemberPriceGroupID, StaffPriceGroupID)
    End Sub

    ' The bill's line 1, an "Open item" where FoodID is 0. Discounts: Member, Staff, Coupon, OtherPercent, EachProductOther, Voucher, PricePromotion.
    Private Sub Line(ByVal ID As Integer, ByVal FoodID As Integer, ByVal Amount As Integer, ByVal RetailPrice As Integer, ByVal Price As Integer, ByVal OrderStatusID As Integer, ByVal PromotionPriceID As Integer, ByVal PromotionNPriceID As Integer, ByVal ParamArray Discounts() As Object)
        Insert("insert into orderdetail values (?,1,1,?,?,?,?,'Open item')", ID, OrderStatusID, Amount, PromotionPriceID, PromotionNPriceID)
        ' The parameters run ID, FoodID, exactly seven discounts, then RetailPrice and Price. A
        ' Discounts array of any other length no longer matches the markers, and the insert fails.
        Insert("insert into orderdiscountdetail values (?,1,1,?,?,?,?,?,?,?,?,0,?,?)", New Object() {ID, FoodID}.Concat(Discounts).Concat(New Object() {RetailPrice, Price}).ToArray())
    End Sub

    ' The rows of a report table as "value|value|..." in its order, numbers without trailing zeros.
    Private Function Rows(ByVal Table As DataTable, ByVal ParamArray Columns() As String) As String()
        ' Decimal columns drop trailing zeros, so a stored 10.00 compares as "10".
        Return Table.Rows.Cast(Of DataRow).Select(Function(Row) String.Join("|", Columns.Select(Function(Column) If(TypeOf Row(Column) Is Decimal, CDec(Row(Column)).ToString("0.##", Globalization.CultureInfo.InvariantCulture), Row(Column).ToString)))).ToArray()
    End Function

    <Fact>
    Public Sub ProductReportPutsEachDiscountUnderItsPriceGroupPerShopAndAcrossShops()
        ' Bill 1 gives 10 Member on two coffees at 100. Bill 2, in shop 2, has 5 Member, an 8
        ' Coupon linked to group 30 by orderpromotiondiscountdetail, and a manual 2. Bill 3's 60
        ' to 45 price promotion becomes a 15 Happy Hour discount.
        Bill(1, 1, "2026-12-01", 10, 0) : Line(1, 1, 2, 100, 100, 1, 0, 0, 10, 0, 0, 0, 0, 0, 0)
        Bill(2, 2, "2026-12-01", 10, 0) : Line(2, 1, 1, 50, 50, 1, 0, 0, 5, 0, 8, 2, 0, 0, 0)
        Insert("insert into orderpromotiondiscountdetail values (2,1,1,4,?,?)", 30, 8)
        Bill(3, 1, "2026-12-01", 0, 0) : Line(3, 2, 1, 60, 45, 1, 50, 0, 0, 0, 0, 0, 0, 0, 0)

        Assert.Equal("Success", Report.PromotionDiscountReport(SummaryPromotion, 1, dtTable, PromotionData, "", "", 0, 1, 0, objCnn))
        ' PromotionData splits rows by shop. The manual 2 appears under PromotionID 0.
        Assert.Equal({"1|North|10|Member|Coffee|2|100|10", "1|North|50|Happy Hour|Bread|1|60|15", "2|South|0|Other Discount (Manual)|Coffee|1|50|2", "2|South|10|Member|Coffee|1|50|5", "2|South|30|Coupon|Coffee|1|50|8"},
                     Rows(PromotionData, "ShopID", "ShopName", "PromotionID", "PromotionName", "ProductName", "Amount", "TotalPrice", "Discount"))
        ' SummaryPromotion merges shops, so Member becomes amount 2+1=3, total 100+50=150 and
        ' discount 10+5=15.
        Assert.Equal({"0|Coffee|1|50|2", "10|Coffee|3|150|15", "30|Coffee|1|50|8", "50|Bread|1|60|15"}, Rows(SummaryPromotion, "PromotionID", "ProductName", "Amount", "TotalPrice", "Discount"))
    End Sub

    <Fact>
    Public Sub ProductReportSplitsStaffVoucherNPriceAndOtherDiscounts()
        ' The Staff 5 lands under the bill's staff group 20. The voucher 7 lands under group 40,
        ' through orderpromotiondiscountdetail.
        Bill(1, 1, "2026-12-01", 0, 20) : Line(1, 1, 1, 50, 50, 1, 0, 0, 0, 5, 0, 0, 1, 7, 0)
        Insert("insert into orderpromotiondiscountdetail values (1,1,1,5,?,?)", 40, 7)
        Bill(2, 1, "2026-12-01", 0, 0) : Line(2, 2, 2, 80, 80, 1, 0, 60, 0, 0, 0, 0, 0, 0, 20)
        Bill(3, 1, "2026-12-01", 0, 0) : Line(3, 2, 1, 40, 0, 5, 0, 60, 0, 0, 0, 0, 0, 0, 0)
        ' Bill 4's OtherPercent 4 joins bill 1's EachProductOther 1 in group 0, giving amount 2
        ' and discount 5.
        Bill(4, 1, "2026-12-01", 0, 0) : Line(4, 1, 1, 50, 50, 1, 0, 0, 0, 0, 4, 0, 0, 0, 0)

        Report.PromotionDiscountReport(SummaryPromotion, 1, dtTable, PromotionData, "", "", 0, 1, 0, objCnn)
        Assert.Equal({"0|Coffee|2|5", "20|Coffee|1|5", "40|Coffee|1|7", "60|Bread|3|60"}, Rows(PromotionData, "PromotionID", "ProductName", "Amount", "Discount"))
    End Sub

    <Fact>
    Public Sub ReportKeepsPaidBillsOfTheShopFromTheStartDayToBeforeTheEndDay()
        ' The discounts are powers of two, so each expected sum shows exactly which bills were
        ' kept.
        Bill(1, 1, "2026-12-01", 10, 0) : Line(1, 1, 1, 50, 50, 1, 0, 0, 1, 0, 0, 0, 0, 0, 0)
        Bill(2, 2, "2026-12-01", 10, 0) : Line(2, 1, 1, 50, 50, 1, 0, 0, 2, 0, 0, 0, 0, 0, 0)
        Bill(3, 1, "2026-12-03", 10, 0) : Line(3, 1, 1, 50, 50, 1, 0, 0, 4, 0, 0, 0, 0, 0, 0)
        Bill(4, 1, "2026-11-30", 10, 0) : Line(4, 1, 1, 50, 50, 1, 0, 0, 8, 0, 0, 0, 0, 0, 0)
        Bill(5, 1, "2026-12-02", 10, 0, 3) : Line(5, 1, 1, 50, 50, 1, 0, 0, 16, 0, 0, 0, 0, 0, 0)
        Bill(6, 1, "2026-12-02", 10, 0, 2, 0) : Line(6, 1, 1, 50, 50, 1, 0, 0, 32, 0, 0, 0, 0, 0, 0)

        ' With shop 1 and a start of 12-01 and end of 12-03, only bill 1 counts. Bill 3 on the end
        ' day is left out, and bill 2 belongs to shop 2.
        Report.PromotionDiscountReport(SummaryPromotion, 1, dtTable, PromotionData, "'2026-12-01'", "'2026-12-03'", 1, 1, 0, objCnn)
        Assert.Equal({"1|1"}, Rows(PromotionData, "ShopID", "Discount"))
        ' With an empty end date, shop 1 totals 1+4+8=13, so the 11-30 bill counts and the start
        ' date no longer applies. The 16 and 32 bills (status 3, receipt 0) stay out.
        Report.PromotionDiscountReport(SummaryPromotion, 1, dtTable, PromotionData, "'2026-12-01'", "", 0, 1, 0, objCnn)
        Assert.Equal({"1|13", "2|2"}, Rows(PromotionData, "ShopID", "Discount"))
    End Sub

    <Fact>
    Public Sub FreeItemReportKeepsOnlyWhatWasGivenAway()
        Bill(1, 1, "2026-12-01", 0, 0) : Line(1, 1, 1, 50, 50, 1, 0, 0, 0, 0, 50, 0, 0, 0, 0)
        Insert("insert into orderpromotiondiscountdetail values (1,1,1,4,?,?)", 30, 50)
        Bill(2, 1, "2026-12-01", 10, 0) : Line(2, 1, 1, 50, 50, 1, 0, 0, 5, 0, 0, 0, 0, 0, 0)

        ' ReportType 99 keeps only the coupon that covers the whole 50 price. The partial Member 5
        ' on bill 2 is dropped.
        Report.PromotionDiscountReport(SummaryPromotion, 99, dtTable, PromotionData, "", "", 0, 1, 0, objCnn)
        Assert.Equal({"1|Coupon|Coffee|1|50|50"}, Rows(PromotionData, "ShopID", "PromotionName", "ProductName", "Amount", "TotalPrice", "Discount"))
        Assert.Equal({"Coupon|Coffee|50"}, Rows(SummaryPromotion, "PromotionName", "ProductName", "Discount"))
    End Sub

    <Fact>
    Public Sub OldReportLooksUpCouponAndVoucherInPayByVoucherAndNamesOpenItems()
        Bill(1, 1, "2026-12-01", 0, 0) : Line(1, 1, 1, 50, 50, 1, 0, 0, 0, 0, 8, 0, 0, 6, 0)
        ' The old report has no orderpromotiondiscountdetail rows here. It maps bill 1's coupon 8
        ' to group 30 and voucher 6 to group 40 through these PayByVoucher rows.
        Insert("insert into PayByVoucher values (1,1,4,?),(1,1,5,?)", 30, 40)
        ' FoodID 0 matches no product, so the expected row shows code "-" and the line's own "Open
        ' item" text.
        Bill(2, 1, "2026-12-01", 0, 0) : Line(2, 0, 1, 30, 30, 1, 0, 0, 0, 0, 0, 3, 0, 0, 0)

        Assert.Equal("Success", Report.PromotionDiscountReportOld(SummaryPromotion, 1, dtTable, PromotionData, "", "", 0, 1, 0, objCnn))
        Assert.Equal({"0|-|Open item|3", "30|C01|Coffee|8", "40|C01|Coffee|6"}, Rows(PromotionData, "PromotionID", "ProductCode", "ProductName", "Discount"))
    End Sub

    <Fact>
    Public Sub ProductGroupReportSumsEachPromotionPerShopAndGroup()
        Bill(1, 1, "2026-12-01", 10, 0) : Line(1, 1, 1, 50, 50, 1, 0, 0, 10, 0, 0, 0, 0, 0, 0)
        Bill(2, 1, "2026-12-01", 10, 0) : Line(2, 2, 1, 50, 50, 1, 0, 0, 5, 0, 0, 0, 0, 0, 0)
        Bill(3, 2, "2026-12-01", 10, 0) : Line(3, 1, 1, 50, 50, 1, 0, 0, 3, 0, 0, 0, 0, 0, 0)

        ' ReportType 2 sums by product group through ProductDept, so shop 1's two Member discounts
        ' stay apart as Drinks 10 and Food 5.
        Assert.Equal("Success", Report.PromotionDiscountReport(SummaryPromotion, 2, dtTable, PromotionData, "", "", 0, 1, 0, objCnn))
        Assert.Equal({"1|Member|Drinks|10", "1|Member|Food|5", "2|Member|Drinks|3"}, Rows(PromotionData, "ShopID", "PromotionName", "ProductGroupName", "Discount"))
    End Sub

    <Fact>
    Public Sub NineArgumentReportPutsCouponsUnderTheBillsPayByVoucherGroupAndDropsItsWorkTables()
        Bill(1, 1, "2026-12-01", 0, 0) : Line(1, 1, 1, 50, 50, 1, 0, 0, 0, 0, 8, 0, 0, 0, 0)
        Insert("insert into PayByVoucher values (1,1,4,?)", 30)

        ' This overload takes no SummaryPromotion. LangID 2 makes names come from ProductName1, so
        ' Coffee reports as Kafae.
        Assert.Equal("Success", Report.PromotionDiscountReport(1, dtTable, PromotionData, "", "", 0, 2, 0, objCnn))
        Assert.Equal({"1|Coupon|Kafae|8"}, Rows(PromotionData, "ShopID", "PromotionName", "ProductName", "Discount"))
        ' After the call, no dummypromotion work table may remain in the current database.
        Dim objCmd As New Odbc.OdbcCommand("select count(*) from information_schema.tables where table_schema=database() and table_name like 'dummypromotion%'", objCnn)
        Assert.Equal(0L, CLng(objCmd.ExecuteScalar()))
    End Sub

End Class
