Imports System.Text
Imports BackOfficeClass.Configuration
Imports MySql.Data.MySqlClient

''' <summary>
''' Builds a sales-by-product-group report. SaleReportByGroup prepares the row, column and payment
''' tables through MySQL temporary tables, and GenSaleReportByGroup turns them into HTML table rows.
''' GenSubSaleReportByGroup writes each section subtotal, and GetSalePayType supplies the
''' payment-type columns.
''' </summary>
Public Class stReports

#Region "Variable Defination"
    ''' <summary>
    ''' Database helper used for every query and statement in this class: List returns a DataTable
    ''' and sqlExecute runs a statement without results, both on the connection the caller passes
    ''' in.
    ''' </summary>
    Private objDB As New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Used only to format the sale date shown in the daily view (ViewOption 2).
    ''' </summary>
    Private DateTimeUtil As New POSMySQL.GlobalFunctions.MyDateTime
    ''' <summary>
    ''' Builds printed receipt numbers from a header, year, month and receipt ID in the per-receipt
    ''' view.
    ''' </summary>
    Private FormatDocNumber As New POSMySQL.GlobalFunctions.FormatText
#End Region


    ''' <summary>
    ''' Returns the detail rows for the report and fills three ByRef outputs: ColumnData (the
    ''' product groups that become columns), PayTypeList (the payment types that become columns) and
    ''' PayTypeData (payments keyed the same way as the detail rows). ViewOption 1 gives one key per
    ''' receipt, 2 one key per session number, zone and sale date, and any other value one key per
    ''' session number, zone, month and year. The temporary tables exist only on objCnn, so every
    ''' step must run on that same open connection.
    ''' </summary>
    Public Function SaleReportByGroup(ByRef ColumnData As DataTable, ByRef PayTypeList As DataTable, ByRef PayTypeData As DataTable, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ShopID As Integer, ByVal ZoneID As String, ByVal TransactionID As Integer, ByVal ComputerID As Integer, ByVal LangID As Integer, ByVal objCnn As MySqlConnection) As DataTable

        ' Each filter added here starts with " AND ", so the string can follow any WHERE clause on
        ' a table aliased a. It is reused by the group summary, the daily and monthly totals and
        ' the payment queries.
        Dim ConditionStr As String = ""
        Dim cDB As String
        Dim dtTable As DataTable
        Dim objPref As New CPreferences
        Dim i As Integer
        Dim iMaxRow As Integer
        Dim GroupBy As String
        Dim dt As DataTable
        Dim ConditionTemp As String = ""
        Dim sBlank As String
        ' When the ImportDataToCopyTable preference is 1, the full tax invoice, order transaction
        ' and pay detail tables are read from per-shop copies whose names end in the shop ID
        ' padded to four digits; otherwise cDB is empty and the plain table names are used.
        dt = objPref.PropertyInfo(1, objCnn)
        If dt.Rows(0)("ImportDataToCopyTable") = 1 Then

            ' Pads with leading zeros to four characters: ShopID 7 gives iMaxRow 3 and cDB "0007",
            ' and ShopID 123 gives "0123". A shop ID of four or more digits gets no padding
            ' because the loop does not run.
            iMaxRow = 4 - Len(ShopID.ToString)

            For i = 1 To iMaxRow
                sBlank = sBlank & "0"
            Next
            cDB = sBlank & ShopID.ToString
        Else
            cDB = ""
        End If

        Dim strTable As String = ""

        Dim ds As DataTable
        'For Select Table
        If Trim(ZoneID) <> "" And Trim(ZoneID) <> "0" Then
            ' A blank or "0" ZoneID means all zones; any other value is a comma list that is
            ' turned into a table filter.
            Dim ZoneList As New List(Of String)
            Dim ZoneValue As Integer
            For Each ZoneItem As String In Split(ZoneID, ",")
                ' Each item is trimmed of spaces and single quotes and kept only if it parses as
                ' an integer, so "1, '2',x" yields 1 and 2, and non-numeric items never reach the
                ' IN list.
                If Integer.TryParse(Trim(ZoneItem).Trim("'"c), ZoneValue) Then
                    ZoneList.Add(ZoneValue.ToString)
                End If
            Next
            ' Collects every table in the chosen zones; transactions are then filtered by table
            ' rather than by zone.
            ds = objDB.List("select * from TableNo where ZoneID IN (" & String.Join(",", ZoneList) & ")", objCnn)
            If ds.Rows.Count > 0 Then
                For i = 0 To ds.Rows.Count - 1
                    strTable = strTable & "," & ds.Rows(i)("TableID").ToString
                Next
                ' The leading "0" absorbs the comma that each loop pass puts before its ID: tables
                ' 5 and 9 give ",5,9", then "0,5,9". If no table is in the zones, no table
                ' condition is added at all.
                strTable = "0" & strTable ' Add first char "0" (zero) of String
                ConditionStr = ConditionStr & " AND a.TableID IN (" & strTable & ")"

            End If

        End If

        ' A single transaction is selected only when both TransactionID and ComputerID are
        ' positive, since only the pair identifies it.
        If TransactionID > 0 And ComputerID > 0 Then

            ConditionStr = ConditionStr & " AND ( a.TransactionID = " & TransactionID.ToString & " AND a.ComputerID = " & ComputerID.ToString & ")"
        End If
        ' A ShopID of zero or less adds no shop condition, so every shop is included.
        If ShopID > 0 Then
            ConditionStr = ConditionStr & " AND a.ShopID IN (" & ShopID.ToString & ")"
        End If
        ' StartDate and EndDate go into the SQL text as given, with no quoting, so the caller must
        ' pass them as ready-made SQL date expressions. The range includes the start and excludes
        ' the end, and if either date is empty no date condition is added.
        If StartDate <> "" And EndDate <> "" Then
            ConditionStr = ConditionStr & " AND (a.SaleDate >= " & StartDate & " AND a.SaleDate < " & EndDate & ")"
        End If
        GroupBy = " a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        If ViewOption = 2 Then
            GroupBy = " s.StaffID,a.SaleDate,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        End If
        ' PayTypeList is fetched with only the shop and dates, not the zone or transaction
        ' filters, so it can list pay types that have no amount in the filtered rows; those
        ' columns then show dashes.
        PayTypeList = GetSalePayType(ShopID.ToString, StartDate, EndDate, objCnn)

        ' Dropping first lets the method run again on the same connection, where a table from an
        ' earlier call could still exist.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        objDB.sqlExecute("create temporary table DummySaleGroupSummary (TransactionID int, ComputerID int,ProductGroupID int,ProductGroupName varchar(200),Amount decimal(18,4),Price decimal(18,4),RetailPrice decimal(18,4),VATAmount decimal(18,4),SalePrice decimal(18,4), MemberDiscount decimal(18,4), StaffDiscount decimal(18,4),CouponDiscount decimal(18,4),VoucherDiscount decimal(18,4),OtherPercentDiscount decimal(18,4),EachProductOtherDiscount decimal(18,4),PricePromotionDiscount decimal(18,4))", objCnn)
        ' The key allows one row per transaction and product group; products with no group fall
        ' into group 0, named "-".
        objDB.sqlExecute("ALTER TABLE DummySaleGroupSummary ADD PRIMARY KEY (TransactionID,ComputerID,ProductGroupID)", objCnn)
        Dim strSQL As String = ""
        ' For each transaction and product group, sums amounts, prices and discounts. For VATType
        ' 1 lines the price includes VAT, so VAT is divided out: TotalPrice 107 at VATPercent 7
        ' gives Price 100 and VATAmount 7. VATType 0 adds no VAT, and any other VATType adds it on
        ' top, so 100 at 7 percent gives VATAmount 7. Lines with a negative ProductSetType add
        ' nothing to the three price columns. Only receipted transactions (ReceiptID > 0) are
        ' included, and ConditionStr applies the filters built above.
        strSQL = "select a.TransactionID,a.ComputerID,IF(pg.ProductGroupID is NULL,0,pg.ProductGroupID),IF(pg.ProductGroupName is NULL,'-',pg.ProductGroupName),SUM(b.Amount) AS Amount,SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalPrice * 100 / (100+a.VATPercent),c.TotalPrice), 0)) AS Price,SUM(IF(b.ProductSetType >= 0, IF(b.VATType = 1, c.TotalRetailPrice * 100 / (100+a.VATPercent),c.TotalRetailPrice), 0)) AS RetailPrice, SUM(IF(b.ProductSetType >= 0,IF(b.VATType = 1,c.TotalRetailPrice*a.VATPercent/(100+a.VATPercent)  , IF(b.VATType = 0, 0, c.TotalRetailPrice * a.VATPercent/100)),0)) AS VATAmount, SUM(c.SalePrice) AS SalePrice,SUM(c.MemberDiscount) AS MemberDiscount,SUM(c.StaffDiscount) AS StaffDiscount,SUM(c.CouponDiscount) AS CouponDiscount,SUM(c.VoucherDiscount) AS VoucherDiscount,SUM(c.OtherPercentDiscount) AS OtherPercentDiscount,SUM(c.EachProductOtherDiscount) AS EachProductOtherDiscount,SUM(c.PricePromotionDiscount) AS PricePromotionDiscount from OrderTransaction a inner join OrderDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID inner join OrderDiscountDetail c ON b.TransactionID=c.TransactionID AND b.ComputerID=c.ComputerID AND b.OrderDetailID=c.OrderDetailID left outer join Products p ON  b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON  pd.ProductGroupID=pg.ProductGroupID where a.ReceiptID > 0 AND b.ProductSetType NOT IN (-1,-3) " & ConditionStr & " GROUP BY a.TransactionID,a.ComputerID,pg.ProductGroupID,pg.ProductGroupName"
        ' The insert names no columns, so the select's column order must match the temporary
        ' table's column order.
        objDB.sqlExecute("insert into DummySaleGroupSummary " & strSQL, objCnn)

        ' Builds the column list: product groups whose total amount and total sale price are both
        ' non-zero across all selected transactions, sorted by name. This row order sets the order
        ' of the group columns, and GenSaleReportByGroup matches cells to it by ProductGroupID.
        strSQL = "select sum(Amount),ProductGroupID,ProductGroupName from DummySaleGroupSummary group by ProductGroupID,ProductGroupName having sum(Amount)<>0 AND sum(SalePrice)<>0 order by ProductGroupName"
        ColumnData = objDB.List(strSQL, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("create temporary table DummyDocType (DocumentTypeID int, ComputerID int, DocumentTypeHeader varchar(50))", objCnn)
        ' Holds the headers of document type 11, one per computer, in the requested language. The
        ' per-receipt query joins it on the full tax invoice's DocType to label the full tax
        ' invoice number.
        objDB.sqlExecute("insert into DummyDocType select DocumentTypeID,ComputerID,DocumentTypeHeader from DocumentType where DocumentTypeID=11 AND langid=" + LangID.ToString, objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySession", objCnn)
        ' Maps each session to a session number; the daily and monthly views group and key their
        ' rows by this number instead of the raw session ID.
        objDB.sqlExecute("create temporary table DummySession (SessionID int, ComputerID int, SessionNumber smallint, PRIMARY KEY (SessionID,ComputerID))", objCnn)
        ' Only the daily and monthly views join DummySession, so it is filled only for them.
        If ViewOption <> 1 Then

            Dim rs As DataTable
            Dim SessionCount As Integer
            Dim PreviousDate As String = ""
            Dim CurrentDate As String = ""
            ' Reads sessions in date and opening-time order for the same date range as the sales;
            ' the loop compares each row's date with the previous row's date.
            rs = objDB.List("select DAYOFMONTH(SessionDate) AS SDay, MONTH(SessionDate) AS MDay, YEAR(SessionDate) AS YDay, SessionID, ComputerID from Session where  SessionDate >= " & StartDate & " AND SessionDate < " & EndDate & " order by SessionDate,OpenSessionDateTime", objCnn)
            Dim iRow As Integer
            SessionCount = 1
            For iRow = 0 To rs.Rows.Count - 1
                CurrentDate = rs.Rows(iRow)("YDay").ToString & "-" & rs.Rows(iRow)("MDay").ToString & "-" & rs.Rows(iRow)("SDay").ToString
                If CurrentDate <> PreviousDate Then
                    SessionCount = 1
                Else
                    SessionCount = SessionCount + 1
                End If
                SessionCount = 1
                ' The primary key on (SessionID, ComputerID) makes a second insert of the same
                ' pair fail.
                objDB.sqlExecute("insert into DummySession (SessionID,ComputerID,SessionNumber) values (" & rs.Rows(iRow)("SessionID").ToString & "," & rs.Rows(iRow)("ComputerID").ToString & "," & SessionCount.ToString & ")", objCnn)
                PreviousDate = rs.Rows(iRow)("YDay").ToString & "-" & rs.Rows(iRow)("MDay").ToString & "-" & rs.Rows(iRow)("SDay").ToString
            Next
        End If

        Dim PayCondition As String
        ' Per-receipt view: one detail row per transaction and product group, taken from
        ' DummySaleGroupSummary and enriched with receipt, document type, session, staff, terminal
        ' and zone data.
        If ViewOption = 1 Then

            ' ConditionStr is not repeated here because the inner join to DummySaleGroupSummary
            ' already limits rows to the filtered transactions. SessionKey combines session,
            ' closing computer and zone and marks section breaks. TransactionKey identifies the
            ' receipt and is matched against PayTypeData. TotalDiscount adds the seven discount
            ' columns plus the gap between retail and actual price. Because dt.LangID is tested in
            ' WHERE, a transaction with no document type row in that language is left out. Rows
            ' are sorted by zone, session and receipt number so that rows with equal keys are
            ' adjacent.
            strSQL = "select CAST(CONCAT('S=',a.SessionID,':C=',a.CloseComputerID,':Z=',tz.ZoneID) AS CHAR(200)) AS SessionKey,CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,c.ProductGroupID,c.ProductGroupName,a.TransactionStatusID,a.ReceiptID,a.ReceiptMonth,a.ReceiptYear,a.DocType,dt.DocumentTypeHeader,ft.ReceiptID AS FReceiptID,ft.ReceiptMonth AS FReceiptMonth,ft.ReceiptYear AS FReceiptYear,dt1.DocumentTypeHeader AS DocTypeHeader,a.TransactionVATable,a.NoCustomer AS TotalCustomer,a.TransactionVAT,a.TransactionExcludeVAT,a.ServiceCharge,a.ServiceChargeVAT,c.Amount AS Amount,c.Price,c.RetailPrice,c.VATAmount, c.SalePrice,(c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.RetailPrice-c.Price)) AS TotalDiscount,CONCAT(os.StaffFirstName, ' ',os.StaffLastName) AS OpenStaff,CONCAT(cs.StaffFirstName, ' ',cs.StaffLastName) AS CloseStaff,ss.*,t.RegistrationNumber,tz.ZoneID,tz.ZoneName" & _
            " FROM OrderTransaction a inner join DummySaleGroupSummary c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) left outer join OrderTransactionFullTaxInvoice" & cDB & " ft ON a.TransactionID=ft.TransactionID AND a.ComputerID=ft.ComputerID left outer join DummyDocType dt1 ON ft.DocType=dt1.DocumentTypeID AND ft.ComputerID=dt1.ComputerID" & _
            " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join staffs os ON ss.OpenStaffID=os.StaffID left outer join staffs cs ON ss.CloseStaffID=cs.StaffID" & _
            " left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID" & _
            " where a.ReceiptID > 0 AND dt.LangID=" & LangID.ToString & " Order By tz.ZoneID,a.SessionID,a.CloseComputerID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

            ' Sums payments per transaction and pay type, keyed by the same TransactionKey text as
            ' the detail rows. It reads the shop-suffixed tables when cDB is set and, unlike the
            ' detail query, has no ReceiptID condition.
            PayCondition = "select CAST(CONCAT('T=',a.TransactionID,':C=',a.ComputerID) AS CHAR(200)) AS TransactionKey,a.TransactionID,a.ComputerID,a.TransactionStatusID,a.DocType,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from ordertransaction" & cDB & " a, paydetail" & cDB & " b, paytype c where a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & ConditionStr & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,a.TransactionID,a.ComputerID,a.DocType,a.TransactionStatusID order by a.DocType,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"

        ElseIf ViewOption = 2 Then

            ' Daily view. Transaction-level totals are collected separately because joining
            ' OrderTransaction to DummySaleGroupSummary repeats each transaction once per product
            ' group, and summing service charge or VAT over that join would count them several
            ' times.
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCalTran", objCnn)
            objDB.sqlExecute("create temporary table DummyCalTran (SessionNo int, ZoneID int, SaleDate datetime, ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), NoCustomer decimal(18,4) , PRIMARY KEY (SessionNo,ZoneID,SaleDate))", objCnn)

            ' Sums only finished (status 2), receipted transactions, grouped by session number,
            ' zone and sale date.
            strSQL = "select ds.SessionNumber, tz.ZoneID, a.SaleDate,SUM(a.ServiceCharge),SUM(a.ServiceChargeVAT),SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(NoCustomer) from OrderTransaction a left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID where a.ReceiptID>0 AND a.TransactionStatusID=2 " & ConditionStr & " group by  ds.SessionNumber, tz.ZoneID, a.SaleDate"

            ' The insert names no columns, so the select's column order must match DummyCalTran's
            ' definition.
            objDB.sqlExecute("insert into DummyCalTran " & strSQL, objCnn)

            ' Builds detail rows per zone, session number, sale date and product group.
            ' Transaction-level figures come from DummyCalTran, matched on session number, zone
            ' and calendar day, so each bucket carries them only once. TransactionStatusID is
            ' fixed at 2 because only status 2 rows are selected.
            strSQL = "select CAST(CONCAT('S=',ds.SessionNumber,':Z=',tz.ZoneID) AS CHAR(200)) AS SessionKey,CAST(CONCAT('S=',ds.SessionNumber,':D=',a.SaleDate,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,2 AS TransactionStatusID,a.SaleDate,c.ProductGroupID,c.ProductGroupName,x.TransactionVATable AS TransactionVATable,x.NoCustomer AS TotalCustomer,x.TransactionVAT AS TransactionVAT,x.TransactionExcludeVAT AS TransactionExcludeVAT,x.ServiceCharge AS ServiceCharge,x.ServiceChargeVAT AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) AS SalePrice,SUM((c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.RetailPrice-c.Price))) AS TotalDiscount,ds.SessionNumber,tz.ZoneID,tz.ZoneName" & _
            " FROM OrderTransaction a inner join DummySaleGroupSummary c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID" & _
            " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
            " left outer join DummyCalTran x ON ds.SessionNumber=x.SessionNo AND DAYOFMONTH(a.SaleDate)=DAYOFMONTH(x.SaleDate) AND MONTH(a.SaleDate)=MONTH(x.SaleDate) and YEAR(a.SaleDate)=YEAR(x.SaleDate) AND tz.ZoneID=x.ZoneID" & _
            " where a.ReceiptID > 0 AND a.TransactionStatusID=2 group by tz.ZoneID,ds.SessionNumber,a.SaleDate,c.ProductGroupID,c.ProductGroupName,tz.ZoneName Order By tz.ZoneID,ds.SessionNumber,a.SaleDate"

            ' Sums payments per pay type under the same session-number, date and zone key as the
            ' detail rows. The comma join is wrapped in parentheses because in MySQL a comma binds
            ' more loosely than JOIN, and without them the LEFT JOIN conditions could not refer to
            ' table a.
            PayCondition = "select CAST(CONCAT('S=',ds.SessionNumber,':D=',a.SaleDate,':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from (ordertransaction" & cDB & " a, paydetail" & cDB & " b, paytype c) left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" & _
            " left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
            " where a.TransactionStatusID=2 and a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & ConditionStr & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,ds.SessionNumber,a.SaleDate,tz.ZoneID order by tz.ZoneID,ds.SessionNumber,a.SaleDate"


        Else
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCalTran", objCnn)
            ' Monthly view: works like the daily view but buckets by month and year, stored as
            ' plain integers so the join below can compare them directly.
            objDB.sqlExecute("create temporary table DummyCalTran (SessionNo int, ZoneID int, SaleMonth int, SaleYear int, ServiceCharge decimal(18,4), ServiceChargeVAT decimal(18,4), TransactionVATable decimal(18,4), TransactionVAT decimal(18,4), TransactionExcludeVAT decimal(18,4), NoCustomer decimal(18,4) , PRIMARY KEY (SessionNo,ZoneID,SaleMonth,SaleYear))", objCnn)

            ' Sums only finished, receipted transactions, grouped by session number, zone, month
            ' and year.
            strSQL = "select ds.SessionNumber, tz.ZoneID, MONTH(a.SaleDate),YEAR(a.SaleDate),SUM(a.ServiceCharge),SUM(a.ServiceChargeVAT),SUM(TransactionVATable),SUM(TransactionVAT),SUM(TransactionExcludeVAT),SUM(NoCustomer) from OrderTransaction a left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID where a.ReceiptID>0 AND a.TransactionStatusID=2 " & ConditionStr & " group by  ds.SessionNumber, tz.ZoneID, MONTH(a.SaleDate),YEAR(a.SaleDate)"

            objDB.sqlExecute("insert into DummyCalTran " & strSQL, objCnn)

            ' DATE_FORMAT with %M turns SaleDate into the month name, which GenSaleReportByGroup
            ' prints as text. The key includes both month and year, so the same month in two
            ' different years stays separate.
            strSQL = "select CAST(CONCAT('S=',ds.SessionNumber,':Z=',tz.ZoneID) AS CHAR(200)) AS SessionKey,CAST(CONCAT('S=',ds.SessionNumber,':M=',MONTH(a.SaleDate),':Y=',YEAR(a.SaleDate),':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,2 AS TransactionStatusID,DATE_FORMAT(a.SaleDate,'%M') AS SaleDate,c.ProductGroupID,c.ProductGroupName,x.TransactionVATable AS TransactionVATable,x.NoCustomer AS TotalCustomer,x.TransactionVAT AS TransactionVAT,x.TransactionExcludeVAT AS TransactionExcludeVAT,x.ServiceCharge AS ServiceCharge,x.ServiceChargeVAT AS ServiceChargeVAT,SUM(c.Amount) AS Amount,SUM(c.Price) AS Price,SUM(c.RetailPrice) AS RetailPrice,SUM(c.VATAmount) AS VATAmount, SUM(c.SalePrice) AS SalePrice,SUM((c.MemberDiscount+c.StaffDiscount+c.CouponDiscount+c.VoucherDiscount+c.OtherPercentDiscount+c.EachProductOtherDiscount+c.PricePromotionDiscount+(c.RetailPrice-c.Price))) AS TotalDiscount,ds.SessionNumber,tz.ZoneID,tz.ZoneName" & _
            " FROM OrderTransaction a inner join DummySaleGroupSummary c ON a.TransactionID=c.TransactionID AND a.ComputerID=c.ComputerID" & _
            " left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID left outer join ComputerName t on a.CloseComputerID=t.ComputerID left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
            " left outer join DummyCalTran x ON ds.SessionNumber=x.SessionNo AND MONTH(a.SaleDate)=x.SaleMonth and YEAR(a.SaleDate)=x.SaleYear AND tz.ZoneID=x.ZoneID" & _
            " where a.ReceiptID > 0 AND a.TransactionStatusID=2 group by tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate),c.ProductGroupID,c.ProductGroupName,tz.ZoneName Order By tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate)"

            ' Sums payments per pay type under the same session-number, month, year and zone key
            ' as the detail rows.
            PayCondition = "select CAST(CONCAT('S=',ds.SessionNumber,':M=',MONTH(a.SaleDate),':Y=',YEAR(a.SaleDate),':Z=',tz.ZoneID) AS CHAR(200)) AS TransactionKey,b.PayTypeID,c.PayType AS PayTypeName,SUM(b.Amount) AS TotalPay,SUM(Round(b.Amount*b.PrepaidDiscountPercent/100,2)) AS TotalPayDiscount, sum(paymentVAT) AS TotalVAT, IsSale, IsVAT from (ordertransaction" & cDB & " a, paydetail" & cDB & " b, paytype c) left outer join Session ss ON a.SessionID=ss.SessionID AND a.CloseComputerID=ss.ComputerID" & _
            " left outer join TableNo tb ON a.TableID=tb.TableID left outer join TableZone tz ON tb.ZoneID=tz.ZoneID left outer join DummySession ds ON ss.SessionID=ds.SessionID AND ss.ComputerID=ds.ComputerID" & _
            " where a.TransactionStatusID=2 and a.transactionid=b.transactionid and a.computerid=b.computerid and b.PayTypeID=c.TypeID " & ConditionStr & " group by b.PayTypeID,c.PayType,IsSale,IsVAT,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate),tz.ZoneID order by tz.ZoneID,ds.SessionNumber,MONTH(a.SaleDate),YEAR(a.SaleDate)"

        End If
        ' Both result sets are read before the temporary tables are dropped, because both queries
        ' depend on those tables.
        PayTypeData = objDB.List(PayCondition, objCnn)
        dtTable = objDB.List(strSQL, objCnn)

        ' Temporary tables last only as long as the connection; dropping them here clears them for
        ' any later call on a connection that stays open.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyDocType", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySaleGroupSummary", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummySession", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyCalTran", objCnn)
        Return dtTable
    End Function

    ''' <summary>
    ''' Renders the tables from SaleReportByGroup as HTML rows. It writes a header row whenever
    ''' SessionKey changes, one row per TransactionKey, a subtotal row before each new section and
    ''' after the last row, and finally a grand total row. dtTable must be ordered so rows with the
    ''' same key are adjacent. ColumnData and PayTypeList fix the order and count of the group and
    ''' payment cells in every row, and ColSpan is the width of the section header and spacer rows.
    ''' </summary>
    Public Function GenSaleReportByGroup(ByVal ColSpan As Integer, ByVal GrayBGColor As String, ByVal AdminBGColor As String, ByVal ShopID As Integer, ByVal ViewOption As Integer, ByVal StartDate As String, ByVal EndDate As String, ByVal ColumnData As DataTable, ByVal dtTable As DataTable, ByVal PayTypeList As DataTable, ByVal PayTypeData As DataTable, ByVal objCnn As MySqlConnection) As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim strBillPrintDate As String
        Dim TransationKey As String
        Dim strClass As String
        Dim strHTML As New StringBuilder("")
        Dim intCustomer As Integer
        Dim Amount As Double
        Dim dblTotalAmount As Double
        Dim dblTotalServiceCharge As Double
        Dim dblTotalServiceChargeVAT As Double
        Dim dblTotalSale As Double
        Dim dblTotalSubSale As Double
        Dim dblTotalVatable As Double
        Dim dblTotalVAT As Double
        Dim dblTotalDiscount As Double
        Dim dblTotal As Double
        Dim dblTotalPayment As Double
        Dim dblTotalCustomer As Integer
        Dim dblTotalNoReceipt As Integer
        Dim TotalDiscount As Double
        Dim TotalSubDiscount As Double
        Dim bIsPrepaid As Boolean = False
        Dim bIsOtherReceipt As Boolean = False
        Dim SumSubTotal(7) As Double
        ' Holds one running grand total per payment column, indexed like PayTypeList; an empty
        ' PayTypeList gives zero-length arrays and no payment cells.
        Dim SumSubPayTypeData(PayTypeList.Rows.Count - 1) As Double
        Dim SumSubPayTypeDiscount(PayTypeList.Rows.Count - 1) As Double
        Dim SumSubSaleGroup() As Double
        Dim SumSaleGroup() As Double
        Dim SumSubTransactionData() As Double
        Dim SumSubTransactionDiscount() As Double
        Dim FullTaxReceiptNo As String
        Dim PreviousSessionKey As String
        Dim DisplayVATType As String
        Dim ReceiptHeader As String
        Dim Cfilter As String
        Dim dr As DataRow()
        Dim WriteAmount As Boolean
        Dim dblTotalPay As Double
        Dim dblTotalPayDiscount As Double
        Dim dblTotalPayOtherPayment As Double
        Dim dblTotalPayOtherCash As Double
        Dim DocTypeHeader As String

        Dim ColorStrPrepaid As String
        Dim dtDocType As DataTable
        Dim strReceiptNo As String
        Dim SumSubTotalServiceCharge As Double
        Dim SumSubTotalServiceChargeVAT As Double
        Dim SumSubTotalAmount As Double
        Dim SumSubTotalDiscount As Double

        Dim SumSubTotalSale As Double
        Dim SumSubTotalVatable As Double
        Dim SumSubTotalVAT As Double
        Dim SumSubTotalReceiptNo As Double
        Dim SumSubTotalCustomer As Double
        Dim SumSubPayment As Double

        Dim GrandSubTotalVatable As Double
        Dim GrandSubTotal As Double
        Dim GrandSumSubPayTypeDiscount As Double

        TotalSubDiscount = 0
        dblTotalAmount = 0
        dblTotalDiscount = 0
        dblTotalServiceCharge = 0
        dblTotalServiceChargeVAT = 0
        dblTotalVatable = 0
        dblTotalVAT = 0
        dblTotalSale = 0
        dblTotalNoReceipt = 0
        dblTotalCustomer = 0
        TotalDiscount = 0
        dblTotalPay = 0
        dblTotalPayOtherPayment = 0
        dblTotalPayDiscount = 0
        dblTotalPayment = 0
        GrandSumSubPayTypeDiscount = 0
        GrandSubTotalVatable = 0


        ' If any pay type has a positive prepaid discount percentage, an extra net-of-discount
        ' column is written in every detail, subtotal and grand total row.
        For j = 0 To PayTypeList.Rows.Count - 1
            SumSubPayTypeData(j) = 0
            SumSubPayTypeDiscount(j) = 0
            If PayTypeList.Rows(j)("IsSale") = 0 Then
            End If
            If PayTypeList.Rows(j)("PrepaidDiscountPercent") > 0 Then
                bIsPrepaid = True
            End If
        Next


        ' Holds the grand total per product group column, indexed like ColumnData.
        ReDim SumSaleGroup(ColumnData.Rows.Count - 1)

        For j = 0 To ColumnData.Rows.Count - 1
            SumSaleGroup(j) = 0
        Next

        ' These section arrays are sized here and zeroed each time a new section header is
        ' written.
        ReDim SumSubSaleGroup(ColumnData.Rows.Count - 1)
        ReDim SumSubTransactionData(PayTypeList.Rows.Count - 1)
        ReDim SumSubTransactionDiscount(PayTypeList.Rows.Count - 1)

        '=================== End =====================
        FullTaxReceiptNo = ""

        ' Configuration helpers used only before the loop, to read the tax invoice document type
        ' and the preferences.
        Dim objCate As New BackOfficeClass.Configuration.CCategory
        Dim objPref1 As New BackOfficeClass.Configuration.CPreferences

        Dim dtCondition As DataTable

        ' ProductLevel is looked up by the shop ID, and its DisplayReceiptVATableType sets the
        ' display mode. Mode "V" (any value other than 2) shows group amounts with VAT and service
        ' charge with its VAT. Mode "E" shows them without VAT and adds a total-including-VAT
        ' column.
        dtCondition = objDB.List("select * from ProductLevel where ProductLevelID=" & ShopID.ToString, objCnn)

        DisplayVATType = "V"
        If dtCondition.Rows(0)("DisplayReceiptVATableType") = 2 Then
            DisplayVATType = "E"
        End If

        Dim dtConfig As DataTable

        dtConfig = objPref1.PropertyInfo(1, objCnn)
        ' Fetches the tax invoice document type; its header prefixes receipt numbers in the
        ' per-receipt view when no row-level header applies.
        dtDocType = objCate.GetDocType(1, 0, DocumentType.TaxInvoice, 1, objCnn)

        ' DocTypeHeader is set only for the per-receipt view, the only view that builds receipt
        ' numbers.
        If dtDocType.Rows.Count > 0 And ViewOption = 1 Then
            If Not IsDBNull(dtDocType.Rows(0)("DocumentTypeHeader")) Then
                DocTypeHeader = dtDocType.Rows(0)("DocumentTypeHeader")
            End If
        End If

        Dim t_DocType As String

        TransationKey = ""
        dblTotal = 0
        ' Makes a single pass over the detail rows. dtTable holds one row per key and product
        ' group, so the first row of a key writes the whole output row and its later rows are
        ' skipped by the TransactionKey test.
        For i = 0 To dtTable.Rows.Count - 1
            ' A change of SessionKey starts a new section: a header row is written and every
            ' section total is reset.
            If dtTable.Rows(i)("SessionKey") <> PreviousSessionKey Then


                Dim strHeatherZone As String
                strHeatherZone = ""


                ' In the per-receipt view the header names the zone, opening and closing staff,
                ' terminal and session times; the other views show only the zone.
                If ViewOption = 1 Then
                    If Not IsDBNull(dtTable.Rows(i)("ZoneName")) Then
                        strHeatherZone = strHeatherZone + ("Zone: " + dtTable.Rows(i)("ZoneName") + " ")
                    Else
                        strHeatherZone = strHeatherZone & "Zone: N/A "
                    End If
                    If Not IsDBNull(dtTable.Rows(i)("OpenStaff")) Then
                        strHeatherZone = strHeatherZone + (" Opened by: " + dtTable.Rows(i)("OpenStaff"))
                    Else
                        strHeatherZone = strHeatherZone & " Opened by: -"
                    End If
                    If Not IsDBNull(dtTable.Rows(i)("CloseStaff")) Then
                        strHeatherZone = strHeatherZone + (" (closed by: " + dtTable.Rows(i)("CloseStaff") + ")")
                    Else
                        strHeatherZone = strHeatherZone & " (closed by: -)"
                    End If
                    If Not IsDBNull(dtTable.Rows(i)("RegistrationNumber")) Then
                        strHeatherZone = strHeatherZone + (" Terminal: " + dtTable.Rows(i)("RegistrationNumber"))
                    End If
                    If Not IsDBNull(dtTable.Rows(i)("CloseSessionDateTime")) Then
                        ' Shows the session's open and close times of day. A session with no close
                        ' time shows N/A at the end, and if the open time is not a date either, no
                        ' duration is written.
                        strHeatherZone = strHeatherZone & " Duration: " & Format(dtTable.Rows(i)("OpenSessionDateTime"), "HH:mm:ss") & " - " & Format(dtTable.Rows(i)("CloseSessionDateTime"), "HH:mm:ss")
                    ElseIf IsDate(dtTable.Rows(i)("OpenSessionDateTime")) = True Then
                        strHeatherZone = strHeatherZone & " Duration: " & Format(dtTable.Rows(i)("OpenSessionDateTime"), "HH:mm:ss") & " - N/A"
                    End If

                Else
                    If Not IsDBNull(dtTable.Rows(i)("ZoneName")) Then
                        strHeatherZone = strHeatherZone + ("Zone: " + dtTable.Rows(i)("ZoneName") + " ")
                    Else
                        strHeatherZone = strHeatherZone & "Zone: N/A "
                    End If
                End If
                strHTML = strHTML.Append("<tr bgColor=""white"">")
                strHTML = strHTML.Append("<td colspan=""" & ColSpan.ToString & """ align=""left"" class=""smallText"">" & strHeatherZone & "</td>")
                ' Clears the section sums before the section's first detail row adds to them.
                For j = 0 To ColumnData.Rows.Count - 1
                    SumSubSaleGroup(j) = 0
                Next
                For j = 0 To PayTypeList.Rows.Count - 1
                    SumSubTransactionData(j) = 0
                    SumSubTransactionDiscount(j) = 0
                Next
                SumSubTotalReceiptNo = 0
                SumSubPayment = 0
                SumSubTotalServiceCharge = 0
                SumSubTotalServiceChargeVAT = 0
                SumSubTotalVAT = 0
                SumSubTotalVatable = 0
                SumSubTotalCustomer = 0
                SumSubTotalAmount = 0
                SumSubTotalDiscount = 0
                SumSubTotalSale = 0

            End If

            ' Only the first row of each TransactionKey produces an output line; the group cells
            ' for that key are gathered with Select below.
            If dtTable.Rows(i)("TransactionKey") <> TransationKey Then

                If ViewOption = 1 Then
                    ReceiptHeader = ""
                    ' Picks the receipt header. A tax invoice copy, or any row when
                    ' FrontSystemType is 1, uses the row's own document header; anything else uses
                    ' the tax invoice header read before the loop.
                    If dtTable.Rows(i)("DocType") = DocumentType.TaxInvoiceCopy Then
                        If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                            ReceiptHeader = dtTable.Rows(i)("DocumentTypeHeader")
                        End If
                    ElseIf dtConfig.Rows(0)("FrontSystemType") = 1 Then
                        If Not IsDBNull(dtTable.Rows(i)("DocumentTypeHeader")) Then
                            ReceiptHeader = dtTable.Rows(i)("DocumentTypeHeader")
                        End If
                    Else
                        ReceiptHeader = DocTypeHeader
                    End If

                    ' If any of the three receipt number parts is NULL, the number is shown as "-"
                    ' and gets no bill link.
                    If IsDBNull(dtTable.Rows(i)("ReceiptID")) Or IsDBNull(dtTable.Rows(i)("ReceiptMonth")) Or IsDBNull(dtTable.Rows(i)("ReceiptYear")) Then
                        strReceiptNo = "-"
                    Else

                        strReceiptNo = FormatDocNumber.GetReceiptHeader(ReceiptHeader, dtTable.Rows(i)("ReceiptYear"), dtTable.Rows(i)("ReceiptMonth"), dtTable.Rows(i)("ReceiptID"))
                    End If
                    If Not IsDBNull(dtTable.Rows(i)("DocTypeHeader")) Then
                        ' When a full tax invoice exists, its number is placed under the receipt
                        ' number on a new line.
                        FullTaxReceiptNo = "<br>" & FormatDocNumber.GetReceiptHeader(dtTable.Rows(i)("DocTypeHeader"), dtTable.Rows(i)("FReceiptYear"), dtTable.Rows(i)("FReceiptMonth"), dtTable.Rows(i)("FReceiptID"))
                    Else
                        FullTaxReceiptNo = ""
                    End If
                    If strReceiptNo <> "-" Then
                        ' The link opens the bill details page for this computer, shop and
                        ' transaction in a pop-up window.
                        strBillPrintDate = "<a class=""smallText"" href=""JavaScript: newWindow = window.open( 'BillDetails.aspx?ComputerID=" & dtTable.Rows(i)("ComputerID").ToString & "&ShopID=" & ShopID.ToString & "&TransactionID=" & dtTable.Rows(i)("TransactionID").ToString & "', '', 'width=750,height=600,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & strReceiptNo & "</a>" & t_DocType & FullTaxReceiptNo
                    Else
                        strBillPrintDate = strReceiptNo & t_DocType
                    End If
                ElseIf ViewOption = 2 Then

                    ' The daily view shows the date only; the monthly view shows the month name
                    ' prepared in SQL.
                    strBillPrintDate = DateTimeUtil.FormatDateTime(dtTable.Rows(i)("SaleDate"), "DateOnly")

                Else
                    strBillPrintDate = dtTable.Rows(i)("SaleDate")
                End If
                ' Only status 2 rows add to the section and grand totals. Any other status is
                ' drawn in red and marked "(Voided)", but its cells are still printed.
                If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                    strClass = "smallText"
                    dblTotalServiceChargeVAT = dblTotalServiceChargeVAT + dtTable.Rows(i)("ServiceChargeVAT")

                    dblTotalVatable = dblTotalVatable + (dblTotalSubSale - dtTable.Rows(i)("TransactionVAT"))

                    dblTotalVAT = dblTotalVAT + dtTable.Rows(i)("TransactionVAT")
                    If Not IsDBNull(dtTable.Rows(i)("TotalCustomer")) Then
                        dblTotalCustomer = dblTotalCustomer + dtTable.Rows(i)("TotalCustomer")
                        SumSubTotalCustomer = SumSubTotalCustomer + dtTable.Rows(i)("TotalCustomer")
                    End If
                    SumSubTotalServiceChargeVAT = SumSubTotalServiceChargeVAT + dtTable.Rows(i)("ServiceChargeVAT")
                    SumSubTotalVAT = SumSubTotalVAT + dtTable.Rows(i)("TransactionVAT")
                    ' The vatable base follows the display mode: "V" mode uses TransactionVATable
                    ' as is, while "E" mode takes VAT off, so 107 vatable with 7 VAT shows 100.
                    ' Service charge likewise includes its VAT only in "V" mode.
                    If DisplayVATType = "V" Then
                        GrandSubTotalVatable = GrandSubTotalVatable + dtTable.Rows(i)("TransactionVATable")
                        SumSubTotalVatable = SumSubTotalVatable + dtTable.Rows(i)("TransactionVATable")
                        SumSubTotalServiceCharge = SumSubTotalServiceCharge + (dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))
                        dblTotalServiceCharge = dblTotalServiceCharge + (dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))
                    Else
                        GrandSubTotalVatable = GrandSubTotalVatable + (dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT"))
                        SumSubTotalVatable = SumSubTotalVatable + (dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT"))
                        SumSubTotalServiceCharge = SumSubTotalServiceCharge + dtTable.Rows(i)("ServiceCharge")
                        dblTotalServiceCharge = dblTotalServiceCharge + dtTable.Rows(i)("ServiceCharge")
                    End If
                Else
                    strClass = "smallRedText"

                    strBillPrintDate = strBillPrintDate & " (Voided)"

                End If

                strHTML = strHTML.Append("<tr bgColor=""white"">")
                strHTML = strHTML.Append("<td align=""left"" class=""" & strClass & """>" & strBillPrintDate & "</td>")
                ' A NULL customer count shows as 0 and is also the divisor for the per-customer
                ' cell.
                If Not IsDBNull(dtTable.Rows(i)("TotalCustomer")) Then
                    intCustomer = dtTable.Rows(i)("TotalCustomer")
                Else
                    intCustomer = 0
                End If
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(intCustomer, "##,##0") & "</td>")
                ' The per-key running sums for the group cells start from zero for each new key.
                dblTotalSubSale = 0
                TotalSubDiscount = 0

                ' The filter quotes the key as a string literal; the keys are built from numeric
                ' IDs and dates.
                Cfilter = "TransactionKey = '" + dtTable.Rows(i)("TransactionKey") + "'"

                dr = dtTable.Select(Cfilter)
                ' For each product group column, the key's rows are searched for that group. If
                ' none matches, a dash cell keeps the row aligned with the column list.
                For j = 0 To ColumnData.Rows.Count - 1
                    WriteAmount = False
                    For k = 0 To dr.GetUpperBound(0)
                        If ColumnData.Rows(j)("ProductGroupID") = dr(k)("ProductGroupID") Then
                            ' "V" mode adds the group's VAT to its retail price, so RetailPrice
                            ' 100 with VATAmount 7 shows 107; "E" mode shows 100.
                            If DisplayVATType = "V" Then
                                Amount = dr(k)("RetailPrice") + dr(k)("VATAmount")
                            Else
                                Amount = dr(k)("RetailPrice")
                            End If
                            ' These per-key sums feed the total, discount and payment-difference
                            ' cells written after the group cells.
                            dblTotalSubSale = dblTotalSubSale + Amount
                            TotalSubDiscount = TotalSubDiscount + dr(k)("TotalDiscount")
                            If dr(k)("TransactionStatusID") = 2 Then
                                strClass = "smallText"
                                SumSaleGroup(j) = SumSaleGroup(j) + Amount
                                SumSubSaleGroup(j) = SumSubSaleGroup(j) + Amount
                            Else
                                strClass = "smallRedText"
                            End If
                            ' A dash replaces the amount while the key's running sale total is
                            ' still zero.
                            If dblTotalSubSale <> 0 Then

                                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(Amount, "##,##0.00") & "</td>")
                            Else
                                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>-</td>")
                            End If
                            WriteAmount = True
                        End If
                    Next
                    If WriteAmount = False Then
                        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
                    End If
                Next


                ' Example in "V" mode: groups worth 200, service charge 20, its VAT 1.40 and
                ' discounts 10 give an amount of 221.40 and a net sale of 211.40. That net sale
                ' becomes dblTotal and is compared with the payments.
                If DisplayVATType = "V" Then
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        dblTotalAmount = dblTotalAmount + (dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))
                        dblTotalDiscount = dblTotalDiscount + TotalSubDiscount
                        dblTotalSale = dblTotalSale + ((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")) - TotalSubDiscount)

                        SumSubTotalAmount = SumSubTotalAmount + (dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"))

                        SumSubTotalDiscount = SumSubTotalDiscount + TotalSubDiscount

                        SumSubTotalSale = SumSubTotalSale + ((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")) - TotalSubDiscount)
                    End If

                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT"), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(TotalSubDiscount, "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")) - TotalSubDiscount), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("TransactionVATable"), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("TransactionVAT"), "##,##0.00") & "</td>")
                    dblTotal = (dblTotalSubSale + dtTable.Rows(i)("ServiceCharge") + dtTable.Rows(i)("ServiceChargeVAT")) - TotalSubDiscount
                Else
                    If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                        dblTotalAmount = dblTotalAmount + (dblTotalSubSale + dtTable.Rows(i)("ServiceCharge"))
                        dblTotalDiscount = dblTotalDiscount + TotalSubDiscount
                        dblTotalSale = dblTotalSale + ((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")) - TotalSubDiscount)

                        SumSubTotalAmount = SumSubTotalAmount + (dblTotalSubSale + dtTable.Rows(i)("ServiceCharge"))

                        SumSubTotalDiscount = SumSubTotalDiscount + TotalSubDiscount

                        SumSubTotalSale = SumSubTotalSale + ((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")) - TotalSubDiscount)
                    End If

                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("ServiceCharge"), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(TotalSubDiscount, "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")) - TotalSubDiscount), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("TransactionVATable") - dtTable.Rows(i)("TransactionVAT"), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dtTable.Rows(i)("TransactionVAT"), "##,##0.00") & "</td>")
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")) - TotalSubDiscount) + dtTable.Rows(i)("TransactionVAT"), "##,##0.00") & "</td>")
                    dblTotal = ((dblTotalSubSale + dtTable.Rows(i)("ServiceCharge")) - TotalSubDiscount) + dtTable.Rows(i)("TransactionVAT")
                End If

                ' Average per customer, taken from dblTotal, which includes VAT in both modes.
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dblTotal / intCustomer, "##,##0.00") & "</td>")
                Dim WritePayTypeAmount As Boolean
                dblTotalPay = 0
                dblTotalPayOtherPayment = 0
                dblTotalPayDiscount = 0
                ' For each payment column, PayTypeData is scanned for rows with the same pay type
                ' and TransactionKey; if none is found, a dash cell is written.
                For j = 0 To PayTypeList.Rows.Count - 1
                    WritePayTypeAmount = False
                    For k = 0 To PayTypeData.Rows.Count - 1
                        If PayTypeData.Rows(k)("PayTypeID") = PayTypeList.Rows(j)("PayTypeID") And dtTable.Rows(i)("TransactionKey").ToString = PayTypeData.Rows(k)("TransactionKey").ToString Then

                            ' Payments go into the section and grand payment totals only when the
                            ' detail row has status 2.
                            If dtTable.Rows(i)("TransactionStatusID") = 2 Then
                                strClass = "smallText"
                                SumSubPayTypeData(j) = SumSubPayTypeData(j) + PayTypeData.Rows(k)("TotalPay")
                                SumSubPayTypeDiscount(j) = SumSubPayTypeDiscount(j) + PayTypeData.Rows(k)("TotalPayDiscount")
                                dblTotalPayment = dblTotalPayment + PayTypeData.Rows(k)("TotalPay")
                                SumSubTransactionData(j) = SumSubTransactionData(j) + PayTypeData.Rows(k)("TotalPay")
                                SumSubTransactionDiscount(j) = SumSubTransactionDiscount(j) + PayTypeData.Rows(k)("TotalPayDiscount")
                                SumSubPayment = SumSubPayment + PayTypeData.Rows(k)("TotalPay")
                            Else
                                strClass = "smallRedText"
                            End If
                            ' Payments whose pay type's IsSale is not 1 are also summed as other
                            ' payments for this row.
                            If PayTypeData.Rows(k)("IsSale") = 1 Then
                            Else
                                dblTotalPayOtherPayment = dblTotalPayOtherPayment + PayTypeData.Rows(k)("TotalPay")
                            End If

                            ' A prepaid discount is shown after the paid amount, as
                            ' "paid/discount".
                            If PayTypeData.Rows(k)("TotalPayDiscount") > 0 Then
                                strHTML = strHTML.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strClass & """>" & Format(PayTypeData.Rows(k)("TotalPay"), "##,##0.00") & "/" & Format(PayTypeData.Rows(k)("TotalPayDiscount"), "##,##0.00") & "</td>")
                            Else
                                strHTML = strHTML.Append("<td bgColor=""#ccffff"" align=""right"" class=""" & strClass & """>" & Format(PayTypeData.Rows(k)("TotalPay"), "##,##0.00") & "</td>")
                            End If
                            dblTotalPayDiscount = dblTotalPayDiscount + PayTypeData.Rows(k)("TotalPayDiscount")
                            dblTotalPay = dblTotalPay + PayTypeData.Rows(k)("TotalPay")
                            WritePayTypeAmount = True
                        End If
                    Next
                    If WritePayTypeAmount = False Then
                        strHTML = strHTML.Append("<td bgColor=""#ccffff"" align=""right"" class=""smallText"">-</td>")
                    End If
                Next
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dblTotalPay, "##,##0.00") & "</td>")
                ' The difference cell is payments minus the row total: paid 215 against a total of
                ' 211.40 shows 3.60, and equal amounts show a dash.
                If dblTotal <> dblTotalPay Then
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dblTotalPay - dblTotal, "##,##0.00") & "</td>")
                Else
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>-</td>")
                End If

                If bIsPrepaid = True Then
                    ' The net column is the amount paid minus its prepaid discounts.
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dblTotalPay - dblTotalPayDiscount, "##,##0.00") & "</td>")
                End If

                If bIsOtherReceipt = True Then
                    If dblTotalPayOtherPayment > 0 Then
                        strHTML = strHTML.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strClass & """>" & Format(dblTotalPayOtherPayment, "##,##0.00") & "</td>")
                    Else
                        strHTML = strHTML.Append("<td bgColor=""#ffffcc"" align=""right"" class=""" & strClass & """>-</td>")
                    End If
                    strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(dblTotalPay - dblTotalPayOtherPayment, "##,##0.00") & "</td>")
                End If

                strHTML = strHTML.Append("</tr>")
            End If
            ' Both keys are remembered so the next row can be compared with them.
            TransationKey = dtTable.Rows(i)("TransactionKey")
            PreviousSessionKey = dtTable.Rows(i)("SessionKey")

            ' Looking one row ahead lets the subtotal close a section before the next section's
            ' header is written; the last section is closed after the loop.
            If i < dtTable.Rows.Count - 1 Then
                If dtTable.Rows(i + 1)("SessionKey") <> PreviousSessionKey Then
                    strHTML = strHTML.Append(GenSubSaleReportByGroup(bIsPrepaid, DisplayVATType, ColumnData, PayTypeList, SumSubSaleGroup, SumSubTransactionData, SumSubTransactionDiscount, SumSubTotalCustomer, SumSubTotalServiceCharge, SumSubTotalServiceChargeVAT, SumSubTotalAmount, SumSubTotalDiscount, SumSubTotalSale, SumSubTotalVatable, SumSubTotalVAT, SumSubPayment, objCnn))
                End If
            End If
        Next
        ' This final subtotal is written even when dtTable has no rows, using the zero totals.
        strHTML = strHTML.Append(GenSubSaleReportByGroup(bIsPrepaid, DisplayVATType, ColumnData, PayTypeList, SumSubSaleGroup, SumSubTransactionData, SumSubTransactionDiscount, SumSubTotalCustomer, SumSubTotalServiceCharge, SumSubTotalServiceChargeVAT, SumSubTotalAmount, SumSubTotalDiscount, SumSubTotalSale, SumSubTotalVatable, SumSubTotalVAT, SumSubPayment, objCnn))

        dblTotalPayOtherCash = 0
        ' add the total row
        strHTML = strHTML.Append("<tr><td height=""10px"" colspan=""" & ColSpan.ToString & """></td></tr>")
        strHTML = strHTML.Append("<tr bgColor=""#ebebeb"">")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">Grand Total</td>")

        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalCustomer, "##,##0") & "</td>")
        For i = 0 To ColumnData.Rows.Count - 1
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SumSaleGroup(i), "##,##0.00") & "</td>")

        Next
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalServiceCharge, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalAmount, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalDiscount, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalSale, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(GrandSubTotalVatable, "##,##0.00") & "</td>")
        ' GrandSubTotal is the figure the payments are compared with: the net sale in "V" mode, or
        ' net sale plus VAT in "E" mode.
        GrandSubTotal = dblTotalSale
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalVAT, "##,##0.00") & "</td>")
        If DisplayVATType = "E" Then
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalSale + dblTotalVAT, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(((dblTotalSale + dblTotalVAT) / dblTotalCustomer), "##,##0.00") & "</td>")
            GrandSubTotal = dblTotalSale + dblTotalVAT
        Else
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalSale / dblTotalCustomer, "##,##0.00") & "</td>")
        End If

        ' Writes the grand payment cells in PayTypeList order and also sums pay types whose IsSale
        ' is not 1 into dblTotalPayOtherCash. Each branch below writes the same cell: the total,
        ' followed by a slash and the prepaid discount when that discount is positive.
        For i = 0 To PayTypeList.Rows.Count - 1
            If PayTypeList.Rows(i)("IsSale") = 1 Then
                strClass = "smallText"
            Else
                strClass = "smallText"
                dblTotalPayOtherCash = dblTotalPayOtherCash + SumSubPayTypeData(i)
            End If

            GrandSumSubPayTypeDiscount = GrandSumSubPayTypeDiscount + SumSubPayTypeDiscount(i)
            If SumSubPayTypeDiscount(i) > 0 Then
                ColorStrPrepaid = "/" & Format(SumSubPayTypeDiscount(i), "##,##0.00")
            Else
                ColorStrPrepaid = ""
            End If
            If PayTypeList.Rows(i)("PayTypeID") = 7 Or (PayTypeList.Rows(i)("PayTypeID") >= 10 And PayTypeList.Rows(i)("IsSale") = 1 And PayTypeList.Rows(i)("IsOtherReceipt") = 0) Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 2 Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 5 Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 3 Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            ElseIf PayTypeList.Rows(i)("PayTypeID") = 9 Then
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")

            Else
                strHTML = strHTML.Append("<td align=""right"" class=""" & strClass & """>" & Format(SumSubPayTypeData(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            End If

        Next
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalPayment, "##,##0.00") & "</td>")
        ' Shows the difference between all payments and GrandSubTotal, or a dash when they match.
        If GrandSubTotal <> dblTotalPayment Then
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalPayment - GrandSubTotal, "##,##0.00") & "</td>")
        Else
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
        End If

        If bIsPrepaid = True Then
            ' Shows total payments net of every pay type's prepaid discount.
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalPayment - GrandSumSubPayTypeDiscount, "##,##0.00") & "</td>")
        End If

        If bIsOtherReceipt = True Then
            If dblTotalPayOtherCash > 0 Then
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalPayOtherCash, "##,##0.00") & "</td>")
            Else
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
            End If

            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(dblTotalPayment - dblTotalPayOtherCash, "##,##0.00") & "</td>")
        End If
        strHTML = strHTML.Append("</tr>")

        Return strHTML.ToString
    End Function
    '=================Sub Summary=========================================================================================
    Public Function GenSubSaleReportByGroup(ByVal HavePrepaidDiscount As Boolean, ByVal DisplayVATType As String, ByVal ColumnData As DataTable, ByVal PayTypeList As DataTable, ByVal SumSubSaleGroup() As Double, ByVal SumSubPayment() As Double, ByVal SumSubPaymentDiscount() As Double, ByVal SubTotalCustomer As Double, ByVal SubTotalServiceCharge As Double, ByVal SubTotalServiceChargeVAT As Double, ByVal SubTotalAmount As Double, ByVal SubTotalDiscount As Double, ByVal SubTotalSale As Double, ByVal SubTotalVatable As Double, ByVal SubTotalVAT As Double, ByVal SubPayment As Double, ByVal objCnn As MySqlConnection) As String
        ' GenSubSaleReportByGroup writes one "Sub Total" row from the section totals gathered by
        ' GenSaleReportByGroup. The arrays must be indexed like ColumnData and PayTypeList so the
        ' cells line up with the detail rows. Unlike the grand total row, it shows zero group and
        ' payment totals as dashes.
        Dim i As Integer
        Dim strHTML As New StringBuilder("")
        Dim ColorStrPrepaid As String
        Dim SubGrandTotal As Double
        Dim SubTotalPrepaidDiscount As Double = 0

        strHTML = strHTML.Append("<tr bgColor=""#ebebeb"">")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">Sub Total</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalCustomer, "##,##0") & "</td>")
        For i = 0 To ColumnData.Rows.Count - 1
            If SumSubSaleGroup(i) <> 0 Then
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SumSubSaleGroup(i), "##,##0.00") & "</td>")
            Else
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
            End If
        Next
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalServiceCharge, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalAmount, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalDiscount, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalSale, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalVatable, "##,##0.00") & "</td>")
        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalVAT, "##,##0.00") & "</td>")

        ' Mode "E" adds net sale plus VAT before the per-customer average, matching the extra cell
        ' in the detail rows; that sum is also the figure the payments are compared with.
        If DisplayVATType = "E" Then
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubTotalSale + SubTotalVAT, "##,##0.00") & "</td>")
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(((SubTotalSale + SubTotalVAT) / SubTotalCustomer), "##,##0.00") & "</td>")
            SubGrandTotal = SubTotalSale + SubTotalVAT
        Else
            SubGrandTotal = SubTotalSale
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format((SubTotalSale) / SubTotalCustomer, "##,##0.00") & "</td>")
        End If

        For i = 0 To PayTypeList.Rows.Count - 1
            If SumSubPaymentDiscount(i) > 0 Then
                ColorStrPrepaid = "/" & Format(SumSubPaymentDiscount(i), "##,##0.00")
            Else
                ColorStrPrepaid = ""
            End If
            ' Prepaid discounts of all pay types are summed for the net column at the end of the
            ' row.
            SubTotalPrepaidDiscount = SubTotalPrepaidDiscount + SumSubPaymentDiscount(i)
            ' A pay type with no payment in this section shows a dash.
            If SumSubPayment(i) = 0 Then
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
            Else
                strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SumSubPayment(i), "##,##0.00") & ColorStrPrepaid & "</td>")
            End If
        Next

        strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment, "##,##0.00") & "</td>")
        ' The difference is payments minus the section's grand total: 215 paid against 211.40
        ' shows 3.60.
        If SubGrandTotal <> SubPayment Then
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment - SubGrandTotal, "##,##0.00") & "</td>")
        Else
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">-</td>")
        End If
        If HavePrepaidDiscount = True Then
            strHTML = strHTML.Append("<td align=""right"" class=""smallText"">" & Format(SubPayment - SubTotalPrepaidDiscount, "##,##0.00") & "</td>")
        End If


        strHTML = strHTML.Append("</tr>")

        ' The function returns its result by assigning it to its own name.
        GenSubSaleReportByGroup = strHTML.ToString
    End Function
    '=========================================================================================================
    Public Function GetSalePayType(ByVal ShopID As String, ByVal StartDate As String, ByVal EndDate As String, ByVal objCnn As MySqlConnection) As DataTable
        Dim PayTypeList As DataTable
        Dim ConditionStr As String = ""
        Dim strSQL As String
        ' Unless shop and both dates are given, the condition AND 0=1 matches nothing and an empty
        ' table is returned. ShopID is placed inside IN as text, so a comma list such as "1,2"
        ' covers several shops. The dates are spliced in unquoted, as in SaleReportByGroup.
        If ShopID <> "" And StartDate <> "" And EndDate <> "" Then
            ConditionStr = " AND (SaleDate >= " & StartDate & " and SaleDate < " & EndDate & ") AND ShopID IN (" & ShopID & ")"
        Else
            ConditionStr = " AND 0=1"
        End If
        ' Returns one row per pay type used by finished (status 2), receipted transactions in the
        ' range, with its name, prepaid discount percentage and IsVAT, IsSale and IsOtherReceipt
        ' flags. count(*) is the number of payment lines, and ordering by PayTypeID fixes the
        ' payment column order.
        strSQL = "select count(*),PayTypeID,c.PayType AS PayTypeName,c.PrepaidDiscountPercent,c.IsVAT,c.IsSale,c.IsOtherReceipt from OrderTransaction a, PayDetail b, PayType c where a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID AND b.PayTypeID=c.TypeID AND TransactionStatusID=2 AND ReceiptID>0 " & ConditionStr & " group by PayTypeID,c.PayType,c.IsVAT,c.IsSale,c.IsOtherReceipt order by PayTypeID"
        PayTypeList = objDB.List(strSQL, objCnn)
        GetSalePayType = PayTypeList

    End Function

End Class
