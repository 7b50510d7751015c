' Serves a real-time sales summary as an HTML table fragment written straight into the response,
' for requests that carry action=GenarateGridViewOnLoad. Page_Load opens a MySQL connection, loads
' number-format settings into formatObject and builds InvC from its culture string. It then
' fetches the summary list through ClsSaleReports.SummarySaleReportRealTime and passes it to
' GenarateGridView. GenarateGridView reads only the first list element: its SummarySaleColumn(0)
' supplies the header captions and its SummarySaleData rows supply the body. formatObject and InvC
' must be set first, because every numeric cell is formatted with them.
Imports POSMySQL
Imports MySql.Data
Imports MySql.Data.MySqlClient
Imports System.Data
Imports POSReportClass
Imports System.Text
Imports System.Math
Imports System.Globalization


Public Class PromiseData_SaleReportRealTimeData

    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Database helper for the page; it supplies the connection and is passed along to the report
    ''' query.
    ''' </summary>
    Dim objDB As POSMySQL.POSControl.CDBUtil = New POSMySQL.POSControl.CDBUtil
    ''' <summary>
    ''' Overwritten in Page_Load by the connection from EstablishConnection before any use.
    ''' </summary>
    Dim objCnn As New MySqlConnection
    Dim xUtilsFunc As New POSMySQL.POSControl.UtilityFunction
    Dim formatObject As New POSMySQL.POSControl.FormatClass
    ''' <summary>
    ''' Culture used for every numeric ToString in GenarateGridView; it stays Nothing until
    ''' Page_Load builds it from formatObject.CultureString.
    ''' </summary>
    Dim InvC As System.Globalization.CultureInfo

    ''' <summary>
    ''' The connection is opened before the Try, so the Finally closes it whether the format setup,
    ''' the query or the rendering throws.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        objCnn = objDB.EstablishConnection 'Connect DB
        Try
            ' Fills formatObject, including CultureString and CurrencyFormat, over the open
            ' connection; it must run before InvC is created and before any cell is formatted.
            xUtilsFunc.FormatParam(formatObject, 1, objCnn)
            InvC = New System.Globalization.CultureInfo(formatObject.CultureString)

            Dim _SummarySaleRealTime_Data As List(Of SummarySaleRealTime_Data)
            Dim action As String = Request.Params("action")
            ' Only the GenarateGridViewOnLoad action produces output; a missing or different
            ' action value makes this handler write nothing.
            Select Case action
                Case "GenarateGridViewOnLoad"
                    _SummarySaleRealTime_Data = ClsSaleReports.SummarySaleReportRealTime(objDB, objCnn)
                    GenarateGridView(_SummarySaleRealTime_Data)
            End Select
        Finally
            objCnn.Close()
        End Try


    End Sub

    ''' <summary>
    ''' Expects objData to hold at least one element, because every reference goes through
    ''' objData(0); an empty list throws at the first header cell. The whole table is concatenated
    ''' into one string and written once at the end.
    ''' </summary>
    Public Sub GenarateGridView(ByVal objData As List(Of SummarySaleRealTime_Data))
        Dim Display_report_form As String = ""
        Dim Row_style As String = ""

        '*********** CreateDtReport   *************
        Display_report_form &= " <table cellspacing="" 0""  cellpadding="" 4""  border="" 1""  style="" border-color:#000666;border-width:1px;border-style:None;border-collapse:collapse;width:100%;"" >"
        Display_report_form &= " <thead>"
        Display_report_form &= " <tr>"
        Display_report_form &= " <tr class="" smallTdHeader""  style="" text-align: center; background-color: #507093; color: #fff;"" >"
        Display_report_form &= " <td>#</td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).ProductLevelName & " </td>"
        ' Day columns run from SevenDay down to OneDay and appear only when their number is at
        ' most NoOfColumnForDisplaySaleDay; a value of 3 shows ThreeDay, TwoDay and OneDay, and 0
        ' shows none. The body rows use the same tests, so header and cells stay aligned.
        If objData(0).NoOfColumnForDisplaySaleDay >= 7 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).SevenDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 6 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).SixDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 5 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).FiveDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 4 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).FourDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 3 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).ThreeDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 2 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).TwoDay & " </td>"
        End If
        If objData(0).NoOfColumnForDisplaySaleDay >= 1 Then
            Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).OneDay & " </td>"
        End If
        ' The nine columns from LastTime to PercentPerMonth are always present, whatever the
        ' day-column count.
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).LastTime & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).CurrentDay & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).CurrentMonth & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).OneMonth & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).TwoMonth & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).AveragePerMonth & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).TargetSale & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).DiffTargetSale & " </td>"
        Display_report_form &= " <td>" & objData(0).SummarySaleColumn(0).PercentPerMonth & " </td>"
        Display_report_form &= " </tr>"
        Display_report_form &= " </thead>"
        Display_report_form &= " <tbody>"

        ' The last entry of SummarySaleData is drawn apart from the others: grey background, no
        ' running number, and its label spanning the number and name columns. With four entries,
        ' rows 1. to 3. are numbered and the fourth is the grey one.
        For j As Integer = 0 To objData(0).SummarySaleData.Count - 1
            If j = objData(0).SummarySaleData.Count - 1 Then
                Row_style = " #EBEBEB"
            Else
                Row_style = " #fff"
            End If

            Display_report_form &= " <tr class="" smallText""  style="" background-color:" & Row_style & " ;"" >"
            If j = objData(0).SummarySaleData.Count - 1 Then
                Display_report_form &= " <td colspan="" 2""  style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).ProductLevelName & " </td>"
            Else
                Display_report_form &= " <td style=""  text-align:center;"" >" & (j + 1) & " .</td>"
                Display_report_form &= " <td style=""  text-align:left;"" >" & objData(0).SummarySaleData(j).ProductLevelName & " </td>"
            End If
            ' Each amount is formatted with formatObject.CurrencyFormat under InvC, so grouping
            ' and decimal separators follow the configured culture.
            If objData(0).NoOfColumnForDisplaySaleDay >= 7 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).SevenDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 6 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).SixDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 5 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).FiveDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 4 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).FourDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 3 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).ThreeDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 2 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).TwoDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            If objData(0).NoOfColumnForDisplaySaleDay >= 1 Then
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).OneDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            ' LastTime is written as it is, without the currency format; it and the two
            ' current-period cells share the light-blue background.
            Display_report_form &= " <td style=""  text-align:right;background-color:#CCFFFF;"" >" & objData(0).SummarySaleData(j).LastTime & " </td>"
            Display_report_form &= " <td style=""  text-align:right;background-color:#CCFFFF;"" >" & objData(0).SummarySaleData(j).CurrentDay.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Display_report_form &= " <td style=""  text-align:right;background-color:#CCFFFF;"" >" & objData(0).SummarySaleData(j).CurrentMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).OneMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).TwoMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).AveragePerMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).TargetSale.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            ' DisplayForm decides how the target difference shows. With 0, a negative difference
            ' is printed as its absolute value on green, so -1500 appears as 1500 in the chosen
            ' format. With 1, it keeps its sign on red. Non-negative values are printed plainly in
            ' both forms.
            Select Case objData(0).DisplayForm
                Case 0
                    If objData(0).SummarySaleData(j).DiffTargetSale < 0 Then
                        Display_report_form &= " <td style=""  text-align:right;background-color:#04B404;color:#fff;"" >" & Abs(objData(0).SummarySaleData(j).DiffTargetSale).ToString(formatObject.CurrencyFormat, InvC) & " </td>"
                    Else
                        Display_report_form &= " <td style=""  text-align:right;"" >" & Abs(objData(0).SummarySaleData(j).DiffTargetSale).ToString(formatObject.CurrencyFormat, InvC) & " </td>"
                    End If
                Case 1
                    If objData(0).SummarySaleData(j).DiffTargetSale < 0 Then
                        Display_report_form &= " <td style=""  text-align:right;background-color:#ff0000;color:#fff;"" >" & objData(0).SummarySaleData(j).DiffTargetSale.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
                    Else
                        Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).DiffTargetSale.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
                    End If
            End Select
            ' Positive percentages get an explicit white background; zero and negative ones take
            ' the row colour set above.
            If objData(0).SummarySaleData(j).PercentPerMonth > 0 Then
                Display_report_form &= " <td style=""  text-align:right;background-color:#FFF;"" >" & objData(0).SummarySaleData(j).PercentPerMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            Else
                Display_report_form &= " <td style=""  text-align:right;"" >" & objData(0).SummarySaleData(j).PercentPerMonth.ToString(formatObject.CurrencyFormat, InvC) & " </td>"
            End If
            Display_report_form &= " </tr>"
        Next
        Display_report_form &= " </tbody>"
        Display_report_form &= " </table>"
        ' The fragment goes straight into the response, so the caller receives the table markup as
        ' the output of this request.
        Response.Write(Display_report_form)
    End Sub
End Class
