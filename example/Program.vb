' dotnet run --project example -- MONTH YEAR [SHOPID]   (MONTH 0 gives the year)
Module Program
    Sub Main(ByVal args As String())
        Dim selMonth As Integer = CInt(args(0))
        Dim selYear As Integer = CInt(args(1))
        ' SHOPID defaults to 0 when not given; in the tests, shop 0 sums the bills of every shop.
        Dim shopID As Integer = If(args.Length > 2, CInt(args(2)), 0)
        Dim connection As String = If(Environment.GetEnvironmentVariable("POS_ODBC"), "Driver={MariaDB Unicode};Server=localhost;Database=pos;User=pos;Password=pos;")
        Dim reports As New stReports
        Dim dates As New MyDateTime
        ' The period runs from its first day up to, but not including, the first day after it:
        ' month 11 of 2026 gives '2026-11-01' to '2026-12-01', and month 0 gives the whole year.
        Dim first As New Date(selYear, If(selMonth = 0, 1, selMonth), 1)
        Dim last As Date = If(selMonth = 0, first.AddYears(1), first.AddMonths(1))
        Dim dateFrom As String = dates.FormatDate(first.Day, first.Month, first.Year)
        Dim dateTo As String = dates.FormatDate(last.Day, last.Month, last.Year)

        Using cnn As New OdbcConnection(connection)
            cnn.Open()
            Dim header As DataTable = Nothing
            ' The call fills header with the column titles, so the titles print before the rows.
            Dim summary As DataTable = reports.MonthlySummaryReport(header, 1, shopID, selMonth, selYear, 1, cnn)
            PrintRows(header)
            PrintRows(summary)
            Console.WriteLine()
            ' Pay type -1 and an empty zone list leave those filters off, as the tests show.
            PrintRows(reports.CreditMoneyReport(0, dateFrom, dateTo, shopID, -1, 1, "", "", cnn))
            Console.WriteLine()
            PrintRows(reports.CreditMoneyReport(1, dateFrom, dateTo, shopID, -1, 1, "", "", cnn))
        End Using
    End Sub

    Sub PrintRows(ByVal table As DataTable)
        For Each row As DataRow In table.Rows
            Console.WriteLine(String.Join(vbTab, row.ItemArray))
        Next
    End Sub
End Module
