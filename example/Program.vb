Imports MySql.Data.MySqlClient

' Prints the check summary by zone as an HTML page, the way the back office's report page runs it.
' Arguments: view (1 by receipt, 2 by day, 3 by month), start and end date as SQL literals ('2026-12-01', end exclusive),
' shop, zone list ("1,2"; "0" for every zone). The connection string comes from the setting CHECKSUMMARY_DB.
Module Program

    Sub Main(ByVal args As String())
        Dim strConnection As String = Environment.GetEnvironmentVariable("CHECKSUMMARY_DB")
        If strConnection = "" Then strConnection = "Server=127.0.0.1;Port=3307;Database=checksummary;Uid=report;Pwd=report"
        Dim objCnn As New MySqlConnection(strConnection)
        objCnn.Open()

        Dim objReport As New CheckSummaryByZone.stReports
        Dim ColumnData As DataTable = Nothing, PayTypeList As DataTable = Nothing, PayTypeData As DataTable = Nothing
        Dim ViewOption As Integer = CInt(args(0))
        Dim ShopID As Integer = CInt(args(3))
        Dim dtTable As DataTable = objReport.SaleReportByGroup(ColumnData, PayTypeList, PayTypeData, ViewOption, args(1), args(2), ShopID, args(4), 0, 0, 1, objCnn)
        Dim ColSpan As Integer = ColumnData.Rows.Count + PayTypeList.Rows.Count + 12
        Dim strRows As String = objReport.GenSaleReportByGroup(ColSpan, "", "", ShopID, ViewOption, args(1), args(2), ColumnData, dtTable, PayTypeList, PayTypeData, objCnn)
        Console.WriteLine("<html><body><table border=""1"">" & strRows & "</table></body></html>")
        objCnn.Close()
    End Sub

End Module
