Imports POSMySQL.GlobalFunctions
Imports POSMySQL.POSControl
Imports System.Data.Odbc

''' <summary>
''' Builds promotion-discount reports for a point-of-sale database. Each method copies discounted
''' order lines into a scratch table and splits every line's discount among the price groups that
''' caused it. It writes one row per split into a second scratch table, then aggregates that table
''' into the DataTables returned through ByRef parameters. All SQL runs on the caller's open ODBC
''' connection.
''' </summary>
Public Class PromoReport

    ''' <summary>
    ''' Every SQL statement written in this class goes through this helper: sqlExecute for DROP,
    ''' CREATE and INSERT commands, and List for queries that return a DataTable.
    ''' </summary>
    Private objDB As New CDBUtil
    ''' <summary>
    ''' Used for ProductNameForReport, which takes the LangID and returns the column name each
    ''' method reads as the product name.
    ''' </summary>
    Private getReport As New GenReports
    Private DateTimeUtil As New MyDateTime
    Private FormatDocNumber As New FormatText

    ' ****************************************** Promotion Discount Detail Report ******************************************

    Function PromotionDiscountReport(ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As Odbc.OdbcConnection) As String
        ' Fills dtTable with one row per discounted order line, and PromotionData with the
        ' discount totals grouped as ReportType selects. The steps must run in this order: build
        ' the filter clause, fill DummyPromotionDiscount, read the grouped line table, split each
        ' line into DummyPromotionDiscountSummary, aggregate, then drop both scratch tables.
        Dim FullDocumentNumber As String, DocPrefix As String, stringLength As Integer

        Dim BillDisc As Double
        Dim PromoName As String
        Dim GetDiscount As Double
        Dim getRevenue As String
        Dim sumAmount As Double, sumDiscount As Double, TempDiscount As Double, sumAllDiscount As Double
        Dim PaidByVoucher As DataTable, PaidByCredit As DataTable
        Dim ProductName As String

        Dim wPref As New CPreferences
        ' Preference set 1 is read first, and Rows(0) is indexed directly below, so this table
        ' needs at least one row or the method throws before any scratch table is touched.
        Dim RsPref As DataTable = wPref.PropertyInfo(1, objCnn)

        Dim i As Integer, x As Integer, Y As Integer

        Dim sql As String
        Dim ConTemp As String

        Dim Amount As Double, CostperUnit As Double, TotalPrice As Double, Discount As Double, SumDisc As Double

        ' When the ImportDataToCopyTable preference is 1, DocPrefix is ShopID padded with leading
        ' zeros to four characters. ShopID 7 gives 4-1=3 zeros and "0007", and ShopID 123 gives
        ' "0123". A ShopID of four or more digits gets no zeros, because the loop's upper bound
        ' falls below 1.
        If RsPref.Rows(0)("ImportDataToCopyTable") = 1 Then

            For x = 1 To (4 - Len(ShopID.ToString))
                ConTemp = ConTemp & "0"
            Next

            DocPrefix = ConTemp & ShopID.ToString

        Else
            DocPrefix = ""
        End If

        ' sqlCmd collects extra WHERE conditions, each starting with AND, which are appended to
        ' the end of the line query.
        Dim sqlCmd As String = ""

        ' A ShopID of 0 or less adds no shop condition, so every shop's sales are included; a
        ' positive ShopID narrows the query to that one shop.
        If ShopID > 0 Then
            sqlCmd &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' The date condition is added only when both strings are non-empty; if either is empty,
        ' the report spans all dates. The strings are pasted into the SQL as they are, so they
        ' must already be valid SQL values such as quoted dates. The range is half-open, so a
        ' SaleDate equal to EndDate is excluded.
        If Not StartDate = "" And Not EndDate = "" Then
            sqlCmd &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        sql = ""
        ' The returned string is spliced into the select list of the grouped query and is also the
        ' column key used to read each row's name in the loop. It must therefore name a column
        ' that exists in DummyPromotionDiscount.
        ProductName = getReport.ProductNameForReport(LangID, objCnn)

        ' Dropping first lets the CREATE below succeed whether or not an earlier run left the
        ' table behind.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)

        ' Column order matters here: the INSERT that fills this table names no columns, so the
        ' SELECT built next must list its 25 values in exactly this order.
        objDB.sqlExecute("create table DummyPromotionDiscount (" & _
        "ShopID int, " & _
        "OrderStatusID int, " & _
        "OrderDetailID int, " & _
        "TransactionID int, " & _
        "ComputerID int, " & _
        "MemberDiscount decimal(18,4)," & _
        "StaffDiscount decimal(18,4)," & _
        "CouponDiscount decimal(18,4)," & _
        "OtherPercentDiscount decimal(18,4)," & _
        "EachProductOtherDiscount decimal(18,4)," & _
        "VoucherDiscount decimal(18,4)," & _
        "PricePromotionDiscount decimal(18,4)," & _
        "SalePrice decimal(18,4)," & _
        "TotalRetailPrice decimal(18,4)," & _
        "TotalPrice decimal(18,4)," & _
        "Amount decimal(18,4), " & _
        "MemberPriceGroupID int," & _
        "StaffPriceGroupID int," & _
        "CouponPriceGroupID int," & _
        "PromotionPriceID int, " & _
        "PromotionNPriceID int, " & _
        "ProductID int, " & _
        "ProductName varchar(255), " & _
        "ProductName1 varchar(255), " & _
        "ProductCode varchar(255) " & _
        ")", objCnn)

        ' Picks each discount-detail row of a completed sale (TransactionStatusID 2 and ReceiptID
        ' above 0) that carries a discount. That means any non-zero discount column, an N-price
        ' promotion on a line with OrderStatusID 5, or a price promotion whose retail total
        ' exceeds the charged total. The comma-joined tables are inner joins, so a discount row
        ' without its transaction, product or order line is dropped. PayByVoucher is outer-joined
        ' per transaction, and no voucher row gives CouponPriceGroupID 0.
        sql = "select " & _
        "a.ShopID," & _
        "d.OrderStatusID," & _
        "b.OrderDetailID," & _
        "b.TransactionID," & _
        "b.ComputerID," & _
        "b.MemberDiscount," & _
        "b.StaffDiscount," & _
        "b.CouponDiscount," & _
        "b.OtherPercentDiscount," & _
        "b.EachProductOtherDiscount," & _
        "b.VoucherDiscount," & _
        "b.PricePromotionDiscount," & _
        "b.SalePrice," & _
        "b.TotalRetailPrice," & _
        "b.TotalPrice," & _
        "d.Amount," & _
        "a.MemberPriceGroupID," & _
        "a.StaffPriceGroupID," & _
        "IF(c.PriceGroupID is NULL,0,c.PriceGroupID) AS CouponPriceGroupID," & _
        "d.PromotionPriceID," & _
        "d.PromotionNPriceID," & _
        "p.ProductID," & _
        "p.ProductName," & _
        "p.ProductName1," & _
        "p.ProductCode " & _
        "from (ordertransaction a, orderdiscountdetail b, products p, orderdetail d) " & _
        "left outer join PayByVoucher c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID " & _
        "where a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID AND b.FoodID=p.ProductID AND b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ComputerID=d.ComputerID AND a.TransactionStatusID=2 AND a.ReceiptID>0  AND (b.MemberDiscount<>0 OR b.StaffDiscount<>0 OR b.CouponDiscount<>0 OR b.OtherPercentDiscount<>0 OR b.EachProductOtherDiscount<>0 OR b.VoucherDiscount<>0 OR b.PricePromotionDiscount<>0 OR (d.PromotionNpriceID>0 AND d.OrderStatusID=5) OR (d.PromotionPriceID > 0 AND (b.TotalRetailPrice-b.TotalPrice) > 0))" & sqlCmd

        ' INSERT ... SELECT copies all matching rows in one statement; sqlCmd was appended to the
        ' SELECT's WHERE, so the shop and date filters apply here.
        objDB.sqlExecute("insert into DummyPromotionDiscount " & sql, objCnn)

        ' Grouping by shop, order line, transaction and computer folds the copies that the
        ' PayByVoucher join makes when a transaction has several voucher rows, leaving one row per
        ' order line. count(*) holds how many copies were folded, and the other columns come from
        ' one of them. This table is also handed back to the caller as dtTable.
        dtTable = objDB.List("select count(*),ShopID,OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,CouponPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID," & ProductName & ",ProductCode from DummyPromotionDiscount group by ShopID,OrderDetailID,TransactionID,ComputerID", objCnn)

        ' Each summary row records one slice of one order line's discount. PromotionID is the
        ' price group credited, with 0 for what no group claims. Amount and PricePerUnit rebuild
        ' the line's retail value, and Discount is the slice itself.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        getRevenue = "8"
        sumDiscount = 0
        CostperUnit = 0
        sumAllDiscount = 0
        ' Walks the grouped order lines; one pass can add several summary rows for the same line,
        ' one per price group that takes a share of its discount.
        For Y = 0 To dtTable.Rows.Count - 1
            ' Unit retail price, used later as Amount*PricePerUnit to rebuild the line's retail
            ' total: retail 300 over 3 items gives 100. The summary column keeps four decimals, so
            ' retail 100 over 3 items is stored as 33.3333 and rebuilds to 99.9999.
            CostperUnit = (dtTable.Rows(Y).Item("TotalRetailPrice") / dtTable.Rows(Y).Item("Amount"))
            ' SumDisc collects what this line has credited to named groups so far. It must restart
            ' at zero for each line, because the residual below is measured against it.
            SumDisc = 0
            ' A member price group on the transaction receives the line's MemberDiscount whenever
            ' the group ID is non-zero, even if that discount is 0.
            If dtTable.Rows(Y).Item("MemberPriceGroupID") <> 0 Then
                ' Product code and name have each single quote doubled before they are placed
                ' inside quoted SQL text, so Kid's Meal is written as 'Kid''s Meal'.
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("MemberPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("MemberDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("MemberDiscount")
            End If
            ' Same rule for a staff price group: StaffDiscount is credited to StaffPriceGroupID
            ' whenever that ID is non-zero.
            If dtTable.Rows(Y).Item("StaffPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("StaffPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("StaffDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("StaffDiscount")
            End If

            ' CouponDiscount and VoucherDiscount are credited together to the group found through
            ' PayByVoucher. When the transaction had no voucher row, the ID is 0 and both amounts
            ' fall through to the residual.
            If dtTable.Rows(Y).Item("CouponPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("CouponPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("CouponDiscount") + dtTable.Rows(Y).Item("VoucherDiscount")).ToString & ")", objCnn)
                SumDisc = SumDisc + (dtTable.Rows(Y).Item("CouponDiscount") + dtTable.Rows(Y).Item("VoucherDiscount"))
            End If

            ' A price promotion is credited with the gap between retail and charged total:
            ' TotalRetailPrice 120 and TotalPrice 100 credit 20 to PromotionPriceID.
            If dtTable.Rows(Y).Item("PromotionPriceID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
            End If

            ' For an N-price promotion, a non-zero PricePromotionDiscount is credited as it is;
            ' otherwise the retail-minus-charged gap is used.
            If dtTable.Rows(Y).Item("PromotionNPriceID") <> 0 Then
                If dtTable.Rows(Y).Item("PricePromotionDiscount") <> 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("PricePromotionDiscount").ToString & ")", objCnn)
                    SumDisc = SumDisc + dtTable.Rows(Y).Item("PricePromotionDiscount")
                Else
                    ' In this method the gap goes to the N-price group without any OrderStatusID
                    ' check.
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                    SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
                End If
            End If

            ' TempDiscount is the whole discount the line shows: member, staff, coupon and voucher
            ' amounts, plus the retail-minus-charged gap, plus PricePromotionDiscount.
            ' OtherPercentDiscount and EachProductOtherDiscount are left out here because they are
            ' added to the residual row separately.
            TempDiscount = (dtTable.Rows(Y).Item("MemberDiscount") + dtTable.Rows(Y).Item("StaffDiscount") + dtTable.Rows(Y).Item("CouponDiscount") + dtTable.Rows(Y).Item("VoucherDiscount")) + dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice") + dtTable.Rows(Y).Item("PricePromotionDiscount")

            ' The residual is what no group claimed. Example: MemberDiscount 10 with a member
            ' group, CouponDiscount 5 with no coupon group, and retail 100 charged 90 with no
            ' price promotion. Then TempDiscount = 10+5+10 = 25, SumDisc = 10, and Discount = 15.
            If TempDiscount <> SumDisc Then
                Discount = TempDiscount - SumDisc
            Else
                Discount = 0
            End If

            ' sumAllDiscount is reassigned, not accumulated, for each line: the two manual
            ' discount columns plus the residual. Continuing the example with OtherPercentDiscount
            ' 2, it becomes 2 + 15 = 17.
            sumAllDiscount = dtTable.Rows(Y).Item("OtherPercentDiscount") + dtTable.Rows(Y).Item("EachProductOtherDiscount")
            If Discount <> 0 Then
                sumAllDiscount += Discount
            End If
            '-----------08 Mar 2006 start-------------

            If sumAllDiscount <> 0 Then
                ' The unclaimed part is filed under PromotionID 0, which the final queries label
                ' "Other Discount (Manual)" when PromotionPriceGroup has no group with ID 0. A
                ' fully claimed line adds no such row. A negative value is written too, since the
                ' test only skips zero.
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & "0" & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & sumAllDiscount.ToString & ")", objCnn)
            End If
            '-----------08 Mar 2006 end-------------

        Next

        ' ReportType 1 gives one row per shop, promotion and product, with summed quantity,
        ' rebuilt retail total and summed discount; the shop name comes from ProductLevel.
        If ReportType = 1 Then
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"
        ElseIf ReportType = 99 Then
            ' ReportType 99 keeps the same grouping but first keeps only summary rows whose
            ' rebuilt retail value equals their Discount, that is, slices that discount the line
            ' down to nothing. The test runs on each row before grouping, not on group totals.
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where (amount*priceperunit)-discount = 0 group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"
        Else
            ' Any other ReportType groups by product group instead of product, reached through
            ' Products, ProductDept and ProductGroup with inner joins. A summary row whose product
            ' has no department or group is therefore left out.
            sql = "select a.ShopID,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,pg.ProductGroupID,pg.ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from (DummyPromotionDiscountSummary a, Products p, ProductDept pd, ProductGroup pg) left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID group by a.PromotionID,pg.ProductGroupID,pg.ProductGroupName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,pg.ProductGroupID,a.PromotionID,a.ProductName"
        End If

        ' PromotionData receives the chosen aggregate; it has to be read before the scratch tables
        ' are dropped below.
        PromotionData = objDB.List(sql, objCnn)

        ' Both scratch tables are removed once the results are held in DataTables, so nothing can
        ' read them after this method returns.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        ' The result is the constant "Success" whenever execution reaches this point; the data
        ' itself reaches callers only through the ByRef tables.
        PromotionDiscountReport = "Success"

    End Function

    ''' <summary>
    ''' Produces the same detail and aggregate tables as PromotionDiscountReport, plus
    ''' SummaryPromotion, a cross-shop total per promotion and product for ReportType 1 and 99.
    ''' Lines are gathered with outer joins, which keep lines whose FoodID is 0. Coupon and voucher
    ''' discounts are each looked up separately in PayByVoucher by TypeID. The scratch tables are
    ''' left in place on return, and the next call drops and rebuilds them.
    ''' </summary>
    Function PromotionDiscountReportOld(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As Odbc.OdbcConnection) As String
        Dim FullDocumentNumber As String, DocPrefix As String, stringLength As Integer

        Dim BillDisc As Double
        Dim PromoName As String
        Dim GetDiscount As Double
        Dim getRevenue As String
        Dim sumAmount As Double, sumDiscount As Double, TempDiscount As Double, sumAllDiscount As Double
        Dim PaidByVoucher As DataTable, PaidByCredit As DataTable
        Dim ProductName As String

        Dim wPref As New CPreferences
        Dim RsPref As DataTable = wPref.PropertyInfo(1, objCnn)

        Dim i As Integer, x As Integer, Y As Integer

        Dim sql As String
        Dim ConTemp As String

        Dim Amount As Double, CostperUnit As Double, TotalPrice As Double, Discount As Double, SumDisc As Double

        ' Same padding rule as in PromotionDiscountReport: ShopID with leading zeros up to four
        ' characters when the preference is 1, and empty otherwise.
        If RsPref.Rows(0)("ImportDataToCopyTable") = 1 Then

            For x = 1 To (4 - Len(ShopID.ToString))
                ConTemp = ConTemp & "0"
            Next

            DocPrefix = ConTemp & ShopID.ToString

        Else
            DocPrefix = ""
        End If

        Dim sqlCmd As String = ""

        If ShopID > 0 Then
            sqlCmd &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        ' VB's And evaluates both comparisons; if either string is empty, sale dates are left
        ' unrestricted.
        If Not StartDate = "" And Not EndDate = "" Then
            sqlCmd &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        sql = ""
        ProductName = getReport.ProductNameForReport(LangID, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        ' This table has no CouponPriceGroupID column, so its 24 columns must match the 24 values
        ' of the SELECT below, in order.
        objDB.sqlExecute("create table DummyPromotionDiscount (ShopID int,OrderStatusID int, OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductName1 varchar(255), ProductCode varchar(255) )", objCnn)
        ' Outer joins keep discount rows whose FoodID is 0. Such a line gets ProductID 0, the
        ' order line's OtherFoodName as both names, and '-' as its code.
        sql = "select a.ShopID,d.OrderStatusID,b.OrderDetailID,b.TransactionID,b.ComputerID,b.MemberDiscount,b.StaffDiscount,b.CouponDiscount,b.OtherPercentDiscount,b.EachProductOtherDiscount,b.VoucherDiscount,b.PricePromotionDiscount,b.SalePrice,b.TotalRetailPrice,b.TotalPrice,d.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,d.PromotionPriceID,d.PromotionNPriceID,IF(b.FoodID=0,0,p.ProductID) As ProductID,IF(b.FoodID=0,d.OtherFoodName,p.ProductName) As ProductName,IF(b.FoodID=0,d.OtherFoodName,p.ProductName1) AS ProductName1,IF(b.FoodID=0,'-',p.ProductCode) As ProductCode from ordertransaction a left outer join orderdiscountdetail b on a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID left outer join products p on b.FoodID=p.ProductID left outer join orderdetail d on b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ComputerID=d.ComputerID where a.TransactionStatusID=2 AND a.ReceiptID>0  AND (b.MemberDiscount<>0 OR b.StaffDiscount<>0 OR b.CouponDiscount<>0 OR b.OtherPercentDiscount<>0 OR b.EachProductOtherDiscount<>0 OR b.VoucherDiscount<>0 OR b.PricePromotionDiscount<>0 OR (d.PromotionNpriceID>0 AND d.OrderStatusID=5) OR (d.PromotionPriceID > 0 AND (b.TotalRetailPrice-b.TotalPrice) > 0))" & sqlCmd
        objDB.sqlExecute("insert into DummyPromotionDiscount " & sql, objCnn)

        ' Still one row per order line, with count(*) giving the number of copied rows folded into
        ' it.
        dtTable = objDB.List("select count(*),ShopID,OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID," & ProductName & ",ProductCode from DummyPromotionDiscount group by ShopID,OrderDetailID,TransactionID,ComputerID", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        ' Same eight columns as in PromotionDiscountReport; the loop's INSERT statements supply
        ' values by position in this order.
        objDB.sqlExecute("create table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        getRevenue = "8"
        sumDiscount = 0
        CostperUnit = 0
        sumAllDiscount = 0
        ' Per-line split: member and staff groups come from the transaction, coupon and voucher
        ' groups from PayByVoucher, and price promotions from the order line.
        For Y = 0 To dtTable.Rows.Count - 1
            CostperUnit = (dtTable.Rows(Y).Item("TotalRetailPrice") / dtTable.Rows(Y).Item("Amount"))
            SumDisc = 0
            If dtTable.Rows(Y).Item("MemberPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("MemberPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("MemberDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("MemberDiscount")
            End If
            If dtTable.Rows(Y).Item("StaffPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("StaffPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("StaffDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("StaffDiscount")
            End If

            ' A coupon discount is credited only if the transaction has a PayByVoucher row with
            ' TypeID 4. The group comes from the first such row and receives the whole
            ' CouponDiscount. With no such row nothing is credited, and the amount ends up in the
            ' PromotionID 0 residual.
            If dtTable.Rows(Y).Item("CouponDiscount") <> 0 Then
                PaidByVoucher = objDB.List("select * from PayByVoucher where TransactionID=" & dtTable.Rows(Y).Item("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(Y).Item("ComputerID").ToString & " AND TypeID=4", objCnn)
                If PaidByVoucher.Rows.Count > 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & PaidByVoucher.Rows(0).Item("PriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("CouponDiscount").ToString & ")", objCnn)
                    SumDisc = SumDisc + dtTable.Rows(Y).Item("CouponDiscount")
                End If
            End If

            ' Same rule for VoucherDiscount with TypeID 5. The lookup is by transaction, so every
            ' discounted line of one transaction is credited to the same group.
            If dtTable.Rows(Y).Item("VoucherDiscount") <> 0 Then
                PaidByVoucher = objDB.List("select * from PayByVoucher where TransactionID=" & dtTable.Rows(Y).Item("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(Y).Item("ComputerID").ToString & " AND TypeID=5", objCnn)
                If PaidByVoucher.Rows.Count > 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & PaidByVoucher.Rows(0).Item("PriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("VoucherDiscount").ToString & ")", objCnn)
                    SumDisc = SumDisc + dtTable.Rows(Y).Item("VoucherDiscount")
                End If
            End If

            If dtTable.Rows(Y).Item("PromotionPriceID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
            End If

            If dtTable.Rows(Y).Item("PromotionNPriceID") <> 0 Then
                If dtTable.Rows(Y).Item("PricePromotionDiscount") <> 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("PricePromotionDiscount").ToString & ")", objCnn)
                    SumDisc = SumDisc + dtTable.Rows(Y).Item("PricePromotionDiscount")
                Else
                    ' Without a PricePromotionDiscount, the retail-minus-charged gap is credited
                    ' to the N-price group only for lines with OrderStatusID 5; other lines leave
                    ' that gap to the residual.
                    If dtTable.Rows(Y).Item("OrderStatusID") = 5 Then
                        objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                        SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
                    End If
                End If
            End If

            ' A coupon with no TypeID 4 row, say CouponDiscount 8, raises TempDiscount by 8
            ' without raising SumDisc, so those 8 land under PromotionID 0.
            TempDiscount = (dtTable.Rows(Y).Item("MemberDiscount") + dtTable.Rows(Y).Item("StaffDiscount") + dtTable.Rows(Y).Item("CouponDiscount") + dtTable.Rows(Y).Item("VoucherDiscount")) + dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice") + dtTable.Rows(Y).Item("PricePromotionDiscount")

            If TempDiscount <> SumDisc Then
                Discount = TempDiscount - SumDisc
            Else
                Discount = 0
            End If

            sumAllDiscount = dtTable.Rows(Y).Item("OtherPercentDiscount") + dtTable.Rows(Y).Item("EachProductOtherDiscount")
            If Discount <> 0 Then
                sumAllDiscount += Discount
            End If
            '-----------08 Mar 2006 start-------------

            If sumAllDiscount <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & "0" & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & sumAllDiscount.ToString & ")", objCnn)
            End If
            '-----------08 Mar 2006 end-------------

        Next

        If ReportType = 1 Then
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"
            ' SummaryPromotion leaves shop and product ID out of the grouping, so one promotion
            ' with the same product code and name sold in several shops adds up into one row.
            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName order by a.PromotionID,a.ProductName", objCnn)
        ElseIf ReportType = 99 Then
            ' Here ReportType 99 filters after grouping: HAVING keeps only shop, promotion and
            ' product groups whose summed retail value equals the summed discount.
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"
            ' The cross-shop summary applies the same HAVING test to its own totals. A product can
            ' pass in one shop's group yet fail combined: shop totals of 10/10 and 10/5 give 20/15
            ' together.
            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.PromotionID,a.ProductName", objCnn)
        Else
            ' For any other ReportType SummaryPromotion is not assigned, so the caller's ByRef
            ' variable keeps whatever it held before the call.
            sql = "select a.ShopID,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,pg.ProductGroupID,pg.ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from (DummyPromotionDiscountSummary a, Products p, ProductDept pd, ProductGroup pg) left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID group by a.PromotionID,pg.ProductGroupID,pg.ProductGroupName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,pg.ProductGroupID,a.PromotionID,a.ProductName"
        End If

        ' PromotionData is read while the scratch tables still exist; this method does not drop
        ' them.
        PromotionData = objDB.List(sql, objCnn)

        PromotionDiscountReportOld = "Success"

    End Function

    ''' <summary>
    ''' Same inputs, outputs and ReportType handling as PromotionDiscountReportOld, but coupon and
    ''' voucher discounts are split per order line using orderpromotiondiscountdetail. Every
    ''' matching row becomes its own summary entry with its own price group and DiscountPrice, so
    ''' one line can credit several groups. The leading SummaryPromotion argument tells this
    ''' overload apart from the first PromotionDiscountReport.
    ''' </summary>
    Function PromotionDiscountReport(ByRef SummaryPromotion As DataTable, ByVal ReportType As Integer, ByRef dtTable As DataTable, ByRef PromotionData As DataTable, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal LangID As Integer, ByVal PromotionID As Integer, ByVal objCnn As Odbc.OdbcConnection) As String
        Dim FullDocumentNumber As String, DocPrefix As String, stringLength As Integer

        Dim BillDisc As Double
        Dim PromoName As String
        Dim GetDiscount As Double
        Dim getRevenue As String
        Dim sumAmount As Double, sumDiscount As Double, TempDiscount As Double, sumAllDiscount As Double
        Dim PaidByVoucher As DataTable, PaidByCredit As DataTable
        Dim ProductName As String

        Dim wPref As New CPreferences
        Dim RsPref As DataTable = wPref.PropertyInfo(1, objCnn)

        ' z indexes the per-line coupon and voucher rows inside the two inner loops.
        Dim i As Integer, x As Integer, Y As Integer, z As Integer

        Dim sql As String
        Dim ConTemp As String

        Dim Amount As Double, CostperUnit As Double, TotalPrice As Double, Discount As Double, SumDisc As Double

        If RsPref.Rows(0)("ImportDataToCopyTable") = 1 Then

            For x = 1 To (4 - Len(ShopID.ToString))
                ConTemp = ConTemp & "0"
            Next

            DocPrefix = ConTemp & ShopID.ToString

        Else
            DocPrefix = ""
        End If

        Dim sqlCmd As String = ""

        If ShopID > 0 Then
            sqlCmd &= " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If

        If Not StartDate = "" And Not EndDate = "" Then
            sqlCmd &= " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If

        sql = ""
        ProductName = getReport.ProductNameForReport(LangID, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscount", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscount (ShopID int,OrderStatusID int, OrderDetailID int, TransactionID int, ComputerID int, MemberDiscount decimal(18,4),StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),VoucherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4),SalePrice decimal(18,4),TotalRetailPrice decimal(18,4),TotalPrice decimal(18,4),Amount decimal(18,4), MemberPriceGroupID int,StaffPriceGroupID int,PromotionPriceID int, PromotionNPriceID int, ProductID int, ProductName varchar(255), ProductName1 varchar(255), ProductCode varchar(255) )", objCnn)
        ' Same line selection as PromotionDiscountReportOld, including the FoodID 0 handling, so
        ' lines without a product row can still carry discount entries under ProductID 0.
        sql = "select a.ShopID,d.OrderStatusID,b.OrderDetailID,b.TransactionID,b.ComputerID,b.MemberDiscount,b.StaffDiscount,b.CouponDiscount,b.OtherPercentDiscount,b.EachProductOtherDiscount,b.VoucherDiscount,b.PricePromotionDiscount,b.SalePrice,b.TotalRetailPrice,b.TotalPrice,d.Amount,a.MemberPriceGroupID,a.StaffPriceGroupID,d.PromotionPriceID,d.PromotionNPriceID,IF(b.FoodID=0,0,p.ProductID) As ProductID,IF(b.FoodID=0,d.OtherFoodName,p.ProductName) As ProductName,IF(b.FoodID=0,d.OtherFoodName,p.ProductName1) AS ProductName1,IF(b.FoodID=0,'-',p.ProductCode) As ProductCode from ordertransaction a left outer join orderdiscountdetail b on a.transactionid=b.transactionid AND a.ComputerID=b.ComputerID left outer join products p on b.FoodID=p.ProductID left outer join orderdetail d on b.TransactionID=d.TransactionID AND b.OrderDetailID=d.OrderDetailID AND b.ComputerID=d.ComputerID where a.TransactionStatusID=2 AND a.ReceiptID>0  AND (b.MemberDiscount<>0 OR b.StaffDiscount<>0 OR b.CouponDiscount<>0 OR b.OtherPercentDiscount<>0 OR b.EachProductOtherDiscount<>0 OR b.VoucherDiscount<>0 OR b.PricePromotionDiscount<>0 OR (d.PromotionNpriceID>0 AND d.OrderStatusID=5) OR (d.PromotionPriceID > 0 AND (b.TotalRetailPrice-b.TotalPrice) > 0))" & sqlCmd
        objDB.sqlExecute("insert into DummyPromotionDiscount " & sql, objCnn)

        dtTable = objDB.List("select count(*),ShopID,OrderStatusID,OrderDetailID,TransactionID,ComputerID,MemberDiscount,StaffDiscount,CouponDiscount,OtherPercentDiscount,EachProductOtherDiscount,VoucherDiscount,PricePromotionDiscount,SalePrice,TotalRetailPrice,TotalPrice,Amount,MemberPriceGroupID,StaffPriceGroupID,PromotionPriceID,PromotionNPriceID,ProductID," & ProductName & ",ProductCode from DummyPromotionDiscount group by ShopID,OrderDetailID,TransactionID,ComputerID", objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyPromotionDiscountSummary", objCnn)
        objDB.sqlExecute("create table DummyPromotionDiscountSummary (ShopID int, PromotionID int, ProductID int, ProductCode varchar(255), ProductName varchar(255), Amount decimal(18,4), PricePerUnit decimal(18,4), Discount decimal(18,4) )", objCnn)

        getRevenue = "8"
        sumDiscount = 0
        CostperUnit = 0
        sumAllDiscount = 0
        ' Per-line split as before, except that coupon and voucher slices come from detail rows
        ' rather than from the line's own CouponDiscount and VoucherDiscount values.
        For Y = 0 To dtTable.Rows.Count - 1
            CostperUnit = (dtTable.Rows(Y).Item("TotalRetailPrice") / dtTable.Rows(Y).Item("Amount"))
            SumDisc = 0
            If dtTable.Rows(Y).Item("MemberPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("MemberPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("MemberDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("MemberDiscount")
            End If
            If dtTable.Rows(Y).Item("StaffPriceGroupID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("StaffPriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("StaffDiscount").ToString & ")", objCnn)
                SumDisc = SumDisc + dtTable.Rows(Y).Item("StaffDiscount")
            End If

            If dtTable.Rows(Y).Item("CouponDiscount") <> 0 Then
                ' Coupon rows (TypeID 4) are fetched for this exact order line by TransactionID,
                ' ComputerID and OrderDetailID, so the split is per line rather than per
                ' transaction.
                PaidByVoucher = objDB.List("select * from orderpromotiondiscountdetail where TransactionID=" & dtTable.Rows(Y).Item("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(Y).Item("ComputerID").ToString & " AND OrderDetailID=" & dtTable.Rows(Y).Item("OrderDetailID").ToString & " AND TypeID=4", objCnn)
                If PaidByVoucher.Rows.Count > 0 Then
                    ' Each fetched row adds one summary entry at its own DiscountPrice. Example:
                    ' CouponDiscount 20 with rows of 12 and 5 for two groups writes 12 and 5, and
                    ' SumDisc grows by 17. The remaining 3 then goes to the PromotionID 0
                    ' residual.
                    For z = 0 To PaidByVoucher.Rows.Count - 1
                        objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & PaidByVoucher.Rows(z).Item("PriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & PaidByVoucher.Rows(z).Item("DiscountPrice").ToString & ")", objCnn)
                        SumDisc = SumDisc + PaidByVoucher.Rows(z).Item("DiscountPrice")
                    Next
                End If
            End If

            If dtTable.Rows(Y).Item("VoucherDiscount") <> 0 Then
                ' Voucher rows use TypeID 5 with the same per-line lookup and loop; an empty
                ' result credits nothing, leaving the whole VoucherDiscount to the residual.
                PaidByVoucher = objDB.List("select * from orderpromotiondiscountdetail where TransactionID=" & dtTable.Rows(Y).Item("TransactionID").ToString & " AND ComputerID=" & dtTable.Rows(Y).Item("ComputerID").ToString & " AND OrderDetailID=" & dtTable.Rows(Y).Item("OrderDetailID").ToString & " AND TypeID=5", objCnn)
                If PaidByVoucher.Rows.Count > 0 Then
                    For z = 0 To PaidByVoucher.Rows.Count - 1
                        objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & PaidByVoucher.Rows(z).Item("PriceGroupID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & PaidByVoucher.Rows(z).Item("DiscountPrice").ToString & ")", objCnn)
                        SumDisc = SumDisc + PaidByVoucher.Rows(z).Item("DiscountPrice")
                    Next
                End If
            End If

            If dtTable.Rows(Y).Item("PromotionPriceID") <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
            End If

            If dtTable.Rows(Y).Item("PromotionNPriceID") <> 0 Then
                If dtTable.Rows(Y).Item("PricePromotionDiscount") <> 0 Then
                    objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & dtTable.Rows(Y).Item("PricePromotionDiscount").ToString & ")", objCnn)
                    SumDisc = SumDisc + dtTable.Rows(Y).Item("PricePromotionDiscount")
                Else
                    ' As in PromotionDiscountReportOld, the gap is credited to the N-price group
                    ' only when OrderStatusID is 5.
                    If dtTable.Rows(Y).Item("OrderStatusID") = 5 Then
                        objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & dtTable.Rows(Y).Item("PromotionNPriceID").ToString & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice")).ToString & ")", objCnn)
                        SumDisc = SumDisc + (dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice"))
                    End If
                End If
            End If

            ' DiscountPrice rows are credited at their own values, so SumDisc can exceed the
            ' line's CouponDiscount plus VoucherDiscount. The residual then goes negative and is
            ' still written.
            TempDiscount = (dtTable.Rows(Y).Item("MemberDiscount") + dtTable.Rows(Y).Item("StaffDiscount") + dtTable.Rows(Y).Item("CouponDiscount") + dtTable.Rows(Y).Item("VoucherDiscount")) + dtTable.Rows(Y).Item("TotalRetailPrice") - dtTable.Rows(Y).Item("TotalPrice") + dtTable.Rows(Y).Item("PricePromotionDiscount")

            If TempDiscount <> SumDisc Then
                Discount = TempDiscount - SumDisc
            Else
                Discount = 0
            End If

            sumAllDiscount = dtTable.Rows(Y).Item("OtherPercentDiscount") + dtTable.Rows(Y).Item("EachProductOtherDiscount")
            If Discount <> 0 Then
                sumAllDiscount += Discount
            End If
            '-----------08 Mar 2006 start-------------

            If sumAllDiscount <> 0 Then
                objDB.sqlExecute("insert into DummyPromotionDiscountSummary values(" & dtTable.Rows(Y).Item("ShopID").ToString & "," & "0" & "," & dtTable.Rows(Y).Item("ProductID").ToString & ",'" & Replace(dtTable.Rows(Y).Item("ProductCode"), "'", "''").ToString & "','" & Replace(dtTable.Rows(Y).Item(ProductName), "'", "''").ToString & "'," & dtTable.Rows(Y).Item("Amount").ToString & "," & CostperUnit.ToString & "," & sumAllDiscount.ToString & ")", objCnn)
            End If
            '-----------08 Mar 2006 end-------------

        Next

        ' ReportType 1 returns both the per-shop detail and the cross-shop SummaryPromotion, built
        ' from the same summary rows.
        If ReportType = 1 Then
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,a.PromotionID,a.ProductName"
            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName order by a.PromotionID,a.ProductName", objCnn)
        ElseIf ReportType = 99 Then
            ' A group with Amount 2 at PricePerUnit 50 and Discount 100 passes the HAVING test,
            ' because 2*50 - 100 = 0; with Discount 90 it is left out.
            sql = "select a.ShopID,pl.ProductLevelName AS ShopName,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductID,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID group by a.PromotionID,a.ProductID,a.ProductCode,a.ProductName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.ShopID,a.PromotionID,a.ProductName"
            SummaryPromotion = objDB.List("select a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,a.ProductCode,a.ProductName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from DummyPromotionDiscountSummary a left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID group by a.PromotionID,a.ProductCode,a.ProductName,b.PromotionPriceName having SUM(Amount*PricePerUnit)-SUM(Discount) = 0 order by a.PromotionID,a.ProductName", objCnn)
        Else
            ' Other ReportType values produce only per-product-group totals; SummaryPromotion
            ' stays as the caller passed it.
            sql = "select a.ShopID,a.PromotionID,IF(b.PromotionPriceName is NULL,'Other Discount (Manual)',b.PromotionPriceName) AS PromotionName,pg.ProductGroupID,pg.ProductGroupName,SUM(Amount) AS Amount, SUM(Amount*PricePerUnit) AS TotalPrice, SUM(Discount) AS Discount from (DummyPromotionDiscountSummary a, Products p, ProductDept pd, ProductGroup pg) left outer join PromotionPriceGroup b on a.PromotionID=b.PriceGroupID left outer join ProductLevel pl ON a.ShopID=pl.ProductLevelID where a.ProductID=p.ProductID AND p.ProductDeptID=pd.ProductDeptID AND pd.ProductGroupID=pg.ProductGroupID group by a.PromotionID,pg.ProductGroupID,pg.ProductGroupName,b.PromotionPriceName,a.ShopID,pl.ProductLevelName order by a.ShopID,pg.ProductGroupID,a.PromotionID,a.ProductName"
        End If

        PromotionData = objDB.List(sql, objCnn)

        PromotionDiscountReport = "Success"

    End Function

End Class
