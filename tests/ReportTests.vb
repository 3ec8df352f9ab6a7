' The reports on database pos (db/setup.sh), on a month of bills that each test inserts anew.
' All tests share the database, so they stay in this one class, which xunit runs one at a time.
Public Class ReportTests
    Implements IDisposable

    Private Shared ReadOnly connection As String = If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=pos;User=pos;Password=pos;")
    ''' <summary>
    ''' Each test gets its own instance, so cnn is opened by the constructor and closed by Dispose
    ''' for every test.
    ''' </summary>
    Private ReadOnly cnn As New OdbcConnection(connection)
    Private ReadOnly reports As New stReports

    Public Sub New()
        cnn.Open()
        ' Every table the reports read is emptied first, so each test starts from the same fixture
        ' rows below.
        For Each table In {"OrderTransaction", "OrderDetail", "OrderDiscountDetail", "Products", "ProductDept", "ProductGroup", "ProductNewGroupMapping", "ProductNewGroup", "TableNo", "TableZone", "PayDetail", "PayType", "CreditCardType", "PayByCreditMoney", "Report_MonthlySummary_Group", "Members", "Staffs", "DocumentType"}
            Execute("DELETE FROM " & table)
        Next
        Insert("TableZone", 1, "Hall") : Insert("TableZone", 2, "Garden")
        Insert("TableNo", 1, 1) : Insert("TableNo", 2, 2)
        ' Groups 1 and 3 give one value per day, and groups 2 and 4 give running totals; the zone
        ' list "1,2" covers both zones and "2" covers only Garden.
        Insert("Report_MonthlySummary_Group", 1, "All zones", "1,2", "All") : Insert("Report_MonthlySummary_Group", 2, "All zones to date", "1,2", "All")
        Insert("Report_MonthlySummary_Group", 3, "Garden", "2", "Garden") : Insert("Report_MonthlySummary_Group", 4, "Garden to date", "2", "Garden")
        Insert("ProductNewGroup", 1, "F", "Food", 1, 1, 0) : Insert("ProductNewGroup", 2, "D", "Drink", 2, 1, 0)
        Insert("ProductNewGroupMapping", "PGF", 1) : Insert("ProductNewGroupMapping", "PGD", 2)
        Insert("ProductGroup", 1, "PGF") : Insert("ProductGroup", 2, "PGD")
        Insert("ProductDept", 1, 1) : Insert("ProductDept", 2, 2)
        Insert("Products", 1, 1) : Insert("Products", 2, 2)
        ' Pay type 5 is credit money: bills 2 and 5 use it, and PayByCreditMoney pays it back.
        Insert("PayType", 1, "Cash") : Insert("PayType", 2, "Card") : Insert("PayType", 5, "Credit money")
        Insert("CreditCardType", 1, "Visa")
        ' The headers RC and CM come back as DocumentTypeHeader and CMDocumentTypeHeader.
        Insert("DocumentType", 8, 1, 1, 1, "RC") : Insert("DocumentType", 10, 1, 1, 1, "CM")
        Insert("Staffs", 1, "Ann", "Lee") : Insert("Members", 1, "Bob", "Ray")
        ' bill: id, shop, day, table, product, price, member; its payments: type, amount, paid by
        Bill(1, 1, #11/2/2026#, 1, 1, 1200D, 0, {1, 1183D, ""})
        ' Bill 1 pays 1183 of 1200, which leaves the 17 shown as MISCALCU; bill 2 at table 2
        ' (Garden) splits 41.5 in cash and 58.5 in credit money to member 1.
        Bill(2, 1, #11/5/2026#, 2, 2, 100D, 1, {1, 41.5D, ""}, {5, 58.5D, "Bob Ray"})
        ' Shop 2, so a report for shop 1 drops it: Food is 1200 there against 1500 for shop 0.
        Bill(3, 2, #11/5/2026#, 1, 1, 300D, 0, {1, 300D, ""})
        ' Dated on the end day of the November window, so it shows only in the yearly report's
        ' December column.
        Bill(4, 1, #12/1/2026#, 1, 1, 50D, 0, {1, 50D, ""})
        ' Its credit money is paid by "Ada Cole", which sorts before "Bob Ray", so bill 5 is
        ' listed before bill 2 in the received list.
        Bill(5, 1, #11/10/2026#, 1, 2, 20D, 0, {5, 20D, "Ada Cole"})
        ' credit money paid back: receipt, bill, pay type, card type, amount, day
        Insert("PayByCreditMoney", 1, 1, 2026, 11, 1, 2, 1, 1, 0, 58.5D, #11/20/2026#, 2, 1, 0, 10)
        ' The two pay-backs are 58.5 for bill 2 on the 20th and 20 for bill 5 on the 25th; only
        ' the second has pay type 2, so filtering on type 2 leaves bill 5.
        Insert("PayByCreditMoney", 1, 2, 2026, 11, 1, 5, 1, 2, 1, 20D, #11/25/2026#, 2, 1, 0, 10)
    End Sub

    ''' <summary>
    ''' Each payment is {type, amount, paid by}, and its PayDetail id is id * 10 + type, so bill 2
    ''' gets ids 21 and 25.
    ''' </summary>
    Private Sub Bill(ByVal id As Integer, ByVal shop As Integer, ByVal day As Date, ByVal table As Integer, ByVal product As Integer, ByVal price As Decimal, ByVal member As Integer, ByVal ParamArray payments()() As Object)
        Insert("OrderTransaction", id, 1, shop, day, table, 2, 8, id, day.Year, day.Month, 0D, 0D, 0D, 0D, member, 0, 1)
        Insert("OrderDetail", id, id, 1, product, 0)
        Insert("OrderDiscountDetail", id, id, 1, price)
        For Each payment In payments
            Insert("PayDetail", id * 10 + payment(0), id, 1, payment(0), payment(1), 0, payment(2), payment(1))
        Next
    End Sub

    ''' <summary>
    ''' Values bind by position, so they must follow the table's column order: Insert("TableZone",
    ''' 1, "Hall") runs INSERT INTO TableZone VALUES (?,?).
    ''' </summary>
    Private Sub Insert(ByVal table As String, ByVal ParamArray values() As Object)
        Execute("INSERT INTO " & table & " VALUES (" & String.Join(",", Enumerable.Repeat("?", values.Length)) & ")", values)
    End Sub

    Private Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cmd As New OdbcCommand(sql, cnn)
            For Each value In values
                ' ODBC binds ? markers in order and ignores parameter names, hence the empty name.
                cmd.Parameters.AddWithValue("", value)
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Reports on 2026, where month 0 gives the year; header receives the column titles through
    ''' ByRef.
    ''' </summary>
    Private Function Monthly(ByVal month As Integer, ByVal shop As Integer, Optional ByRef header As DataTable = Nothing) As DataTable
        Return reports.MonthlySummaryReport(header, 1, shop, month, 2026, 1, cnn)
    End Function

    Private Shared Function Row(ByVal table As DataTable, ByVal groupID As Integer, ByVal name As String) As DataRow
        ' Single throws when no row or more than one row matches, so a duplicated report row also
        ' fails the test.
        Return table.Select("GroupID=" & groupID & " AND ColumnName='" & name & "'").Single()
    End Function

    Private Shared Function Cells(ByVal row As DataRow, ByVal ParamArray columns() As String) As String()
        Return columns.Select(Function(c) row(c).ToString()).ToArray()
    End Function

    Private Function CreditMoney(ByVal view As Integer, ByVal shop As Integer, ByVal payType As Integer, ByVal zones As String) As DataTable
        Return reports.CreditMoneyReport(view, "'2026-11-01'", "'2026-12-01'", shop, payType, 1, "", zones, cnn)
    End Function

    ' Runs onOther on a second connection while onThis runs on cnn, as two users at once; returns {this, other}.
    ' LongRunning gives the other its own thread: on the test host's busy pool it would start too late to overlap.
    Private Function AtOnce(ByVal onOther As Func(Of OdbcConnection, DataTable), ByVal onThis As Func(Of DataTable)) As DataTable()
        ' The second report gets a connection of its own, so it never shares cnn with onThis.
        Using other As New OdbcConnection(connection)
            other.Open()
            Dim running = Task.Factory.StartNew(Function() onOther(other), TaskCreationOptions.LongRunning)
            ' onThis runs on the calling thread while the task runs; Result waits for the task
            ' before Using closes the other connection.
            Return {onThis(), running.Result}
        End Using
    End Function

    <Fact>
    Public Sub MonthlySummaryShowsDaysToDateAndTotals()
        Dim header As DataTable = Nothing
        Dim report = Monthly(11, 0, header)
        Assert.Equal({"Date", "1-Nov", "30-Nov", "Total Month"}, Cells(header.Rows(0), "ColumnName", "Day_1", "Day_30", "TotalMonth"))
        ' Day cells carry thousands separators and two decimals while TotalMonth is raw: Day_5 is
        ' bill 3's 300, because bill 2 on that day sells Drink.
        Assert.Equal({"1,200.00", "300.00", "1500.0000"}, Cells(Row(report, 1, "Food"), "Day_2", "Day_5", "TotalMonth"))
        Assert.Equal({"1,200.00", "1,500.00", "0.00", "1500.0000"}, Cells(Row(report, 2, "Food"), "Day_4", "Day_10", "Day_11", "TotalMonth"))
        ' A shortfall prints in parentheses: 1200 − 1183 = 17.
        Assert.Equal({"(17.00)", "-17.0000"}, Cells(Row(report, 1, "MISCALCU"), "Day_2", "TotalMonth"))
        Dim creditMoney = Row(report, 1, "Credit money")
        Assert.EndsWith(">58.50", creditMoney("Day_5").ToString())
        ' The day's link spans from that day to the next.
        Assert.Contains("StartDate='2026-11-05'&EndDate='2026-11-06'", creditMoney("Day_5").ToString())
        ' 58.5 + 20 = 78.5, both bills' credit money.
        Assert.Equal("78.5000", creditMoney("TotalMonth").ToString())
        Assert.Equal({"58.50", "20.00", "78.5000"}, Cells(Row(report, 1, "TOT. RETRUN PAY"), "Day_20", "Day_25", "TotalMonth"))
    End Sub

    <Fact>
    Public Sub MonthlySummaryKeepsToShopAndZones()
        Assert.Equal({"1,200.00", "0.00", "1200.0000"}, Cells(Row(Monthly(11, 1), 1, "Food"), "Day_2", "Day_5", "TotalMonth"))
        Dim report = Monthly(11, 0)
        ' Garden holds only bill 2, which sells 100 of Drink, so Food is 0.
        Assert.Equal({"0.0000", "100.0000"}, {Row(report, 3, "Food")("TotalMonth").ToString(), Row(report, 3, "Drink")("TotalMonth").ToString()})
        ' a second staff at the same time, on a connection of its own, gets a report of its own
        Dim both = AtOnce(Function(other) New stReports().MonthlySummaryReport(Nothing, 1, 1, 11, 2026, 2, other), Function() Monthly(11, 0))
        ' Both reports come back at once, and neither takes the other's shop: 1500 for shop 0 and
        ' 1200 for shop 1.
        Assert.Equal("1500.0000", Row(both(0), 1, "Food")("TotalMonth").ToString())
        Assert.Equal("1200.0000", Row(both(1), 1, "Food")("TotalMonth").ToString())
        ' a day whose only bill sells no product of the group type: no sales row to join
        Bill(6, 2, #11/12/2026#, 2, 3, 10D, 0, {1, 10D, ""})
        report = Monthly(11, 0)
        Assert.Equal({"10.00", "10.00"}, {Row(report, 3, "G. Total")("Day_12").ToString(), Row(report, 3, "MISCALCU")("Day_12").ToString()})
    End Sub

    <Fact>
    Public Sub YearlySummaryHasAColumnPerMonth()
        Dim header As DataTable = Nothing
        Dim report = Monthly(0, 0, header)
        Assert.Equal({"Month", "Jan-2026", "Dec-2026", "Total Year"}, Cells(header.Rows(0), "ColumnName", "Day_1", "Day_12", "TotalMonth"))
        ' Day_n is month n: November holds 1500 and December holds bill 4's 50.
        Assert.Equal({"1,500.00", "50.00", "1550.0000"}, Cells(Row(report, 1, "Food"), "Day_11", "Day_12", "TotalMonth"))
        Assert.Equal("1,550.00", Row(report, 2, "Food")("Day_12").ToString())
    End Sub

    <Fact>
    Public Sub CreditMoneyReceivedOrdersByPaidByName()
        Dim received = CreditMoney(0, 0, -1, "")
        ' Sorted by paid-by name, so "Ada Cole" (bill 5) comes before "Bob Ray" (bill 2).
        Assert.Equal({5, 2}, received.AsEnumerable().Select(Function(r) CInt(r("TransactionID"))))
        ' Row 1 is bill 2: the staff comes from Staffs 1 and the member name from Members 1.
        Assert.Equal({"58.5000", "Ann Lee", "Bob", "CM", "RC"}, Cells(received.Rows(1), "ThisPeriodPaid", "PaidStaffName", "MemberFirstName", "CMDocumentTypeHeader", "DocumentTypeHeader"))
        Assert.Equal(5, CInt(CreditMoney(0, 0, 2, "").Rows.Cast(Of DataRow).Single()("TransactionID")))
        ' a second user at the same time, on a connection of its own
        For Each list In AtOnce(Function(other) New stReports().CreditMoneyReport(0, "'2026-11-01'", "'2026-12-01'", 0, -1, 1, "", "", other), Function() CreditMoney(0, 0, -1, ""))
            ' Each concurrent user gets the same two amounts in the same order.
            Assert.Equal({"20.0000", "58.5000"}, list.AsEnumerable().Select(Function(r) r("ThisPeriodPaid").ToString()))
        Next
    End Sub

    <Fact>
    Public Sub BillsOfThePeriodListEachPayment()
        Dim bills = CreditMoney(1, 0, -1, "")
        ' One row per payment of the bills in the window, with bill 4 left out; the strings are
        ' sorted because row order is not asserted.
        Assert.Equal({"1:1183.0000", "2:41.5000", "2:58.5000", "3:300.0000", "5:20.0000"}, bills.AsEnumerable().Select(Function(r) r("ReceiptID") & ":" & r("ThisPeriodPaid")).OrderBy(Function(s) s))
        Assert.Equal("Garden", bills.Select("ReceiptID=2")(0)("ZoneName").ToString())
        ' Shop 1 covers bills 1, 2 (two payments) and 5, which makes 4 rows.
        Assert.Equal(4, CreditMoney(1, 1, -1, "").Rows.Count)
        ' Pay type 5 keeps bill 2's credit money and bill 5.
        Assert.Equal(2, CreditMoney(1, 0, 5, "").Rows.Count)
        ' Zone 2 keeps only bill 2's two payments.
        Assert.Equal(2, CreditMoney(1, 0, -1, "2").Rows.Count)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cnn.Close()
    End Sub
End Class
