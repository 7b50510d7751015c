Imports System.Globalization
Imports System.Net
Imports System.Text.RegularExpressions
Imports MySql.Data.MySqlClient
Imports Xunit

''' <summary>Requests the page as run.sh serves it, on rows each test puts into the database.</summary>
Public Class SaleReportRealTimeDataTests
    Const ConnectionString As String = "Server=localhost;Database=pos;User ID=pos;Password=pos;SslMode=None"
    Const PageUrl As String = "http://127.0.0.1:8080/SaleReportRealTimeData.aspx"
    ' Two times of today that are already past, in order.
    ReadOnly EarlyToday As Date = Date.Today.AddTicks((Date.Now - Date.Today).Ticks \ 3)
    ''' <summary>
    ''' Two thirds of the time since midnight, where EarlyToday is one third. At noon they are 08:00
    ''' and 04:00, both before now, so the report's upper bound keeps them.
    ''' </summary>
    ReadOnly LateToday As Date = Date.Today.AddTicks((Date.Now - Date.Today).Ticks * 2 \ 3)

    ''' <summary>
    ''' Empties Sale and ProductLevel and sets the day-column count and DisplayForm, so each test
    ''' starts from its own data.
    ''' </summary>
    Private Sub Reset(ByVal noOfColumns As Integer, ByVal displayForm As Integer)
        Execute("DELETE FROM Sale; DELETE FROM ProductLevel; UPDATE ReportSetting SET NoOfColumnForDisplaySaleDay = @Columns, DisplayForm = @Form",
                New MySqlParameter("@Columns", noOfColumns), New MySqlParameter("@Form", displayForm))
    End Sub

    ''' <summary>Adds a product level and its sales, given as pairs of time and amount.</summary>
    Private Sub AddLevel(ByVal id As Integer, ByVal name As String, ByVal target As Decimal, ByVal ParamArray sales() As Object)
        ' Values are positional, so ProductLevel's columns must be id, name and target, in that
        ' order.
        Execute("INSERT INTO ProductLevel VALUES (@ID, @Name, @Target)", New MySqlParameter("@ID", id), New MySqlParameter("@Name", name), New MySqlParameter("@Target", target))
        ' sales holds time and amount pairs; an odd count makes sales(i + 1) throw.
        For i As Integer = 0 To sales.Length - 1 Step 2
            Execute("INSERT INTO Sale (ProductLevelID, SaleDateTime, Amount) VALUES (@ID, @When, @Amount)",
                    New MySqlParameter("@ID", id), New MySqlParameter("@When", sales(i)), New MySqlParameter("@Amount", sales(i + 1)))
        Next
    End Sub

    Private Sub Execute(ByVal sql As String, ByVal ParamArray parameters() As MySqlParameter)
        MySqlHelper.ExecuteNonQuery(ConnectionString, sql, parameters)
    End Sub

    ''' <summary>
    ''' Each row of the report table, header first, as its cell texts joined by "|". A cell drawn in
    ''' white on a colour gets that colour after its text, as in "7.00 #04B404".
    ''' </summary>
    Private Function Report() As String()
        ' Asks the page for the action under which it writes the report table.
        Dim html As String = New WebClient().DownloadString(PageUrl & "?action=GenarateGridViewOnLoad")
        ' Without Singleline, the dot does not match a newline, so a row is found only when it
        ' opens and closes on one line. Only cells with no tag inside count, and the lookahead
        ' keeps a colour only when ;color:#fff follows it.
        Return Regex.Matches(html, "<tr.*?</tr>").Cast(Of Match).Select(Function(row) String.Join("|",
            Regex.Matches(row.Value, "<td([^>]*)>([^<]*)</td>").Cast(Of Match).Select(
                Function(cell) (cell.Groups(2).Value & Regex.Match(cell.Groups(1).Value, "#\w+(?=;color:#fff)").Value).Trim()))).ToArray()
    End Function

    Private Function Amount(ByVal value As Decimal) As String
        ' Uses the invariant culture with grouping, so 1000 becomes 1,000.00 on any machine.
        Return value.ToString("#,##0.00", CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub WritesTheSummaryOfTodaysSales()
        ' Uses one day column and DisplayForm 0. Drinks has 10.5 + 4.5 = 15 against 1000, leaving
        ' 985 and 1.50 %. Total has 22 of 1500, leaving 1,478, and 22 * 100 / 1500 = 1.466…, shown
        ' as 1.47.
        Reset(1, 0)
        AddLevel(1, "Drinks", 1000, EarlyToday, 10.5, LateToday, 4.5)
        ' Food's target is zero, so its percent stays 0.00 and its gap 0 - 7 is expected as 7.00
        ' in green.
        AddLevel(2, "Food", 0, EarlyToday, 7)
        AddLevel(3, "Other", 500)
        Dim time As String = LateToday.ToString("HH:mm")
        Assert.Equal({
            "#|Product Level|" & Date.Today.AddDays(-1).ToString("dd\/MM\/yyyy") & "|Last Time|Today|" & Date.Today.ToString("MM\/yyyy") & "|" &
                Date.Today.AddMonths(-1).ToString("MM\/yyyy") & "|" & Date.Today.AddMonths(-2).ToString("MM\/yyyy") & "|Average / Month|Target|Diff. Target|% / Month",
            "1 .|Drinks|0.00|" & time & "|15.00|15.00|0.00|0.00|0.00|1,000.00|985.00|1.50",
            "2 .|Food|0.00|" & EarlyToday.ToString("HH:mm") & "|7.00|7.00|0.00|0.00|0.00|0.00|7.00 #04B404|0.00",
            "3 .|Other|0.00||0.00|0.00|0.00|0.00|0.00|500.00|500.00|0.00",
            "Total|0.00|" & time & "|22.00|22.00|0.00|0.00|0.00|1,500.00|1,478.00|1.47"}, Report())
    End Sub

    <Fact>
    Public Sub ShowsAsManyDayColumnsAsTheSettingSays()
        Reset(3, 0)
        ' Sales are one to four days back with three columns, so the header shows days 3, 2 and 1,
        ' oldest first. The four-day sale lands in no day column.
        AddLevel(1, "Drinks", 0, Date.Today.AddDays(-1), 1, Date.Today.AddDays(-2), 2, Date.Today.AddDays(-3), 3, Date.Today.AddDays(-4), 4)
        Dim rows As String() = Report()
        Assert.StartsWith("#|Product Level|" & Date.Today.AddDays(-3).ToString("dd\/MM\/yyyy") & "|" & Date.Today.AddDays(-2).ToString("dd\/MM\/yyyy") & "|" &
                          Date.Today.AddDays(-1).ToString("dd\/MM\/yyyy") & "|Last Time|", rows(0))
        Assert.StartsWith("1 .|Drinks|3.00|2.00|1.00||0.00|", rows(1))
    End Sub

    <Fact>
    Public Sub SumsSalesIntoDayAndMonthColumnsAndTheTotal()
        Reset(7, 0)
        Dim monthStart As New Date(Date.Today.Year, Date.Today.Month, 1)
        ' Sales before two months back and after now are left out.
        AddLevel(1, "Drinks", 0, EarlyToday, 0.5, Date.Today.AddDays(-1), 1, Date.Today.AddDays(-7), 7, Date.Today.AddDays(-8), 8,
                 monthStart.AddMonths(-1), 100, monthStart.AddMonths(-2), 1000, monthStart.AddMonths(-2).AddSeconds(-1), 5000, Date.Now.AddMinutes(10), 9000)
        AddLevel(2, "Food", 0, LateToday, 2, monthStart.AddMonths(-2), 2000)
        Dim current As Decimal = 0.5D, previous As Decimal = 100
        ' Days 1, 7 and 8 back fall in this month or the last, depending on today's date. Eight
        ' days back never reaches two months back.
        For Each days As Integer In {1, 7, 8}
            If Date.Today.AddDays(-days).Month = Date.Today.Month Then current += days Else previous += days
        Next
        Dim rows As String() = Report()
        Assert.Equal("1 .|Drinks|7.00|0.00|0.00|0.00|0.00|0.00|1.00|" & EarlyToday.ToString("HH:mm") & "|0.50|" & Amount(current) & "|" & Amount(previous) &
                     "|1,000.00|" & Amount((previous + 1000) / 2) & "|0.00|" & Amount(current) & " #04B404|0.00", rows(1))
        ' rows(3) is Total, after the header, Drinks and Food. Its Last Time is Food's later sale,
        ' and its TwoMonth is 1000 + 2000 = 3000.
        Assert.Equal("Total|7.00|0.00|0.00|0.00|0.00|0.00|1.00|" & LateToday.ToString("HH:mm") & "|2.50|" & Amount(current + 2) & "|" & Amount(previous) &
                     "|3,000.00|" & Amount((previous + 3000) / 2) & "|0.00|" & Amount(current + 2) & " #04B404|0.00", rows(3))
    End Sub

    <Fact>
    Public Sub DisplayFormSetsTheSignAndColourOfTheGap()
        ' These are the endings (gap and percent) of the Ahead, Short and Total rows, with targets
        ' 100, 100 and 200 and sales 150, 30 and 180. Form 0 shows 100 - 150 as 50.00 in green.
        ' Form 1 shows 30 - 100 as -70.00 in red. Total's percent is 90.
        Dim expected = {({"|50.00 #04B404|150.00", "|70.00|30.00", "|20.00|90.00"}), ({"|50.00|150.00", "|-70.00 #ff0000|30.00", "|-20.00 #ff0000|90.00"})}
        For form As Integer = 0 To 1
            Reset(1, form)
            AddLevel(1, "Ahead", 100, EarlyToday, 150)
            AddLevel(2, "Short", 100, EarlyToday, 30)
            Dim rows As String() = Report()
            For i As Integer = 0 To 2
                Assert.EndsWith(expected(form)(i), rows(i + 1))
            Next
        Next
    End Sub

    <Fact>
    Public Sub ClosesItsConnectionAfterEachRequest()
        Reset(7, 0)
        ' One request is made before the baseline, so connections opened on first use are already
        ' counted.
        Report()
        Dim before As Object = Connections()
        For i As Integer = 1 To 10
            Report()
            Call New WebClient().DownloadString(PageUrl)
        Next
        ' Equal counts after twenty more requests mean that none of them left a pos connection
        ' open.
        Assert.Equal(before, Connections())
    End Sub

    Private Function Connections() As Object
        Return MySqlHelper.ExecuteScalar(ConnectionString, "SELECT COUNT(*) FROM information_schema.PROCESSLIST WHERE USER = 'pos'")
    End Function

    <Fact>
    Public Sub WritesNothingWithoutAnAction()
        Reset(7, 0)
        AddLevel(1, "Drinks", 100, EarlyToday, 10)
        ' With no action in the query, the page is expected to write an empty body.
        Assert.Equal("", New WebClient().DownloadString(PageUrl))
    End Sub
End Class
