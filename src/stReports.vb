Imports System.Data.Odbc
Imports POSMySQL.POSControl
Imports POSMySQL.GlobalFunctions

''' <summary>
''' Builds report data for a POS database over ODBC. The tables are assembled in the database with
''' SQL work tables, and the finished rows come back as DataTables. MonthlySummaryReport produces a
''' grid with one column per day, or per month in year mode. CreditMoneyReport lists credit-money
''' payments.
''' </summary>
Public Class stReports
    ''' <summary>
    ''' Every SQL statement in this class goes through objDB. sqlExecute runs the statement for its
    ''' effect, and List returns the rows as a DataTable.
    ''' </summary>
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Only FormatDate is used from this object. Its result is spliced into SQL text as it stands,
    ''' both in date range filters and in link parameters.
    ''' </summary>
    Dim DateTimeUtil As New MyDateTime
    Dim FormatDocNumber As New FormatText
    Dim getInfo As New CCategory

    ''' <summary>
    ''' Fills per-staff work tables from orders, payments and credit-money payments. It then creates
    ''' a wide result table with one Day_N text column per day, or per month when SelMonth is 0. One
    ''' block of rows is written for each report group, and TotalMonth is updated. The result is
    ''' read back and every work table is dropped. Groups with GroupID 1, 3 and 5 get daily amounts.
    ''' The group that follows each of them gets running totals, which are built during the earlier
    ''' group's iteration. TableColumnName receives the caption row.
    ''' </summary>
    Public Function MonthlySummaryReport(ByRef TableColumnName As DataTable, ByVal ProductNewGroupType As Integer, ByVal ShopID As Integer, ByVal SelMonth As Integer, ByVal SelYear As Integer, ByVal StaffID As Integer, ByVal objCnn As OdbcConnection) As DataTable
        Dim ColumnValue, DayColumns, strColumnNameDef As String
        Dim TotalAmount, SubTotalAmount As Double
        Dim intDay, intGroup, intNewGroup, intReturnRow, intPayType, intPaymentRow As Integer
        Dim DayFilter, SaleFilterStr As String
        Dim strScript As String = ""
        Dim dtGroups, dtData, dtNewGroups, dtPayTypes As DataTable
        Dim DayRows() As DataRow
        Dim dtMaxDay As DataTable
        Dim arrMonth() As String
        Dim ValuePaymentToDate, PaymentRowsToDate, ValueCCMoneyToDate, PaymentRows, ValuePayment, FilterStr As String
        Dim TotalPayment, TotalCCMoney, TotalPayTypeAmount As Double
        Dim DayPayment, DayCCMoney, CurrentDayPayment, CurrentDayCCMoney, DayVAT, DayServiceCharge, CurrentDayVAT, CurrentDayServiceCharge As Double
        Dim DayMiscalcu, CurrentDayMiscalcu, DayTotalPayment, TotalDayCCMoney As Double
        Dim DayPayTypeAmount As Double
        Dim strColumns, TableName, strLinkStartDate, strLinkEndDate, StrMonthly As String
        Dim MonthEndDate, EndDate As Date
        Dim DateTo As String
        Dim NewGroupDayValue As String
        Dim ValueTotalPay, ValueTotalReturnPay, ValueTotalPayToDate, ValueTotalReturnPayToDate, ValueCCMoney, ValueReturn, ValueReturnToDate As String
        Dim ValueMiscalcu, ValueService, ValueVAT, ValueGrandTotal As String
        Dim ValueMiscalcuToDate, ValueServiceToDate, ValueVATToDate, ValueGrandTotalToDate As String
        Dim intMonth, intYear, NextMonth, NextYear As Integer
        Dim DateFrom, SelectColumn, GroupColumn, CMSelectColumn, CMGroupColumn As String
        Dim intMaxTransactionDay, intNumDayOfMonth As Integer
        ' a Day_ cell read as the number it shows: no thousands separators, (x) negative, a link cell after its last '>'
        Const DayNumber As String = "REPLACE(REPLACE(REPLACE(SUBSTRING_INDEX(Day_{0},'>',-1),',',''),'(','-'),')','')"

        ' FilterStr is not initialised here. The & operator treats Nothing as an empty string, so
        ' the later concatenations still start from "" when no shop filter applies.
        SaleFilterStr = ""

        ' In year mode the loops below treat each "day" as a month number, so there are 12
        ' columns. Otherwise DaysInMonth gives 28 to 31 and throws for a month outside 1..12. For
        ' example, SelMonth 2 in a leap year gives 29 columns.
        If SelMonth = 0 Then
            intNumDayOfMonth = 12
        Else
            intNumDayOfMonth = Date.DaysInMonth(SelYear, SelMonth)
        End If

        ' These values set a half-open range [DateFrom, DateTo). SelMonth 4 runs from the 1st of
        ' month 4 up to the 1st of month 5 in the same year. SelMonth 12 rolls over to the 1st of
        ' January of SelYear+1. SelMonth 0 covers 1 January of SelYear up to 1 January of the next
        ' year.
        If (SelMonth = 12) Then
            intMonth = SelMonth
            NextMonth = 1
            intYear = SelYear
            NextYear = SelYear + 1
        ElseIf (SelMonth = 0) Then
            intMonth = 1
            NextMonth = 1
            intYear = SelYear
            NextYear = SelYear + 1
        Else
            intMonth = SelMonth
            NextMonth = SelMonth + 1
            intYear = SelYear
            NextYear = SelYear
        End If

        DateFrom = DateTimeUtil.FormatDate(1, intMonth, intYear)
        DateTo = DateTimeUtil.FormatDate(1, NextMonth, NextYear)


        ' A ShopID of 0 or less applies no shop filter. SaleFilterStr filters on the order
        ' transaction alias a, and FilterStr filters on the credit-money alias b, because the two
        ' queries key their tables differently.
        If (ShopID > 0) Then
            SaleFilterStr = SaleFilterStr & " AND a.ShopID=" & ShopID.ToString()
            FilterStr = FilterStr & " AND b.ShopID=" & ShopID.ToString()
        End If

        ' Both queries use >= on the start and < on the end, so the first day of the following
        ' month is excluded. If either formatted date is blank, no date filter is added at all.
        If ((Not (DateFrom = "")) And (Not (DateTo = ""))) Then
            SaleFilterStr = SaleFilterStr & " AND (a.SaleDate >= " & DateFrom & " AND a.SaleDate < " & DateTo & ")"

            FilterStr = FilterStr & " AND (b.PayDate >= " & DateFrom & " AND b.PayDate < " & DateTo & ")"
        End If

        ' In year mode, SaleDay holds the month number and SaleMonth is the constant 0. The later
        ' DataTable filters compare SaleMonth with SelMonth, which is also 0, so month 3's totals
        ' match the filter "SaleDay=3 AND SaleMonth=0". In day mode the three columns hold
        ' day-of-month, month and year.
        If (SelMonth = 0) Then
            SelectColumn = "MONTH(a.SaleDate) As SaleDay,0 As SaleMonth,YEAR(a.SaleDate)"
            GroupColumn = "MONTH(a.SaleDate),YEAR(a.SaleDate)"
            CMSelectColumn = "MONTH(b.PayDate),0,YEAR(b.PayDate)"
            CMGroupColumn = "MONTH(b.PayDate),YEAR(b.PayDate)"
        Else
            SelectColumn = "DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate)"
            GroupColumn = "DAYOFMONTH(a.SaleDate),MONTH(a.SaleDate),YEAR(a.SaleDate)"
            CMSelectColumn = "DAYOFMONTH(b.PayDate),MONTH(b.PayDate),YEAR(b.PayDate)"
            CMGroupColumn = "DAYOFMONTH(b.PayDate),MONTH(b.PayDate),YEAR(b.PayDate)"
        End If

        ' Sums sale prices per product new group, table zone and period. It only counts
        ' transactions with status 2, document type 8 and a receipt number. Order lines with
        ' ProductSetType -1 or -3 are skipped. Sales are restricted to the requested
        ' ProductNewGroupType.
        strScript = "select sum(c.saleprice) As TotalSale,IF(e.ProductNewGroupCode is NULL,'0',e.ProductNewGroupCode) As ProductNewGroupCode,IF(e.ProductNewGroupName is NULL,'Other',e.ProductNewGroupName) As ProductNewGroupName,IF(e.ProductNewGroupOrdering is NULL,9999,e.ProductNewGroupOrdering) As ProductNewGroupOrdering,tz.ZoneID,tz.ZoneName,"
        strScript = strScript & SelectColumn & " from ordertransaction a left outer join orderdetail b ON a.transactionid=b.transactionid and a.computerid=b.computerid left outer join orderdiscountdetail c ON b.orderdetailid=c.orderdetailid and b.transactionid=c.transactionid and b.computerid=c.computerid left outer join products p ON b.ProductID=p.ProductID left outer join ProductDept pd ON p.ProductDeptID=pd.ProductDeptID left outer join ProductGroup pg ON pd.ProductGroupID=pg.ProductGroupID left outer join productnewgroupmapping d ON pg.ProductGroupCode=d.ProductGroupCode left outer join ProductNewGroup e ON d.ProductNewGroupID=e.ProductNewGroupID left outer join tableno t ON a.TableID=t.TableID left outer join TableZone tz ON t.ZoneID=tz.ZoneID where a.TransactionStatusID=2 AND b.ProductSetType NOT IN (-1,-3) AND a.DocType=8 AND a.ReceiptID>0 AND e.ProductNewGroupType=" & ProductNewGroupType.ToString() & SaleFilterStr & " group by e.ProductNewGroupCode,e.ProductNewGroupName,tz.ZoneID,tz.ZoneName,"
        strScript = strScript & GroupColumn

        ' Each work table name ends in StaffID, so runs for different staff use different tables.
        ' Two runs with the same StaffID drop and refill the same tables. The INSERT ... SELECT
        ' maps columns by position, so the SELECT order must match the CREATE column order.
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySale_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummarySale_" & StaffID.ToString() & " (TotalSale decimal(18,4), ProductNewGroupCode varchar(50), ProductNewGroupName varchar(200), ProductNewGroupOrdering int ,ZoneID int, ZoneName varchar(200), SaleDay int, SaleMonth int, SaleYear int)", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummarySale_" & StaffID.ToString() & " " & strScript, objCnn)

        ' Sums PayDetail amounts per period, zone, pay type and credit card type for the same set
        ' of transactions as the sale query. These rows feed both the per-pay-type detail rows and
        ' the daily payment totals.
        strScript = "select SUM(py.Amount) As PaidAmount,"
        strScript = strScript & SelectColumn & ",tz.ZoneID,py.PayTypeID,pt.PayType As PayTypeName,py.CreditCardType,cct.CreditCardType As CreditCardTypeName from ordertransaction a left outer join paydetail py on a.TransactionID=py.TransactionID AND a.ComputerID=py.ComputerID left outer join PayType pt ON py.PayTypeID=pt.TypeID left outer join CreditCardType cct ON py.CreditCardType=cct.CCTypeID left outer join tableno t ON a.TableID=t.TableID left outer join TableZone tz ON t.ZoneID=tz.ZoneID where a.TransactionStatusID=2 AND a.DocType=8 AND a.ReceiptID>0 " & SaleFilterStr & " group by "
        strScript = strScript & GroupColumn
        strScript = strScript & ",tz.ZoneID,py.PayTypeID,pt.PayType,py.CreditCardType,cct.CreditCardType"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryPayment_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummaryPayment_" & StaffID.ToString() & " (TotalPayment decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int, PayTypeID int, PayTypeName varchar(100), CCTypeID int, CCTypeName varchar(100))", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummaryPayment_" & StaffID.ToString() & " " & strScript, objCnn)


        ' Credit-money payments are bucketed by their own PayDate instead of the sale date, and
        ' they are filtered by FilterStr. Only records with CreditMoneyStatusID 2 and a receipt
        ' number count. A missing card type is stored as 0.
        strScript = "select SUM(PayAmount) As PaidAmount,"
        strScript = strScript & CMSelectColumn & ",tz.ZoneID,b.PayTypeID,pt.PayType As PayTypeName,IF(cct.CCTypeID is NULL,0,cct.CCTypeID) As CCTypeID,cct.CreditCardType As CreditCardTypeName from paybycreditmoney b left outer join ordertransaction a ON b.TransactionID=a.TransactionID AND b.ComputerID=a.ComputerID left outer join PayType pt ON b.PayTypeID=pt.TypeID left outer join CreditCardType cct ON b.CreditCardType=cct.CCTypeID left outer join tableno t ON a.TableID=t.TableID left outer join TableZone tz ON t.ZoneID=tz.ZoneID where b.CreditMoneyStatusID=2 AND b.ReceiptID>0 " & FilterStr & " group by " & CMGroupColumn
        strScript = strScript & ",tz.ZoneID,b.PayTypeID,pt.PayType,cct.CCTypeID,cct.CreditCardType"

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryCCMoney_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummaryCCMoney_" & StaffID.ToString() & " (TotalPayment decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int, PayTypeID int, PayTypeName varchar(100), CCTypeID int, CCTypeName varchar(100))", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummaryCCMoney_" & StaffID.ToString() & " " & strScript, objCnn)

        ' vat column
        strScript = "select SUM(ServiceCharge) As ServiceCharge,SUM(a.TransactionVAT) As TotalVAT,SUM(a.TransactionExcludeVAT),SUM(a.ServiceChargeVAT),"
        ' Totals service charge, VAT, excluded VAT and service-charge VAT per period and zone.
        ' This table drives the MISCALCU, SERV. CH, VAT and G. Total rows below.
        strScript = strScript & SelectColumn & ",tz.ZoneID from ordertransaction a left outer join TableNo t ON a.TableID=t.TableID left outer join TableZone tz ON t.ZoneID=tz.ZoneID  where a.TransactionStatusID=2 AND a.DocType=8 AND a.ReceiptID>0 " & SaleFilterStr & " group by "
        strScript = strScript & GroupColumn & ",tz.ZoneID"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySCVAT_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummarySCVAT_" & StaffID.ToString() & " (ServiceCharge decimal(18,4), TotalVAT decimal(18,4),TransactionExcludeVAT decimal(18,4),ServiceChargeVAT decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int)", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummarySCVAT_" & StaffID.ToString() & " " & strScript, objCnn)


        ' Rolls the sale table up to one total per period and zone across all product groups. It
        ' is joined later with the service-charge/VAT table to compute the difference amount.
        strScript = "select sum(TotalSale),SaleDay,SaleMonth,SaleYear,ZoneID from DummyMonthlySummarySale_" & StaffID.ToString() & " group by SaleDay,SaleMonth,SaleYear,ZoneID"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySaleDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummarySaleDay_" & StaffID.ToString() & " (TotalSale decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int)", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummarySaleDay_" & StaffID.ToString() & " " & strScript, objCnn)

        ' Rolls payments up to one total per period and zone across pay types. This feeds both the
        ' difference amount and the TOT. PAY row.
        strScript = "select sum(TotalPayment),SaleDay,SaleMonth,SaleYear,ZoneID from DummyMonthlySummaryPayment_" & StaffID.ToString() & " group by SaleDay,SaleMonth,SaleYear,ZoneID"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryPaymentDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummaryPaymentDay_" & StaffID.ToString() & " (TotalPayment decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int)", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummaryPaymentDay_" & StaffID.ToString() & " " & strScript, objCnn)

        ' Rolls credit-money payments up to one total per period and zone. This feeds the return
        ' total row.
        strScript = "select sum(TotalPayment),SaleDay,SaleMonth,SaleYear,ZoneID from DummyMonthlySummaryCCMoney_" & StaffID.ToString() & " group by SaleDay,SaleMonth,SaleYear,ZoneID"
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryCCMoneyDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("create table  DummyMonthlySummaryCCMoneyDay_" & StaffID.ToString() & " (TotalPayment decimal(18,4), SaleDay int, SaleMonth int, SaleYear int, ZoneID int)", objCnn)
        objDB.sqlExecute("insert into  DummyMonthlySummaryCCMoneyDay_" & StaffID.ToString() & " " & strScript, objCnn)

        ColumnValue = ""
        ' Abbreviations for column captions, indexed by month minus 1.
        ReDim arrMonth(11)
        arrMonth(0) = "Jan"
        arrMonth(1) = "Feb"
        arrMonth(2) = "Mar"
        arrMonth(3) = "Apr"
        arrMonth(4) = "May"
        arrMonth(5) = "Jun"
        arrMonth(6) = "Jul"
        arrMonth(7) = "Aug"
        arrMonth(8) = "Sep"
        arrMonth(9) = "Oct"
        arrMonth(10) = "Nov"
        arrMonth(11) = "Dec"

        ' intMaxTransactionDay is the last period, across all zones, that has any sale. It keeps
        ' the default 0 when there are no sales. Running totals use it below: a period after it
        ' with no data shows 0.00 instead of carrying the total forward.
        dtMaxDay = objDB.List("select MAX(SaleDay) As MaxID from DummyMonthlySummarySaleDay_" & StaffID.ToString(), objCnn)
        If Not IsDBNull(dtMaxDay.Rows(0).Item("MaxID")) Then intMaxTransactionDay = CInt(dtMaxDay.Rows(0).Item("MaxID"))

        ' The result table name carries month, year and staff ID. The matching _Def table holds a
        ' single caption row whose columns mirror the result table but are all text.
        TableName = "DummyMonthlySummary_" & SelMonth.ToString() & "_" & SelYear.ToString() & "_" & StaffID.ToString()
        strColumns = "CREATE TABLE " & TableName & _
                    " (ID int NOT NULL AUTO_INCREMENT UNIQUE,ColumnName varchar(255)"
        strColumnNameDef = "CREATE TABLE " & TableName & "_Def " & _
                            "(ID varchar(255),ColumnName varchar(255)"

        ' Builds three parallel lists: the column definitions, the caption for each column, and
        ' StrMonthly. StrMonthly is a SQL expression that adds every Day_ cell as a number. With
        ' three days it reads DayNumber(1)+DayNumber(2)+DayNumber(3).
        For intDay = 1 To intNumDayOfMonth
            strColumns = strColumns & ",Day_" & intDay.ToString() & " varchar(255) NOT NULL DEFAULT '0.00'"
            strColumnNameDef = strColumnNameDef & ",Day_" & intDay.ToString() & " varchar(255)"
            If SelMonth = 0 Then
                ' In year mode a caption is a month abbreviation with the year. In day mode it is
                ' the day number followed by the month abbreviation, such as '5-Mar'.
                ColumnValue = ColumnValue & ",'" & arrMonth(intDay - 1) & "-" & SelYear.ToString() & "'"
            Else
                ColumnValue = ColumnValue & ",'" & intDay.ToString() & "-" & arrMonth(SelMonth - 1) & "'"
            End If
            If intDay = 1 Then
                StrMonthly = String.Format(DayNumber, intDay)
                DayColumns = "Day_" & intDay.ToString()
            Else
                StrMonthly = StrMonthly & "+" & String.Format(DayNumber, intDay)
                DayColumns = DayColumns & ",Day_" & intDay.ToString()
            End If
        Next

        ' Adds the captions for the first column, ColumnName, and the last column, TotalMonth. The
        ' order must match the column list in the caption INSERT below.
        If SelMonth = 0 Then
            ColumnValue = ",'Month'" & ColumnValue & ",'Total Year'"
        Else
            ColumnValue = ",'Date'" & ColumnValue & ",'Total Month'"
        End If
        ' Day_ cells default to the text '0.00'. Rows that insert no day values, such as group
        ' headers and section headings, still add to 0 in the TotalMonth sum.
        strColumns = strColumns & ",TotalMonth decimal(18,4),GroupID int, GroupName varchar(200),ZoneID varchar(200), ZoneName varchar(200),DataGroup varchar(20), PropertyID int, SubGroupID smallint NOT NULL Default '0') ENGINE=InnoDB"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, objCnn)
        objDB.sqlExecute(strColumns, objCnn)
        strColumnNameDef = strColumnNameDef & ",TotalMonth varchar(255),GroupID varchar(255), GroupName varchar(255),ZoneID varchar(255), ZoneName varchar(255),DataGroup varchar(255), PropertyID varchar(255), SubGroupID varchar(255)) ENGINE=InnoDB"
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName & "_Def", objCnn)
        objDB.sqlExecute(strColumnNameDef, objCnn)

        ' Writes the single caption row, with ID 'Ordering'. It is read into TableColumnName
        ' before the _Def table is dropped at the end.
        strScript = "INSERT INTO " & TableName & "_Def (ID,ColumnName," & DayColumns & ",TotalMonth,GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('Ordering'" & ColumnValue & ",'GroupID','GroupName','ZoneID','ZoneName','DataGroup','PropertyID','SubGroupID'" & ")"
        objDB.sqlExecute(strScript, objCnn)
        TableColumnName = objDB.List("select * from " & TableName & "_Def", objCnn)

        ' Groups are ordered by GroupID. The running-total groups rely on this order, since each
        ' one reuses strings built while handling the group just before it.
        dtGroups = objDB.List("select * from Report_MonthlySummary_Group order by GroupID,ZoneID", objCnn)
        dtNewGroups = objDB.List("select * from ProductNewGroup where ProductNewGroupType=" & ProductNewGroupType.ToString() & " order by ProductNewGroupOrdering", objCnn)
        ' NewGroupValue keeps one running-total value list per product new group. It is filled
        ' while handling a group with GroupID 1, 3 or 5 and inserted when the next group is
        ' processed.
        Dim NewGroupValue(dtNewGroups.Rows().Count()) As String
        For intGroup = 0 To dtGroups.Rows().Count() - 1
            ' Writes the group header row with PropertyID 1. Single quotes in names are doubled so
            ' the value stays inside its SQL literal.
            strScript = "INSERT INTO " & TableName & " (ColumnName,GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID) values ('" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "'," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','',1)"
            objDB.sqlExecute(strScript, objCnn)

            For intNewGroup = 0 To dtNewGroups.Rows().Count() - 1
                If dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5 Then
                    ' The group's ZoneID is spliced into an IN list, so it can name one zone or
                    ' several separated by commas. The sums cover all zones in the list.
                    dtData = objDB.List("select SUM(TotalSale) As TotalSale,SaleDay,SaleMonth,SaleYear from DummyMonthlySummarySale_" + StaffID.ToString() + " where  ProductNewGroupCode='" + dtNewGroups.Rows(intNewGroup).Item("ProductNewGroupCode") + "' AND ZoneID IN (" + dtGroups.Rows(intGroup).Item("ZoneID").ToString() + ") group by SaleDay,SaleMonth,SaleYear", objCnn)
                    TotalAmount = 0
                    NewGroupDayValue = ""
                    NewGroupValue(intNewGroup) = ""
                    For intDay = 1 To intNumDayOfMonth
                        DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString()
                        ' DataTable.Select returns an empty array when nothing matches, and
                        ' GetUpperBound(0) is then -1. The query groups by day, so at most one row
                        ' matches and row 0 holds the day's total.
                        DayRows = dtData.Select(DayFilter)
                        If DayRows.GetUpperBound(0) >= 0 Then
                            SubTotalAmount = DayRows(0).Item("TotalSale")
                            TotalAmount = TotalAmount + DayRows(0).Item("TotalSale")
                        Else
                            SubTotalAmount = 0
                            ' This is the running-total rule. A day with no data carries the total
                            ' forward, unless it comes after intMaxTransactionDay, in which case
                            ' it resets to 0. With sales of 100 on day 1 and 50 on day 3, and 3 as
                            ' the last day, the running cells are 100.00, 100.00, 150.00, 0.00 and
                            ' so on.
                            If intDay > intMaxTransactionDay Then
                                TotalAmount = 0
                            End If
                        End If
                        ' Negatives are formatted in parentheses with thousands separators, so
                        ' -1234.5 becomes (1,234.50). DayNumber undoes this when totals are
                        ' computed in SQL.
                        NewGroupDayValue = NewGroupDayValue & ",'" & Format(SubTotalAmount, "##,##0.00;(##,##0.00)") & "'"
                        NewGroupValue(intNewGroup) = NewGroupValue(intNewGroup) & ",'" & Format(TotalAmount, "##,##0.00;(##,##0.00)") & "'"
                    Next
                    ' Inserts a product row. DataGroup holds the product new group code,
                    ' PropertyID is 0, and SubGroupID is taken from ProductNewGroup.
                    strScript = "INSERT INTO " + TableName + " (ColumnName," + DayColumns + ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('" + Replace(dtNewGroups.Rows(intNewGroup).Item("ProductNewGroupName"), "'", "''") + "'" + NewGroupDayValue + "," + dtGroups.Rows(intGroup).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") + "','" + dtNewGroups.Rows(intNewGroup).Item("ProductNewGroupCode") + "',0," + dtNewGroups.Rows(intNewGroup).Item("SubGroupID").ToString() + ")"
                    objDB.sqlExecute(strScript, objCnn)
                Else
                    ' Inserts the running totals that were built while the loop was on the
                    ' preceding group.
                    strScript = "INSERT INTO " + TableName + " (ColumnName," + DayColumns + ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('" + Replace(dtNewGroups.Rows(intNewGroup).Item("ProductNewGroupName"), "'", "''") + "'" + NewGroupValue(intNewGroup) + "," + dtGroups.Rows(intGroup).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") + "','" + dtNewGroups.Rows(intNewGroup).Item("ProductNewGroupCode") + "',0," + dtNewGroups.Rows(intNewGroup).Item("SubGroupID").ToString() + ")"
                    objDB.sqlExecute(strScript, objCnn)
                End If

            Next

            If dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5 Then
                ' Starts from the service-charge/VAT table and left-joins the daily sale and
                ' payment totals by period and zone. Missing sale or payment amounts count as 0.
                ' DiffAmount is payment minus (sale + excluded VAT + service charge +
                ' service-charge VAT). For example, 110 paid against 100 + 7 + 0 + 0 gives 3.
                strScript = "select SUM(IF(b.TotalSale is NULL,0,b.TotalSale)) As TotalSale,SUM(a.TransactionExcludeVAT) As TransactionExcludeVAT,SUM(a.ServiceCharge) As ServiceCharge,SUM(a.ServiceChargeVAT) As ServiceChargeVAT,SUM(IF(b.TotalSale is NULL,0,b.TotalSale)+a.TransactionExcludeVAT+a.ServiceCharge+a.ServiceChargeVAT) As GrandTotalSale,SUM(IF(c.TotalPayment is NULL,0,c.TotalPayment)) As TotalPayment,SUM(IF(c.TotalPayment is NULL,0,c.TotalPayment)-(IF(b.TotalSale is NULL,0,b.TotalSale)+a.TransactionExcludeVAT+a.ServiceCharge+a.ServiceChargeVAT)) As DiffAmount,a.SaleDay,a.SaleMonth,a.SaleYear from DummyMonthlySummarySCVAT_" & StaffID.ToString() & " a left outer join DummyMonthlySummarySaleDay_" & StaffID.ToString() & " b ON a.SaleDay=b.SaleDay AND a.SaleMonth=b.SaleMonth AND a.SaleYear=b.SaleYear AND a.ZoneID=b.ZoneID left outer join DummyMonthlySummaryPaymentDay_" & StaffID.ToString() & " c ON a.SaleDay=c.SaleDay AND a.SaleMonth=c.SaleMonth AND a.SaleYear=c.SaleYear AND a.ZoneID=c.ZoneID where a.ZoneID IN (" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & ") group by a.SaleYear,a.SaleMonth,a.SaleDay"
                dtData = objDB.List(strScript, objCnn)

                ValueMiscalcu = ""
                ValueService = ""
                ValueVAT = ""
                ValueGrandTotal = ""
                CurrentDayMiscalcu = 0
                ValueMiscalcuToDate = ""
                CurrentDayServiceCharge = 0
                ValueServiceToDate = ""
                CurrentDayVAT = 0
                ValueVATToDate = ""
                CurrentDayPayment = 0
                ValueGrandTotalToDate = ""
                For intDay = 1 To intNumDayOfMonth
                    DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString()
                    DayRows = dtData.Select(DayFilter)
                    If DayRows.GetUpperBound(0) >= 0 Then
                        DayMiscalcu = DayRows(0).Item("DiffAmount")
                        CurrentDayMiscalcu = CurrentDayMiscalcu + DayRows(0).Item("DiffAmount")

                        DayServiceCharge = DayRows(0).Item("ServiceCharge")
                        CurrentDayServiceCharge = CurrentDayServiceCharge + DayRows(0).Item("ServiceCharge")

                        ' The VAT shown is excluded VAT plus service-charge VAT, so 7.00 and 0.70
                        ' show as 7.70.
                        DayVAT = DayRows(0).Item("TransactionExcludeVAT") + DayRows(0).Item("ServiceChargeVAT")
                        CurrentDayVAT = CurrentDayVAT + (DayRows(0).Item("TransactionExcludeVAT") + DayRows(0).Item("ServiceChargeVAT"))

                        DayPayment = DayRows(0).Item("TotalPayment")
                        CurrentDayPayment = CurrentDayPayment + DayRows(0).Item("TotalPayment")
                    Else
                        DayMiscalcu = 0
                        DayServiceCharge = 0
                        DayVAT = 0
                        DayPayment = 0
                        ' Same reset rule as the product rows. All four running totals go back to
                        ' 0 for an empty period after the last sale day.
                        If intDay > intMaxTransactionDay Then
                            CurrentDayMiscalcu = 0
                            CurrentDayServiceCharge = 0
                            CurrentDayVAT = 0
                            CurrentDayPayment = 0
                        End If
                    End If
                    ValueMiscalcu = ValueMiscalcu & ",'" & Format(DayMiscalcu, "##,##0.00;(##,##0.00)") & "'"
                    ValueMiscalcuToDate = ValueMiscalcuToDate & ",'" & Format(CurrentDayMiscalcu, "##,##0.00;(##,##0.00)") & "'"

                    ValueService = ValueService & ",'" & Format(DayServiceCharge, "##,##0.00;(##,##0.00)") & "'"
                    ValueServiceToDate = ValueServiceToDate & ",'" & Format(CurrentDayServiceCharge, "##,##0.00;(##,##0.00)") & "'"

                    ValueVAT = ValueVAT & ",'" & Format(DayVAT, "##,##0.00;(##,##0.00)") & "'"
                    ValueVATToDate = ValueVATToDate & ",'" & Format(CurrentDayVAT, "##,##0.00;(##,##0.00)") & "'"

                    ' The G. Total row shows the period's TotalPayment, not GrandTotalSale.
                    ValueGrandTotal = ValueGrandTotal & ",'" & Format(DayPayment, "##,##0.00;(##,##0.00)") & "'"
                    ValueGrandTotalToDate = ValueGrandTotalToDate & ",'" & Format(CurrentDayPayment, "##,##0.00;(##,##0.00)") & "'"

                Next

                ' Groups 1, 3 and 5 insert the daily MISCALCU, SERV. CH, VAT and G. Total rows.
                ' DataGroup is M, S, V or G. G. Total carries PropertyID 2 and SubGroupID 200, and
                ' the others carry 0 and 100.
                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('MISCALCU'"
                strScript = strScript & ValueMiscalcu & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','M',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('SERV. CH'"
                strScript = strScript & ValueService & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','S',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('VAT'"
                strScript = strScript & ValueVAT & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','V',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('G. Total'"
                strScript = strScript & ValueGrandTotal & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','G',2,200)"
                objDB.sqlExecute(strScript, objCnn)
            Else
                ' In the other groups the same four labels are inserted with the running-total
                ' lists built during the previous group. The values persist because they are only
                ' reset inside the branch above.
                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('MISCALCU'"
                strScript = strScript & ValueMiscalcuToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','M',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('SERV. CH'"
                strScript = strScript & ValueServiceToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','S',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('VAT'"
                strScript = strScript & ValueVATToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','V',0,100)"
                objDB.sqlExecute(strScript, objCnn)

                strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns
                strScript = strScript & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('G. Total'"
                strScript = strScript & ValueGrandTotalToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','G',2,200)"
                objDB.sqlExecute(strScript, objCnn)
            End If

            ' Section heading row with PropertyID 3 and no day values.
            strScript = "INSERT INTO " & TableName & " (ColumnName,GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID) values ('DETAIL'," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','',3)"
            objDB.sqlExecute(strScript, objCnn)

            ' PaymentRows is cleared for every group. PaymentRowsToDate is only cleared inside the
            ' branch below, so the following group can still insert it.
            PaymentRows = ""
            If dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5 Then
                ' Pay types come from the whole payment table, across all zones. Every daily group
                ' therefore lists the same pay types even when its zones have none. DisplayName is
                ' the card type name when there is one, and the pay type name otherwise.
                dtPayTypes = objDB.List("select count(*),PayTypeID,CCTypeID,PayTypeName,CCTypeName,IF(CCTypeName is NULL,PayTypeName,CCTypeName) As DisplayName from DummyMonthlySummaryPayment_" & StaffID.ToString() & " group by PayTypeID,CCTypeID,PayTypeName,CCTypeName order by PayTypeID,CCTypeID", objCnn)
                dtData = objDB.List("select * from DummyMonthlySummaryPayment_" & StaffID.ToString(), objCnn)
                PaymentRowsToDate = ""

                For intPayType = 0 To dtPayTypes.Rows().Count() - 1
                    ValuePayment = ""
                    TotalPayTypeAmount = 0
                    ValuePaymentToDate = ""

                    For intDay = 1 To intNumDayOfMonth
                        ' Pay type and card type are matched inside the DataTable filter. Several
                        ' rows can still match when the group's ZoneID list names more than one
                        ' zone, so the inner loop adds them.
                        DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString() & " AND ZoneID IN (" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & ") AND PayTypeID=" & dtPayTypes.Rows(intPayType).Item("PayTypeID").ToString() & " AND CCTypeID=" & dtPayTypes.Rows(intPayType).Item("CCTypeID").ToString()

                        DayRows = dtData.Select(DayFilter)
                        If DayRows.GetUpperBound(0) >= 0 Then
                            For intPaymentRow = 0 To DayRows.GetUpperBound(0)
                                If intPaymentRow = 0 Then
                                    DayPayTypeAmount = DayRows(intPaymentRow).Item("TotalPayment")
                                Else
                                    DayPayTypeAmount = DayPayTypeAmount + DayRows(intPaymentRow).Item("TotalPayment")
                                End If
                                TotalPayTypeAmount = TotalPayTypeAmount + DayRows(intPaymentRow).Item("TotalPayment")
                            Next
                        Else
                            DayPayTypeAmount = 0
                            If intDay > intMaxTransactionDay Then
                                TotalPayTypeAmount = 0
                            End If
                        End If

                        ' Cells for PayTypeID 5 become links carrying ViewOption, PayTypeID,
                        ' ShopID, ZoneID, StartDate and EndDate, the same names as
                        ' CreditMoneyReport's parameters. The formatted amount follows the tag's
                        ' last '>', which is the part DayNumber reads.
                        If (dtPayTypes.Rows(intPayType).Item("PayTypeID") = 5) Then
                            If (SelMonth = 0) Then
                                ' In year mode intDay is a month. The link covers the 1st of that
                                ' month up to the day after its last day, which is the 1st of the
                                ' next month. Month 12 therefore rolls over into January of
                                ' SelYear+1.
                                strLinkStartDate = DateTimeUtil.FormatDate(1, intDay, SelYear)
                                MonthEndDate = New Date(SelYear, intDay, Date.DaysInMonth(SelYear, intDay), 0, 0, 0)
                                MonthEndDate = DateAdd("d", 1, MonthEndDate)
                                strLinkEndDate = DateTimeUtil.FormatDate(Day(MonthEndDate), Month(MonthEndDate), Year(MonthEndDate))
                            Else
                                ' In day mode the link covers the single day, from intDay up to
                                ' the next day. DateAdd handles month and year ends.
                                strLinkStartDate = DateTimeUtil.FormatDate(intDay, SelMonth, SelYear)
                                EndDate = New Date(SelYear, SelMonth, intDay, 0, 0, 0)
                                EndDate = DateAdd("d", 1, EndDate)
                                strLinkEndDate = DateTimeUtil.FormatDate(Day(EndDate), Month(EndDate), Year(EndDate))
                            End If
                            ValuePayment = ValuePayment & ",'<a class=""linkGrayS"" href=""../Reports/report_creditmoney_zone.aspx?ViewOption=1&PayTypeID=5&ShopID=" & ShopID.ToString() & "&ZoneID=" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "&StartDate=" & Replace(strLinkStartDate, "'", "''") & "&EndDate=" & Replace(strLinkEndDate, "'", "''") & """ target=""_new"">" & Format(DayPayTypeAmount, "##,##0.00;(##,##0.00)") & "'"
                        Else
                            ValuePayment = ValuePayment & ",'" & Format(DayPayTypeAmount, "##,##0.00;(##,##0.00)") & "'"
                        End If
                        ValuePaymentToDate = ValuePaymentToDate & ",'" & Format(TotalPayTypeAmount, "##,##0.00;(##,##0.00)") & "'"
                    Next

                    ' Value tuples are joined with commas so that each list is sent as a single
                    ' multi-row INSERT.
                    If (intPayType > 0) Then
                        PaymentRows = PaymentRows & ","
                        PaymentRowsToDate = PaymentRowsToDate & ","
                    End If
                    PaymentRows += "('" + dtPayTypes.Rows(intPayType).Item("DisplayName") + "'" + ValuePayment + "," + dtGroups.Rows(intGroup).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") + "','P',0,300)"
                    ' The running-total tuples are labelled with the next group's ID, name and
                    ' zone, because they are inserted when the loop reaches that group.
                    PaymentRowsToDate += "('" + dtPayTypes.Rows(intPayType).Item("DisplayName") + "'" + ValuePaymentToDate + "," + dtGroups.Rows(intGroup + 1).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup + 1).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup + 1).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup + 1).Item("ZoneName"), "'", "''") + "','P',0,300)"
                Next

                ' With no pay types in the period the list is empty, and no payment detail rows
                ' are written.
                If PaymentRows <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values " & PaymentRows
                    objDB.sqlExecute(strScript, objCnn)
                End If
            Else

                If PaymentRowsToDate <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values " & PaymentRowsToDate
                    objDB.sqlExecute(strScript, objCnn)
                End If
            End If

            If (dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5) Then
                strScript = "select SUM(a.TotalPayment) As TotalPayment,a.SaleDay,a.SaleMonth,a.SaleYear from DummyMonthlySummaryPaymentDay_" & StaffID.ToString() & " a where a.ZoneID IN (" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & ") group by a.SaleDay,a.SaleMonth,a.SaleYear order by a.SaleYear,a.SaleMonth,a.SaleDay"
                dtData = objDB.List(strScript, objCnn)
                ValueTotalPay = ""
                ValueTotalPayToDate = ""
                TotalPayment = 0
                ' With no payment data for these zones, no TOT. PAY row is written.
                ' ValueTotalPayToDate stays empty, so the next group also writes none.
                If dtData.Rows.Count > 0 Then
                    For intDay = 1 To intNumDayOfMonth
                        DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString()
                        DayRows = dtData.Select(DayFilter)
                        If DayRows.GetUpperBound(0) >= 0 Then
                            DayTotalPayment = DayRows(0).Item("TotalPayment")
                            TotalPayment = TotalPayment + DayRows(0).Item("TotalPayment")
                        Else
                            DayTotalPayment = 0
                            If intDay > intMaxTransactionDay Then
                                TotalPayment = 0
                            End If
                        End If
                        ValueTotalPay = ValueTotalPay & ",'" & Format(DayTotalPayment, "##,##0.00;(##,##0.00)") & "'"
                        ValueTotalPayToDate = ValueTotalPayToDate & ",'" & Format(TotalPayment, "##,##0.00;(##,##0.00)") & "'"
                    Next
                    ' TOT. PAY rows use DataGroup PS, PropertyID 2 and SubGroupID 300.
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('TOT. PAY'" & ValueTotalPay & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','PS',2,300)"
                    objDB.sqlExecute(strScript, objCnn)

                End If
            Else
                If ValueTotalPayToDate <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('TOT. PAY'" & ValueTotalPayToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','PS',2,300)"
                    objDB.sqlExecute(strScript, objCnn)
                End If
            End If


            ' Heading for the credit-money section, again PropertyID 3 with no day values.
            strScript = "INSERT INTO " & TableName & " (ColumnName,GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID) values ('RETURN BILLS'," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','',3)"
            objDB.sqlExecute(strScript, objCnn)

            'Transaction Credit Money (Return)---------------------
            ValueReturn = ""
            If dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5 Then
                ' Lists credit-money pay and card types, with a missing card type coalesced to 0
                ' so that the CCTypeID filter below has a number to compare.
                dtPayTypes = objDB.List("select count(*),PayTypeID,IF(CCTypeID is NULL,0,CCTypeID) As CCTypeID,PayTypeName,CCTypeName,IF(CCTypeName is NULL,PayTypeName,CCTypeName) As DisplayName from DummyMonthlySummaryCCMoney_" & StaffID.ToString() & " group by PayTypeID,CCTypeID,PayTypeName,CCTypeName order by PayTypeID,CCTypeID", objCnn)
                dtData = objDB.List("select * from DummyMonthlySummaryCCMoney_" & StaffID.ToString(), objCnn)
                ValueReturnToDate = ""
                For intPayType = 0 To dtPayTypes.Rows().Count() - 1
                    ValueCCMoney = ""
                    TotalCCMoney = 0
                    ValueCCMoneyToDate = ""

                    For intDay = 1 To intNumDayOfMonth
                        DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString() & " AND ZoneID IN (" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & ") AND PayTypeID=" & dtPayTypes.Rows(intPayType).Item("PayTypeID").ToString() & " AND CCTypeID=" & dtPayTypes.Rows(intPayType).Item("CCTypeID").ToString()
                        DayRows = dtData.Select(DayFilter)
                        If DayRows.GetUpperBound(0) >= 0 Then
                            For intReturnRow = 0 To DayRows.GetUpperBound(0)
                                If intReturnRow = 0 Then
                                    CurrentDayCCMoney = DayRows(intReturnRow).Item("TotalPayment")
                                Else
                                    CurrentDayCCMoney = CurrentDayCCMoney + DayRows(intReturnRow).Item("TotalPayment")
                                End If
                                TotalCCMoney = TotalCCMoney + DayRows(intReturnRow).Item("TotalPayment")
                            Next
                        Else
                            CurrentDayCCMoney = 0
                            If intDay > intMaxTransactionDay Then
                                TotalCCMoney = 0
                            End If
                        End If
                        ValueCCMoney = ValueCCMoney & ",'" & Format(CurrentDayCCMoney, "##,##0.00;(##,##0.00)") & "'"
                        ValueCCMoneyToDate = ValueCCMoneyToDate & ",'" & Format(TotalCCMoney, "##,##0.00;(##,##0.00)") & "'"
                    Next

                    If (intPayType > 0) Then
                        ValueReturn = ValueReturn & ","
                        ValueReturnToDate = ValueReturnToDate & ","
                    End If
                    ' Credit-money detail rows use DataGroup CP and SubGroupID 400. The
                    ' running-total variant again takes the next group's labels.
                    ValueReturn += "('" + dtPayTypes.Rows(intPayType).Item("DisplayName") + "'" + ValueCCMoney + "," + dtGroups.Rows(intGroup).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") + "','CP',0,400)"
                    ValueReturnToDate += "('" + dtPayTypes.Rows(intPayType).Item("DisplayName") + "'" + ValueCCMoneyToDate + "," + dtGroups.Rows(intGroup + 1).Item("GroupID").ToString() + ",'" + Replace(dtGroups.Rows(intGroup + 1).Item("ReportGroupName"), "'", "''") + "','" + dtGroups.Rows(intGroup + 1).Item("ZoneID").ToString() + "','" + Replace(dtGroups.Rows(intGroup + 1).Item("ZoneName"), "'", "''") + "','CP',0,400)"
                Next

                If ValueReturn <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values " & ValueReturn
                    objDB.sqlExecute(strScript, objCnn)
                End If

            Else
                If ValueReturnToDate <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values " & ValueReturnToDate
                    objDB.sqlExecute(strScript, objCnn)
                End If

            End If

            If (dtGroups.Rows(intGroup).Item("GroupID") = 1 Or dtGroups.Rows(intGroup).Item("GroupID") = 3 Or dtGroups.Rows(intGroup).Item("GroupID") = 5) Then
                ' The rollup table is not summed across zones here. When the ZoneID list names
                ' several zones, a day can have several rows, and the inner loop adds them.
                strScript = "select a.TotalPayment,a.SaleDay,a.SaleMonth,a.SaleYear from DummyMonthlySummaryCCMoneyDay_" & StaffID.ToString() & " a where a.ZoneID IN (" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & ") order by a.SaleYear,a.SaleMonth,a.SaleDay"
                dtData = objDB.List(strScript, objCnn)
                ValueTotalReturnPay = ""
                ValueTotalReturnPayToDate = ""
                TotalDayCCMoney = 0
                If dtData.Rows.Count > 0 Then
                    For intDay = 1 To intNumDayOfMonth
                        DayFilter = "SaleDay=" & intDay.ToString() & " AND SaleMonth=" & SelMonth.ToString() & " AND SaleYear=" & SelYear.ToString()
                        DayRows = dtData.Select(DayFilter)
                        If DayRows.GetUpperBound(0) >= 0 Then
                            For intReturnRow = 0 To DayRows.GetUpperBound(0)
                                If intReturnRow = 0 Then
                                    DayCCMoney = DayRows(intReturnRow).Item("TotalPayment")
                                Else
                                    DayCCMoney = DayCCMoney + DayRows(intReturnRow).Item("TotalPayment")
                                End If
                                TotalDayCCMoney = TotalDayCCMoney + DayRows(intReturnRow).Item("TotalPayment")
                            Next
                        Else
                            DayCCMoney = 0
                            If intDay > intMaxTransactionDay Then
                                TotalDayCCMoney = 0
                            End If
                        End If
                        ValueTotalReturnPay = ValueTotalReturnPay & ",'" & Format(DayCCMoney, "##,##0.00;(##,##0.00)") & "'"
                        ValueTotalReturnPayToDate = ValueTotalReturnPayToDate & ",'" & Format(TotalDayCCMoney, "##,##0.00;(##,##0.00)") & "'"
                    Next

                    ' Return totals use DataGroup CPS, PropertyID 2 and SubGroupID 500. The row is
                    ' written only when these zones have credit-money data.
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('TOT. RETRUN PAY'" & ValueTotalReturnPay & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','CPS',2,500)"
                    objDB.sqlExecute(strScript, objCnn)
                End If
            Else
                If ValueTotalReturnPayToDate <> "" Then
                    strScript = "INSERT INTO " & TableName & " (ColumnName," & DayColumns & ",GroupID,GroupName,ZoneID,ZoneName,DataGroup,PropertyID,SubGroupID) values ('TOT. RETURN PAY'" & ValueTotalReturnPayToDate & "," & dtGroups.Rows(intGroup).Item("GroupID").ToString() & ",'" & Replace(dtGroups.Rows(intGroup).Item("ReportGroupName"), "'", "''") & "','" & dtGroups.Rows(intGroup).Item("ZoneID").ToString() & "','" & Replace(dtGroups.Rows(intGroup).Item("ZoneName"), "'", "''") & "','CPS',2,500)"
                    objDB.sqlExecute(strScript, objCnn)
                End If
            End If


        Next


        ' For the daily groups, TotalMonth is the SQL sum of every Day_ cell read as a number
        ' through DayNumber. MySQL converts the text to numbers in the addition, and '0.00' cells
        ' contribute nothing.
        objDB.sqlExecute("update " & TableName & " set TotalMonth=" & StrMonthly & " where GroupID IN (1,3,5)", objCnn)


        ' For the running-total groups, TotalMonth takes the cell of the last sale day, since that
        ' already holds the accumulated total. When there were no sales this update is skipped and
        ' those TotalMonth values stay NULL.
        If intMaxTransactionDay > 0 Then
            objDB.sqlExecute("update " & TableName & " set TotalMonth=" & String.Format(DayNumber, intMaxTransactionDay) & " where GroupID IN (2,4,6)", objCnn)
        End If

        ' The rows are read into memory before the drops below remove every work table, including
        ' the result table itself.
        dtData = objDB.List("select * from " & TableName, objCnn)

        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySale_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryPayment_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySCVAT_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummarySaleDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryPaymentDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryCCMoney_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS DummyMonthlySummaryCCMoneyDay_" & StaffID.ToString(), objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName & "_Def", objCnn)
        objDB.sqlExecute("DROP TABLE IF EXISTS " & TableName, objCnn)


        Return dtData
    End Function

    ''' <summary>
    ''' Returns credit-money lines in one of two shapes. ViewOption 0 lists PayByCreditMoney records
    ''' filtered by pay date. Any other ViewOption lists paid order transactions with their
    ''' PayDetail lines, filtered by sale date. Filters are added only for non-blank dates, a
    ''' positive ShopID, a non-blank ZoneID list and a non-negative PayTypeID.
    ''' </summary>
    Public Function CreditMoneyReport(ByVal ViewOption As Integer, ByVal DateFrom As String, ByVal DateTo As String, ByVal ShopID As Integer, ByVal PayTypeID As Integer, ByVal LangID As Integer, ByVal OrderParam As String, ByVal ZoneID As String, ByVal objCnn As OdbcConnection) As DataTable
        Dim strWhere As String = ""
        Dim sqlStr As String

        ' Dates are spliced as given into a half-open range, start inclusive and end exclusive.
        ' The column depends on the view: PayDate of the credit-money record, or SaleDate of the
        ' transaction.
        If ((Not (Trim(DateFrom) = "")) And (Not (Trim(DateTo) = ""))) Then
            If (ViewOption = 0) Then
                strWhere = strWhere & " AND c.PayDate >= " & DateFrom & " AND c.PayDate < " & DateTo
            Else
                strWhere = strWhere & " AND SaleDate >= " & DateFrom & " AND SaleDate < " & DateTo
            End If
        End If

        If (ShopID > 0) Then
            strWhere = strWhere & " AND a.ShopID=" & ShopID.ToString()
        End If

        ' ZoneID is placed inside an IN list, so it can hold one zone or several separated by
        ' commas.
        If (Trim(ZoneID) <> "") Then
            strWhere = strWhere & " AND t.ZoneID IN (" & ZoneID & ")"
        End If


        ' A negative PayTypeID adds no pay-type filter. View 0 filters the credit-money record's
        ' own type, and the other view filters the PayDetail line.
        If (PayTypeID >= 0) Then
            If (ViewOption = 0) Then
                strWhere = strWhere & " AND c.PayTypeID=" & PayTypeID.ToString()
            Else
                strWhere = strWhere & " AND b.PayTypeID=" & PayTypeID.ToString()
            End If
        End If

        ' A blank sort falls back to PaidByName. Only the view 0 query uses OrderParam, because
        ' the other view always orders by receipt year, month and number.
        If (Trim(OrderParam) = "") Then
            OrderParam = "PaidByName"
        End If

        If (ViewOption = 0) Then
            ' DummyCreditMoney holds each transaction's total credit-money payment over all dates,
            ' with no filter. It is shown as TotalPay beside ThisPeriodPaid, the sum within the
            ' filtered range. As a MySQL temporary table it is visible only on objCnn.
            sqlStr = "select a.TransactionID, a.ComputerID, sum(payamount) AS TotalPay from paybycreditmoney a group by a.TransactionID, a.ComputerID"
            objDB.sqlExecute("DROP TABLE IF EXISTS DummyCreditMoney", objCnn)
            objDB.sqlExecute("create temporary table DummyCreditMoney (TransactionID int, ComputerID int, TotalPay decimal(18,4))", objCnn)
            objDB.sqlExecute("insert into DummyCreditMoney " & sqlStr, objCnn)
            ' Requires the transaction's PayDetail type to be 5 and the order not to be deleted.
            ' Both document-type joins must match LangID. Grouping per receipt, payment detail and
            ' pay date lets ThisPeriodPaid add the credit-money amounts paid in the range.
            sqlStr = "SELECT c.ReceiptYear AS CMReceiptYear,c.ReceiptMonth AS CMReceiptMonth,c.ReceiptID AS CMReceiptID,c.CreditMoneyStatusID,CONCAT(sf1.StaffFirstName, ' ',sf1.StaffLastName) AS PaidStaffName,CONCAT(sf2.StaffFirstName,' ',sf2.StaffLastName) AS VoidStaffName,a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount AS TotalCreditMoney, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate AS InsertDate, "
            sqlStr = sqlStr & "SUM(c.PayAmount) AS ThisPeriodPaid,dt.DocumentTypeHeader AS CMDocumentTypeHeader,dt1.DocumentTypeHeader FROM PayByCreditMoney c left outer join OrderTransaction a ON c.TransactionID=a.TransactionID AND c.ComputerID=a.ComputerID left outer join DummyCreditMoney e ON c.TransactionID=e.TransactionID AND c.ComputerID=e.ComputerID left outer join PayDetail b ON c.TransactionID=b.TransactionID AND c.ComputerID=b.ComputerID left outer join Members d ON a.MemberDiscountID=d.MemberID LEFT OUTER JOIN Staffs sf1 ON c.PaidStaffID=sf1.StaffID LEFT OUTER JOIN Staffs sf2 ON c.VoidStaffID=sf2.StaffID left outer join DocumentType dt ON c.DocType=dt.DocumentTypeID AND (c.CMComputerID=dt.ComputerID OR c.ShopID=dt.ShopID) left outer join DocumentType dt1 ON a.DocType=dt1.DocumentTypeID AND (a.CloseComputerID=dt1.ComputerID OR a.ShopID=dt1.ShopID) WHERE b.PayTypeID=5 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString() & " AND dt1.LangID=" & LangID.ToString() & strWhere & " GROUP BY  a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate, e.TotalPay, b.Amount, b.PayDetailID,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,c.PayDate,c.ReceiptYear,c.ReceiptMonth,c.ReceiptID,c.CreditMoneyStatusID,sf1.StaffFirstName,sf1.StaffLastName,sf2.StaffFirstName,sf2.StaffLastName,dt.DocumentTypeHeader,dt1.DocumentTypeHeader Order By " & OrderParam
        Else
            ' Fills TotalPay, TotalCreditMoney and InsertDate with 0 so that this view's columns
            ' carry the same names as view 0. Only transactions with status 2, a receipt number
            ' and Deleted=0 are listed.
            sqlStr = "SELECT a.ComputerID,a.TransactionID,a.ReceiptYear,a.ReceiptMonth,a.ReceiptID,a.SaleDate,b.PayDetailID,b.PaidByName,b.Amount AS ThisPeriodPaid,b.Paid,a.MemberDiscountID,d.MemberFirstName,d.MemberLastName,0 As TotalPay, 0 As TotalCreditMoney, 0 As InsertDate,dt.DocumentTypeHeader,tz.ZoneName FROM OrderTransaction a LEFT OUTER JOIN PayDetail b ON a.TransactionID=b.TransactionID AND a.ComputerID=b.ComputerID "
            sqlStr = sqlStr & " left outer join DocumentType dt ON a.DocType=dt.DocumentTypeID AND (a.CloseComputerID=dt.ComputerID OR a.ShopID=dt.ShopID) LEFT OUTER JOIN Members d ON a.MemberDiscountID=d.MemberID LEFT OUTER JOIN TableNo t ON a.TableID=t.TableID LEFT OUTER JOIN TableZone tz ON t.ZoneID=tz.ZoneID WHERE a.TransactionStatusID=2 AND a.ReceiptID > 0 AND a.Deleted=0 AND dt.LangID=" & LangID.ToString() & strWhere & " Order By a.ReceiptYear,a.ReceiptMonth,a.ReceiptID"
        End If

        Return objDB.List(sqlStr, objCnn)
    End Function
End Class
