Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Data
Imports System.Globalization

Namespace POSReportClass

    ''' <summary>The header captions of the real-time sale summary, one per column.</summary>
    Public Class SummarySaleColumn_Data
        Public ProductLevelName, SevenDay, SixDay, FiveDay, FourDay, ThreeDay, TwoDay, OneDay, LastTime, CurrentDay,
            CurrentMonth, OneMonth, TwoMonth, AveragePerMonth, TargetSale, DiffTargetSale, PercentPerMonth As String
    End Class

    ''' <summary>One row of the real-time sale summary: a product level, or the closing Total row.</summary>
    Public Class SummarySaleRow_Data
        Public ProductLevelName As String
        ''' <summary>
        ''' Starts empty, so the first HH:mm time of a sale today always sorts after it and is
        ''' taken. A row with no sale today keeps it empty.
        ''' </summary>
        Public LastTime As String = ""
        ''' <summary>
        ''' Amounts start at zero and are only added to, so a column with no matching sale stays 0.
        ''' </summary>
        Public SevenDay, SixDay, FiveDay, FourDay, ThreeDay, TwoDay, OneDay, CurrentDay, CurrentMonth, OneMonth, TwoMonth,
            AveragePerMonth, TargetSale, DiffTargetSale, PercentPerMonth As Decimal
    End Class

    Public Class SummarySaleRealTime_Data
        ''' <summary>
        ''' Copied from ReportSetting. SummarySaleReportRealTime fills all seven day fields whatever
        ''' this holds.
        ''' </summary>
        Public NoOfColumnForDisplaySaleDay As Integer
        Public DisplayForm As Integer
        Public SummarySaleColumn As New List(Of SummarySaleColumn_Data)
        Public SummarySaleData As New List(Of SummarySaleRow_Data)
    End Class

    Public Class ClsSaleReports

        ''' <summary>
        ''' Sales of each product level, in id order, then a Total row, as of now: the last seven days,
        ''' today, this month, the two months before it and the monthly target.
        ''' </summary>
        Public Shared Function SummarySaleReportRealTime(ByVal objDB As CDBUtil, ByVal objCnn As MySqlConnection) As List(Of SummarySaleRealTime_Data)
            ' Read once, so the day and month buckets and the upper bound of the sale query all
            ' use the same moment.
            Dim dtNow As DateTime = DateTime.Now
            Dim dtToday As Date = dtNow.Date
            Dim dtMonth As New Date(dtToday.Year, dtToday.Month, 1)
            ' Captions use the invariant culture, so the slash stays a slash. With today the 10th,
            ' DayCaption(7) gives the 3rd of the month.
            Dim DayCaption = Function(days As Integer) dtToday.AddDays(-days).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
            Dim MonthCaption = Function(months As Integer) dtMonth.AddMonths(-months).ToString("MM/yyyy", CultureInfo.InvariantCulture)
            Dim objReport As New SummarySaleRealTime_Data

            ' Only the first ReportSetting row is read. An empty table makes Rows(0) throw.
            Dim drSetting As DataRow = objDB.List("SELECT NoOfColumnForDisplaySaleDay, DisplayForm FROM ReportSetting", objCnn).Rows(0)
            objReport.NoOfColumnForDisplaySaleDay = drSetting("NoOfColumnForDisplaySaleDay")
            objReport.DisplayForm = drSetting("DisplayForm")
            objReport.SummarySaleColumn.Add(New SummarySaleColumn_Data With {.ProductLevelName = "Product Level",
                .SevenDay = DayCaption(7), .SixDay = DayCaption(6), .FiveDay = DayCaption(5), .FourDay = DayCaption(4),
                .ThreeDay = DayCaption(3), .TwoDay = DayCaption(2), .OneDay = DayCaption(1), .LastTime = "Last Time",
                .CurrentDay = "Today", .CurrentMonth = MonthCaption(0), .OneMonth = MonthCaption(1), .TwoMonth = MonthCaption(2),
                .AveragePerMonth = "Average / Month", .TargetSale = "Target", .DiffTargetSale = "Diff. Target", .PercentPerMonth = "% / Month"})

            ' Maps each level id to its row so that sale rows can be routed to it. A repeated
            ' ProductLevelID makes Add throw.
            Dim objLevels As New Dictionary(Of Integer, SummarySaleRow_Data)
            Dim objTotal As New SummarySaleRow_Data With {.ProductLevelName = "Total"}
            For Each drLevel As DataRow In objDB.List("SELECT ProductLevelID, ProductLevelName, TargetSale FROM ProductLevel ORDER BY ProductLevelID", objCnn).Rows
                Dim objLevel As New SummarySaleRow_Data With {.ProductLevelName = drLevel("ProductLevelName"), .TargetSale = drLevel("TargetSale")}
                objLevels.Add(drLevel("ProductLevelID"), objLevel)
                objReport.SummarySaleData.Add(objLevel)
                ' The Total target is the sum of every level's target; for example, 1000, 0 and
                ' 500 give 1500.
                objTotal.TargetSale += objLevel.TargetSale
            Next

            ' One row per level and day, from the first day of the month two months back up to now.
            For Each drSale As DataRow In objDB.List("SELECT ProductLevelID, DATE(SaleDateTime) AS SaleDate, SUM(Amount) AS Amount, MAX(SaleDateTime) AS LastSale " &
                    "FROM Sale WHERE SaleDateTime >= @FromDate AND SaleDateTime <= @ToDate GROUP BY ProductLevelID, DATE(SaleDateTime)", objCnn,
                    New MySqlParameter("@FromDate", dtMonth.AddMonths(-2)), New MySqlParameter("@ToDate", dtNow)).Rows
                Dim dtSaleDate As Date = drSale("SaleDate")
                Dim decAmount As Decimal = drSale("Amount")
                ' Each sale amount goes into both its level's row and Total. A sale whose level id
                ' is not in ProductLevel makes the dictionary lookup throw.
                For Each objRow In {objLevels(drSale("ProductLevelID")), objTotal}
                    ' SaleDate carries no time, so the difference is in whole days: 0 is today and
                    ' 1 to 7 are the day columns. Older days match no case but still count below
                    ' for their month.
                    Select Case (dtToday - dtSaleDate).Days
                        Case 0
                            objRow.CurrentDay += decAmount
                            Dim strLastTime As String = CDate(drSale("LastSale")).ToString("HH:mm", CultureInfo.InvariantCulture)
                            ' HH:mm is zero-padded 24-hour time, so comparing the strings orders
                            ' them as times: 14:05 beats 09:30, and any time beats the empty
                            ' start.
                            If strLastTime > objRow.LastTime Then objRow.LastTime = strLastTime
                        Case 1 : objRow.OneDay += decAmount
                        Case 2 : objRow.TwoDay += decAmount
                        Case 3 : objRow.ThreeDay += decAmount
                        Case 4 : objRow.FourDay += decAmount
                        Case 5 : objRow.FiveDay += decAmount
                        Case 6 : objRow.SixDay += decAmount
                        Case 7 : objRow.SevenDay += decAmount
                    End Select
                    ' The query starts at the first of the month two months back, so the Else
                    ' branch gets exactly that month. Sales from this month's 1st go to
                    ' CurrentMonth, the month before to OneMonth, and the one before that to
                    ' TwoMonth.
                    If dtSaleDate >= dtMonth Then
                        objRow.CurrentMonth += decAmount
                    ElseIf dtSaleDate >= dtMonth.AddMonths(-1) Then
                        objRow.OneMonth += decAmount
                    Else
                        objRow.TwoMonth += decAmount
                    End If
                Next
            Next

            objReport.SummarySaleData.Add(objTotal)
            For Each objRow In objReport.SummarySaleData
                ' Averages the two finished months only; OneMonth 100 and TwoMonth 1000 give 550.
                objRow.AveragePerMonth = (objRow.OneMonth + objRow.TwoMonth) / 2
                ' DisplayForm 0: what is still to sell; 1: how far the month is past the target.
                objRow.DiffTargetSale = If(objReport.DisplayForm = 0, objRow.TargetSale - objRow.CurrentMonth, objRow.CurrentMonth - objRow.TargetSale)
                ' Left at 0 when the target is 0. Otherwise it is the current month as a percent
                ' of the target: 15 of 1000 gives 1.5.
                If objRow.TargetSale <> 0 Then objRow.PercentPerMonth = objRow.CurrentMonth * 100 / objRow.TargetSale
            Next
            Return New List(Of SummarySaleRealTime_Data) From {objReport}
        End Function
    End Class

End Namespace
