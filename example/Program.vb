' Runs the promotion discount report on the shop's database and prints it as text:
' dotnet run --project example -- ReportType StartDate EndDate ShopID LangID
' Dates are yyyy-MM-dd ("" for all dates); the database is reached through the ODBC connection string
' in PROMOREPORT_ODBC, by default the server that db/start.sh starts.
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length <> 5 Then
            Console.Error.WriteLine("usage: PromoReportExample ReportType StartDate EndDate ShopID LangID")
            Return 2
        End If
        Dim ConnectionString As String = Environment.GetEnvironmentVariable("PROMOREPORT_ODBC")
        If ConnectionString = "" Then ConnectionString = "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3307;Database=pos;Uid=pos;Pwd=pos;"
        Dim SummaryPromotion As DataTable = Nothing, dtTable As DataTable = Nothing, PromotionData As DataTable = Nothing
        Using objCnn As New Odbc.OdbcConnection(ConnectionString)
            objCnn.Open()
            Dim Report As New PromotionReport.PromoReport
            Console.WriteLine(Report.PromotionDiscountReport(SummaryPromotion, CInt(args(0)), dtTable, PromotionData, SqlDate(args(1)), SqlDate(args(2)), CInt(args(3)), CInt(args(4)), 0, objCnn))
        End Using
        PrintTable("PromotionData", PromotionData)
        If SummaryPromotion IsNot Nothing Then PrintTable("SummaryPromotion", SummaryPromotion)
        Return 0
    End Function

    ' The SQL date literal that the report expects, such as '2026-12-01'.
    Function SqlDate(ByVal Text As String) As String
        If Text = "" Then Return ""
        Return "'" & Date.ParseExact(Text, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture).ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    Sub PrintTable(ByVal Title As String, ByVal Table As DataTable)
        Console.WriteLine()
        Console.WriteLine(Title)
        Console.WriteLine(String.Join(vbTab, Table.Columns.Cast(Of DataColumn).Select(Function(Column) Column.ColumnName)))
        For Each Row As DataRow In Table.Rows
            Console.WriteLine(String.Join(vbTab, Row.ItemArray))
        Next
    End Sub

End Module
