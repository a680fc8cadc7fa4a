Imports MySql.Data.MySqlClient

' Each test reloads the sample rows into the one database: no two tests run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts from db/sample.sql (two zones, sales 1 and 2 on 2026-12-01, sale 3 on 2026-12-02)
' and changes the few rows it needs.
Public Class stReportsTests
    Implements IDisposable

    ''' <summary>
    ''' An unset variable gives Nothing, and in VB Nothing = "" is True, so the constructor's
    ''' fallback connection string also covers that case.
    ''' </summary>
    Private strConnection As String = Environment.GetEnvironmentVariable("CHECKSUMMARY_DB")
    Private objCnn As MySqlConnection
    Private objReport As New stReports
    Private objDB As New POSMySQL.POSControl.CDBUtil

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the whole sample.sql script runs again before
    ''' every test; this reload, not Dispose, undoes the rows a previous test changed.
    ''' </summary>
    Public Sub New()
        If strConnection = "" Then strConnection = "Server=127.0.0.1;Port=3307;Database=checksummary;Uid=report;Pwd=report"
        objCnn = New MySqlConnection(strConnection)
        objCnn.Open()
        objDB.sqlExecute(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "sample.sql")), objCnn)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objCnn.Close()
    End Sub

    ''' <summary>
    ''' Every test reports shop 1 over December 2026, with the end date exclusive; SaleReportByGroup
    ''' fills the three tables left as Nothing, and they are handed on unchanged to
    ''' GenSaleReportByGroup.
    ''' </summary>
    Private Function Report(ByVal ViewOption As Integer, Optional ByVal ZoneID As String = "", Optional ByVal TransactionID As Integer = 0, Optional ByVal ComputerID As Integer = 0) As String
        Dim ColumnData As DataTable = Nothing, PayTypeList As DataTable = Nothing, PayTypeData As DataTable = Nothing
        Dim dtTable As DataTable = objReport.SaleReportByGroup(ColumnData, PayTypeList, PayTypeData, ViewOption, "'2026-12-01'", "'2027-01-01'", 1, ZoneID, TransactionID, ComputerID, 1, objCnn)
        Return objReport.GenSaleReportByGroup(20, "", "", 1, ViewOption, "'2026-12-01'", "'2027-01-01'", ColumnData, dtTable, PayTypeList, PayTypeData, objCnn)
    End Function

    ' The cells of each row of the HTML, as text.
    Private Shared Function Rows(ByVal strHTML As String) As IEnumerable(Of String())
        ' The lazy match ends each cell at its own closing tag and keeps inner markup, so a cell
        ' reads like "RC202612/000001</a><br>FT202612/000001"; "." stops at line breaks and th
        ' cells are not counted.
        Return strHTML.Split("<tr", StringSplitOptions.RemoveEmptyEntries).Select(Function(strRow) Regex.Matches(strRow, "<td[^>]*>(.*?)</td>").Select(Function(m) m.Groups(1).Value).ToArray())
    End Function

    ' The cells after the first of the row whose first cell contains the text.
    Private Shared Function Cells(ByVal strHTML As String, ByVal strFirstCell As String) As String()
        ' Single throws when no row or several rows contain the text, so callers add "<" or "</a>"
        ' to tell receipts apart; Skip(1) drops the label, leaving index 0 as the first figure.
        Return Rows(strHTML).Single(Function(r) r(0).Contains(strFirstCell)).Skip(1).ToArray()
    End Function

    <Fact>
    Public Sub ByReceipt_HeadsEachSessionAndZoneAndLinksEachReceipt()
        Dim strHTML As String = Report(1)

        Assert.Contains(">Zone: Hall  Opened by: Ann Lee (closed by: Bob Kim) Terminal: POS-01 Duration: 10:00:00 - 22:00:00<", strHTML)
        Assert.Contains(">Zone: Hall  Opened by: Bob Kim (closed by: -) Terminal: POS-01 Duration: 10:00:00 - N/A<", strHTML)
        Assert.Contains("BillDetails.aspx?ComputerID=1&ShopID=1&TransactionID=2", strHTML)
        ' Drink, Food, service charge, amount, discount, sale, VATable, VAT, average, Cash, Credit Card, paid, difference
        Assert.Equal({"2", "50.00", "100.00", "0.00", "150.00", "0.00", "150.00", "150.00", "9.81", "75.00", "150.00", "-", "150.00", "-"}, Cells(strHTML, "RC202612/000001<"))
        ' Index 11 is the position that reads "-" for receipt 1 and 200.00 in the grand total, so
        ' receipt 2's payment lands only under that pay type.
        Assert.Equal("200.00", Cells(strHTML, "RC202612/000002</a><br>FT202612/000001")(11))
        Assert.Equal(3, Rows(strHTML).Count(Function(r) r(0) = "Sub Total"))
        ' The average is the sale over the first figure: 430.00 / 7 = 61.43 here, and 150.00 / 2 =
        ' 75.00 for receipt 1.
        Assert.Equal({"7", "130.00", "300.00", "0.00", "430.00", "0.00", "430.00", "430.00", "28.12", "61.43", "230.00", "200.00", "430.00", "-"}, Cells(strHTML, "Grand Total"))
    End Sub

    <Fact>
    Public Sub ByDay_WritesARowPerDayUnderEachZone()
        ' Sale 2's service charge and its VAT are added together in Garden's sub total: 10 + 0.7 =
        ' 10.70.
        objDB.sqlExecute("UPDATE OrderTransaction SET ServiceCharge=10, ServiceChargeVAT=0.7 WHERE TransactionID=2", objCnn)
        Dim strHTML As String = Report(2)

        ' SkipWhile keeps the rows from the Hall heading onward, so Hall(0) is the heading itself
        ' and the day rows start at 1.
        Dim Hall As String()() = Rows(strHTML).SkipWhile(Function(r) Not r(0).StartsWith("Zone: Hall")).ToArray()
        Assert.Equal({"2026-12-01", "2026-12-02", "Sub Total"}, Hall.Skip(1).Take(3).Select(Function(r) r(0)).ToArray())
        ' Unlike Cells, these rows keep the label at index 0, so index 5 is the same column as
        ' index 4 after Cells; 150.00 + 80.00 = 230.00.
        Assert.Equal("150.00", Hall(1)(5))
        Assert.Equal("80.00", Hall(2)(5))
        Assert.Equal("230.00", Hall(3)(5))
        Dim Garden As String()() = Rows(strHTML).SkipWhile(Function(r) Not r(0).StartsWith("Zone: Garden")).ToArray()
        Assert.Equal({"Sub Total", "4", "-", "200.00", "10.70"}, Garden(2).Take(5).ToArray())
        ' A day row is one cell wider than the grand-total figures only because of its label, so
        ' both rows carry the same figure columns.
        Assert.Equal(Hall(1).Length, Cells(strHTML, "Grand Total").Length + 1)
    End Sub

    <Fact>
    Public Sub ByMonth_WritesARowPerMonthUnderEachZone()
        Dim strHTML As String = Report(3)

        Assert.Equal(2, Rows(strHTML).Count(Function(r) r(0) = "December"))
        ' The first December row holds Hall's 150.00 + 80.00, and the grand total adds Garden's
        ' 200.00 to make 430.00.
        Assert.Equal("230.00", Rows(strHTML).First(Function(r) r(0) = "December")(5))
        Assert.Equal("430.00", Cells(strHTML, "Grand Total")(4))
    End Sub

    <Fact>
    Public Sub TwoReportsAtOnce_EachGetsItsOwnRows()
        ' Test parallelism is off, so concurrency comes only from these eight tasks; each opens
        ' its own connection and its own stReports, and the zone alternates, n = 0 giving "1" and
        ' n = 1 giving "2".
        Dim Reports = Enumerable.Range(0, 8).Select(Function(n) Task.Run(Function()
            Using objOther As New MySqlConnection(strConnection)
                objOther.Open()
                Dim ColumnData As DataTable = Nothing, PayTypeList As DataTable = Nothing, PayTypeData As DataTable = Nothing
                Return New stReports().SaleReportByGroup(ColumnData, PayTypeList, PayTypeData, 1, "'2026-12-01'", "'2027-01-01'", 1, (n Mod 2 + 1).ToString, 0, 0, 1, objOther).Rows.Count
            End Using
        End Function)).ToArray()

        ' WhenAll keeps the order of its input, so the counts line up with n; a row leaking
        ' between simultaneous runs would break the alternating 3 and 1.
        Assert.Equal({3, 1, 3, 1, 3, 1, 3, 1}, Task.WhenAll(Reports).Result)
    End Sub

    <Fact>
    Public Sub ZoneFilter_KeepsTheListedZonesAndSkipsItemsThatAreNoNumber()
        ' The list mixes a quoted number and text: only zone 2 is reported, and the totals are
        ' sale 2's 200.00 alone.
        Dim strHTML As String = Report(1, "'2',x")

        Assert.DoesNotContain("Zone: Hall", strHTML)
        Assert.Contains("RC202612/000002", strHTML)
        Assert.Equal({"4", "200.00", "0.00", "200.00"}, Cells(strHTML, "Grand Total").Take(4).ToArray())
    End Sub

    <Fact>
    Public Sub OneSale_KeepsTheReportToThatTransactionAndComputer()
        Dim strHTML As String = Report(1, "", 3, 1)

        Assert.Equal(1, Rows(strHTML).Count(Function(r) r(0).Contains("BillDetails.aspx")))
        Assert.Contains("RC202612/000003", strHTML)
    End Sub

    <Fact>
    Public Sub GetSalePayType_ListsThePayTypesOfPaidReceiptsInThePeriod()
        ' Status 99 is the one the voided-receipt test shows as "(Voided)"; with sale 2 out, only
        ' sale 2's pay type drops from the list.
        objDB.sqlExecute("UPDATE OrderTransaction SET TransactionStatusID=99 WHERE TransactionID=2", objCnn)

        Dim PayTypeList As DataTable = objReport.GetSalePayType("1", "'2026-12-01'", "'2027-01-01'", objCnn)
        Assert.Equal({"Cash"}, PayTypeList.Rows.Cast(Of DataRow).Select(Function(r) r("PayTypeName").ToString).ToArray())
        ' An empty first argument gives no pay types, and a period starting 2026-12-03 falls after
        ' the last sale, which is on 2026-12-02.
        Assert.Equal(0, objReport.GetSalePayType("", "'2026-12-01'", "'2027-01-01'", objCnn).Rows.Count)
        Assert.Equal(0, objReport.GetSalePayType("1", "'2026-12-03'", "'2027-01-01'", objCnn).Rows.Count)
    End Sub

    <Fact>
    Public Sub VATExcluded_ShowsAmountsWithoutVATAndTheTotalWithVAT()
        ' With amounts shown without VAT, 50.00 / 1.07 = 46.73 and 430.00 / 1.07 = 401.87; the
        ' with-VAT total 401.87 + 28.12 = 429.99 leaves a 0.01 difference against the 430.00 paid.
        objDB.sqlExecute("UPDATE ProductLevel SET DisplayReceiptVATableType=2", objCnn)
        Dim strHTML As String = Report(1)

        ' Drink, Food, service charge, amount, discount, sale, VATable, VAT, with VAT, average, Cash, Credit Card, paid, difference
        Assert.Equal({"2", "46.73", "93.46", "0.00", "140.19", "0.00", "140.19", "140.19", "9.81", "150.00", "75.00", "150.00", "-", "150.00", "0.00"}, Cells(strHTML, "RC202612/000001<"))
        Assert.Equal({"7", "121.50", "280.37", "0.00", "401.87", "0.00", "401.87", "401.88", "28.12", "429.99", "61.43", "230.00", "200.00", "430.00", "0.01"}, Cells(strHTML, "Grand Total"))
    End Sub

    <Fact>
    Public Sub PrepaidDiscount_ShowsPaidOverDiscountAndThePaidLessDiscount()
        ' With 10 percent on pay type 1, receipt 1 shows 150.00/15.00 and 135.00 = 150.00 - 15.00;
        ' the grand total gives 430.00 - 23.00 = 407.00.
        objDB.sqlExecute("UPDATE PayType SET PrepaidDiscountPercent=10 WHERE TypeID=1; UPDATE PayDetail SET PrepaidDiscountPercent=10 WHERE PayTypeID=1", objCnn)
        Dim strHTML As String = Report(1)

        Assert.Equal({"150.00/15.00", "-", "150.00", "-", "135.00"}, Cells(strHTML, "RC202612/000001<").Skip(10).ToArray())
        Assert.Equal({"230.00/23.00", "200.00", "430.00", "-", "407.00"}, Cells(strHTML, "Grand Total").Skip(10).ToArray())
    End Sub

    <Fact>
    Public Sub CopyTables_ReadPayAndFullTaxInvoiceFromTheShopsTables()
        objDB.sqlExecute("UPDATE Property SET ImportDataToCopyTable=1", objCnn)
        For Each strTable As String In {"OrderTransaction", "PayDetail", "OrderTransactionFullTaxInvoice"}
            ' Only the 0001 copies are edited below, so a changed figure proves the report reads
            ' them: paid 140.00 against a 150.00 sale gives -10.00, and the full tax invoice moves
            ' to receipt 1.
            objDB.sqlExecute("DROP TABLE IF EXISTS " & strTable & "0001; CREATE TABLE " & strTable & "0001 SELECT * FROM " & strTable, objCnn)
        Next
        objDB.sqlExecute("UPDATE PayDetail0001 SET Amount=140 WHERE TransactionID=1; UPDATE OrderTransactionFullTaxInvoice0001 SET TransactionID=1", objCnn)
        Dim strHTML As String = Report(1)

        Assert.Equal({"140.00", "-", "140.00", "-10.00"}, Cells(strHTML, "RC202612/000001</a><br>FT202612/000001").Skip(10).ToArray())
        Assert.Contains("RC202612/000002</a><", strHTML)
    End Sub

    <Fact>
    Public Sub ReceiptHeader_ComesFromTheSalesDocTypeForACopyOrFrontSystemType1()
        ' Receipt 1 keeps RC until FrontSystemType is 1, and receipt 3 takes CP from type 2; each
        ' header is built as header, year, two-digit month, "/", six-digit id, for example SV,
        ' 2026, 12, /, 000001.
        objDB.sqlExecute("INSERT INTO DocumentType VALUES (3, 0, 1, 1, 'SV'); UPDATE OrderTransaction SET DocType=3 WHERE TransactionID=1; UPDATE OrderTransaction SET DocType=2 WHERE TransactionID=3", objCnn)
        Dim strHTML As String = Report(1)
        Assert.Contains(">RC202612/000001<", strHTML)
        Assert.Contains(">CP202612/000003<", strHTML)

        objDB.sqlExecute("UPDATE Property SET FrontSystemType=1", objCnn)
        Assert.Contains(">SV202612/000001<", Report(1))
    End Sub

    <Fact>
    Public Sub VoidedReceipt_IsRedAndLeftOutOfTheTotals()
        ' The voided receipt is still listed, in red, but the grand total drops its 150.00: 430.00
        ' - 150.00 = 280.00.
        objDB.sqlExecute("UPDATE OrderTransaction SET TransactionStatusID=99 WHERE TransactionID=1", objCnn)
        Dim strHTML As String = Report(1)

        Assert.Contains("class=""smallRedText""><a class=""smallText""", strHTML)
        Assert.Contains("RC202612/000001</a> (Voided)<", strHTML)
        Assert.Equal("280.00", Cells(strHTML, "Grand Total")(4))
    End Sub

End Class
