' Builds a promotion-discount report page that totals discounts by promotion price group over a
' chosen date range, optionally for a set of shops. Page_Load fills the date pickers and shop list
' on first load. GenReport decides the date range, shop, promotion and view type from the query
' string or the form controls, then passes them to GetPromotionData. That call returns a DataSet
' of named tables, which GenReport turns into an HTML table that is either shown on the page or
' written out as a download. In the date view, each figure links back to this page, with op set,
' to open a per-bill breakdown of one day and one promotion. All queries share the single
' connection opened in Page_Load and closed in Page_Unload.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports MySql.Data.MySqlClient
Imports POSMySQL.POSControl
Imports System.Text
Imports System.Globalization
Imports CLRUtility

Partial Class Reports_Report_Report_Promotions
    Inherits System.Web.UI.Page
    Dim objDB As New CDBUtil
    ''' <summary>
    ''' Replaced on every request by the connection from EstablishConnection in Page_Load, then used
    ''' by every query on the page and closed in Page_Unload.
    ''' </summary>
    Dim objCnn As New MySqlConnection()
    Dim enUSCulture As CultureInfo


    ''' <summary>
    ''' Dropdown values must be filled by ShowYear, ShowMonth and ShowDay before SelectedValue is
    ''' set. Otherwise the selection has no matching item, so this happens only on the first load
    ''' and the lists keep their items across postbacks.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            objCnn = objDB.EstablishConnection
            If Not Me.Page.IsPostBack Then
                ShopInfo()
                ShowYear()
                Rdo1_DdlYear.SelectedValue = Now.Year
                Rdo2_DdlYear.SelectedValue = Now.Year
                Rdo3s_DdlYear.SelectedValue = Now.Year
                Rdo3e_DdlYear.SelectedValue = Now.Year
                ShowMonth()
                Rdo1_DdlMonth.SelectedValue = Now.Month
                Rdo2_DdlMonth.SelectedValue = Now.Month
                Rdo3s_DdlMonth.SelectedValue = Now.Month
                Rdo3e_DdlMonth.SelectedValue = Now.Month
                ShowDay()
                Rdo1_DdlDay.SelectedValue = Now.Day
                Rdo3s_DdlDay.SelectedValue = Now.Day
                Rdo3e_DdlDay.SelectedValue = Now.Day
            End If
            ' A request carrying op comes from a drill-down link built in GenReport. It hides the
            ' condition form and renders at once, taking every filter from the query string.
            If Request.QueryString("op") IsNot Nothing Then
                tbCondition.Attributes.Add("style", "display:none;")
                GenReport(0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
    ''' <summary>
    ''' The "-- All Shop--" entry with value 0 is inserted even when no shops come back. A shop ID
    ''' of "0" is what GetPromotionData and GenReport treat as no shop filter.
    ''' </summary>
    Sub ShopInfo()
        Dim dtShop As New DataTable()
        dtShop = GetShopInfo()
        If dtShop.Rows.Count > 0 Then
            DdlProductLevel.DataValueField = "shopid"
            DdlProductLevel.DataTextField = "shopname"
            DdlProductLevel.DataSource = dtShop
            DdlProductLevel.DataBind()
        End If
        DdlProductLevel.Items.Insert(0, "-- All Shop--")
        DdlProductLevel.Items(0).Value = 0
    End Sub
    ''' <summary>
    ''' The action argument picks the output. With 0 the table is rendered into the page with links.
    ''' With 1 it is written out as a file download and the response ends. The ASP.NET query string
    ''' lookup ignores case, so "fromDate" and "fromdate" name the same key.
    ''' </summary>
    Sub GenReport(ByVal action As Integer)
        Dim dtData As DataSet
        Dim dtBill, dtColumn, promoResult, dtColumnDate, dtShop, SumPromo, dtGrandTotal As DataTable
        Dim dataRows(), dataRowCash() As DataRow
        Dim strFromDate, strData, strShop As String
        Dim dateF, dateT As Date
        Dim promotionId As Integer

        Dim strReportHeader As New StringBuilder
        dtData = New DataSet
        dtBill = New DataTable
        promoResult = New DataTable
        dtColumn = New DataTable
        dtColumnDate = New DataTable
        SumPromo = New DataTable
        dtGrandTotal = New DataTable
        dtShop = New DataTable
        promotionId = -1
        strFromDate = ""

        Dim strShopID, strTemp As String
        Dim strToDate = ""
        Dim strSaleMode As String
        strData = ""
        strShop = ""
        Dim viewReportType As Integer
        viewReportType = 0
        Dim reportHeader As String
        reportHeader = ""

        ' Date and sale-mode values from the query string are reduced to safe literals. On the
        ' form path, the sale-mode filter stays empty, so no sale-mode condition is added.
        If Request.QueryString("fromDate") IsNot Nothing And Request.QueryString("todate") IsNot Nothing Then
            strFromDate = SafeDateLiteral(Request.QueryString("fromdate"))
            strToDate = SafeDateLiteral(Request.QueryString("toDate"))
            strSaleMode = SafeIdList(Request.QueryString("SaleModeID"))
        Else
            strSaleMode = ""
            Dim MaxDayofmonth As Integer
            ' Single-day choice. The month length is the day before the first of the next month.
            ' For Feb 2024, 2024-03-01 minus one day gives 29. A picked day of 30 or 31 is then
            ' rejected and nothing is rendered.
            If Rdo1.Checked = True Then
                Dim d1 As New Date(Rdo1_DdlYear.SelectedValue, Rdo1_DdlMonth.SelectedValue(), 1)
                Dim d2 As Date = d1.AddMonths(1)
                Dim d3 As Date = d2.AddDays(-1)
                MaxDayofmonth = d3.Day

                If Rdo1_DdlDay.SelectedValue <= MaxDayofmonth Then

                    Dim d4 As New Date(Rdo1_DdlYear.SelectedValue, Rdo1_DdlMonth.SelectedValue(), Rdo1_DdlDay.SelectedValue)
                    strFromDate = Utilitys.FormatDate(d4)
                    strToDate = Utilitys.FormatDate(d4)
                Else
                    Exit Sub
                End If
            ElseIf Rdo2.Checked = True Then
                ' Whole-month choice. d1.Day is always 1, so d3 is the last day of the month. For
                ' 2024-02-01, d2 is 2024-03-01 and d3 is 2024-02-29.
                Dim d1 As New Date(Rdo2_DdlYear.SelectedValue, Rdo2_DdlMonth.SelectedValue(), 1)
                strFromDate = Utilitys.FormatDate(d1)
                Dim d2 As Date = d1.AddMonths(1)
                Dim d3 As Date = d2.AddDays(-1 * d1.Day)
                strToDate = Utilitys.FormatDate(d3)

            ElseIf Rdo3.Checked = True Then


                ' Range choice. The start and end days are each checked against their own month's
                ' length, and an impossible day on either side leaves the report unrendered.
                Dim d1 As New Date(Rdo3s_DdlYear.SelectedValue, Rdo3s_DdlMonth.SelectedValue(), 1)
                Dim d2 As Date = d1.AddMonths(1)
                Dim d5 As Date = d2.AddDays(-1)
                Dim MaxDayofmonth1 As Integer = d5.Day

                Dim d3 As New Date(Rdo3e_DdlYear.SelectedValue, Rdo3e_DdlMonth.SelectedValue(), 1)
                d2 = d3.AddMonths(1)
                d5 = d2.AddDays(-1)
                Dim MaxDayofmonth2 As Integer = d5.Day
                If Rdo3s_DdlDay.SelectedValue <= MaxDayofmonth1 And Rdo3e_DdlDay.SelectedValue <= MaxDayofmonth2 Then

                    Dim d4 As New Date(Rdo3s_DdlYear.SelectedValue, Rdo3s_DdlMonth.SelectedValue(), Rdo3s_DdlDay.SelectedValue)
                    Dim d6 As New Date(Rdo3e_DdlYear.SelectedValue, Rdo3e_DdlMonth.SelectedValue(), Rdo3e_DdlDay.SelectedValue)
                    strFromDate = Utilitys.FormatDate(d4)
                    strToDate = Utilitys.FormatDate(d6)
                Else
                    Exit Sub
                End If
            End If
        End If

        If Request.QueryString("shopId") IsNot Nothing Then
            strShopID = SafeIdList(Request.QueryString("shopid"))
        Else
            strShopID = DdlProductLevel.SelectedValue
        End If

        ' Promotion ID -1 means no promotion filter. 0 selects discounts with no matching price
        ' group, and a positive value selects that price group. CInt throws on text that is not
        ' numeric.
        If Request.QueryString("promotionid") IsNot Nothing Then
            promotionId = CInt(Request.QueryString("promotionid"))
        Else
            promotionId = -1
        End If

        ' Type 1 gives one row per shop and sale date. Otherwise each row is one bill. The
        ' matching detail table is read below.
        If Request.QueryString("viewreporttype") IsNot Nothing Then
            viewReportType = CInt(Request.QueryString("viewreporttype"))
        Else
            viewReportType = DdlViewReportType.SelectedValue
        End If
        dtData = GetPromotionData(strShopID, strFromDate, strToDate, promotionId, viewReportType, strSaleMode)

        If viewReportType = 1 Then
            promoResult = dtData.Tables("PromoData")
        Else

            dtBill = dtData.Tables("PromoByBill")
        End If

        dtColumn = dtData.Tables("PromoColumn")
        SumPromo = dtData.Tables("SumPromo")
        dtColumnDate = dtData.Tables("dtColumnDate")
        dtGrandTotal = dtData.Tables("GrandTotal")
        ' Every shop marked for reports is listed. A shop with no rows in dtColumnDate is skipped,
        ' so the shop filter takes effect through the query results.
        dtShop = GetShopInfo()

        ' The range literals have the form {d 'yyyy-mm-dd'}. Stripping braces, the letter d and
        ' quotes leaves just the date for parsing. For example, {d '2024-03-05'} becomes
        ' 2024-03-05. These parsed dates are used only for the heading text.
        strTemp = strFromDate.Replace("{", "")
        strTemp = strTemp.Replace("}", "")
        strTemp = strTemp.Replace("d", "")
        strTemp = strTemp.Replace("'", "")
        dateF = Convert.ToDateTime(strTemp)
        strTemp = strToDate.Replace("{", "")
        strTemp = strTemp.Replace("}", "")
        strTemp = strTemp.Replace("d", "")
        strTemp = strTemp.Replace("'", "")
        dateT = Convert.ToDateTime(strTemp)

        If action = 1 Then
            strReportHeader.Append("<table style=""width:500px;"">")
        Else
            strReportHeader.Append("<table class=""blue"">")
        End If
        ' Promotion columns come from the PromoColumn rows, in the query's order of total
        ' discount, largest first. When there are none, the table holds only "No data.".
        If dtColumn.Rows.Count > 0 Then
            If viewReportType = 1 Then
                strReportHeader.Append("<tr><th>#</th><th>Date</th>")
            Else
                strReportHeader.Append("<tr><th>#</th><th>ReceiptNo.</th>")

            End If
            For m As Integer = 0 To dtColumn.Rows.Count - 1
                If Not IsDBNull(dtColumn.Rows(m).Item("PromotionPriceName")) Then
                    strReportHeader.Append("<th>" & dtColumn.Rows(m).Item("PromotionPriceName") & "</th>")
                Else
                    strReportHeader.Append("<th>" & "..." & "</th>")
                End If
            Next
            strReportHeader.Append("</tr>")
            ' enUSCulture is set only when the report has columns; the links below use it, and so
            ' does the export file name.
            enUSCulture = New CultureInfo("en-US")
            For j As Integer = 0 To dtShop.Rows.Count - 1
                strShop = "shopid=" & dtShop.Rows(j).Item("shopid")
                dataRows = dtColumnDate.Select(strShop)

                If dataRows.GetUpperBound(0) >= 0 Then
                    strReportHeader.Append("<tr>")
                    ' The shop heading spans the two leading columns (# and Date or ReceiptNo.)
                    ' plus one column per promotion, so with 3 promotions the colspan is 5.
                    strReportHeader.Append("<th style=""text-align:left;"" colspan=""" & dtColumn.Rows.Count + 2 & """> &nbsp;&nbsp;" & dtShop.Rows(j).Item("shopname") & "</th>")
                    strReportHeader.Append("</tr>")
                    For i As Integer = 0 To dataRows.Length - 1
                        strReportHeader.Append("<tr>")
                        strReportHeader.Append("<td style=""text-align:center;width:5%;"">" & i + 1 & ")</td>")
                        If viewReportType = 1 Then
                            strReportHeader.Append("<td>&nbsp;" & Format(dataRows(i).Item("saledate"), "dd MMMM yyyy") & "</td>")
                            For k As Integer = 0 To dtColumn.Rows.Count - 1
                                ' Finds the total for this date, price group and shop in
                                ' PromoData. Absent combinations print 0.00, so every row has one
                                ' cell per promotion column.
                                strData = "saledate='" & dataRows(i).Item("saledate") & "' and pricegroupid=" & dtColumn.Rows(k).Item("pricegroupid") & " and shopid=" & dtShop.Rows(j).Item("shopid")
                                dataRowCash = promoResult.Select(strData)

                                If dataRowCash.GetUpperBound(0) >= 0 Then
                                    If action = 1 Then
                                        strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(dataRowCash(0).Item("Discount"), "#,##0.00") & "&nbsp;</td>")
                                    Else
                                        Dim saledate As Date
                                        saledate = dataRows(i).Item("saledate")
                                        ' The on-screen figure links to this page for a single day
                                        ' (from and to are the same date), one shop and one price
                                        ' group, with type 2. That opens the per-bill breakdown in
                                        ' a new window. The date is formatted with en-US so the
                                        ' link carries a Gregorian yyyy-MM-dd date whatever the
                                        ' thread culture.
                                        strReportHeader.Append("<td style=""text-align:right;width:10%;"">&nbsp;<a href=""../Reports/Report_Promotions.aspx?op=1&viewreporttype=2&fromdate={d '" & saledate.ToString("yyyy-MM-dd", enUSCulture) & "'}&todate={d '" & saledate.ToString("yyyy-MM-dd", enUSCulture) & "'}&shopid=" & dtShop.Rows(j).Item("shopid") & "&promotionid=" & dtColumn.Rows(k).Item("pricegroupid") & """ target=""_blank"">" & Format(dataRowCash(0).Item("Discount"), "#,##0.00") & "</a></td>")
                                    End If
                                Else
                                    strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(0, "#,##0.00") & "&nbsp;</td>")
                                End If
                            Next
                        Else
                            If action = 1 Then
                                ' The export shows the receipt number as plain text. The page
                                ' version below wraps the same number in a popup link to the bill
                                ' details.
                                strReportHeader.Append("<td>&nbsp;" & GenReceiptNo(dataRows(i).Item("documenttypeheader"), CInt(dataRows(i).Item("receiptmonth")), CInt(dataRows(i).Item("receiptyear")), CInt(dataRows(i).Item("receiptid"))) & "</td>")
                            Else
                                strReportHeader.Append("<td>&nbsp;<a href=""JavaScript: newWindow = window.open( '../Reports/BillDetails.aspx?ComputerID=" & dataRows(i).Item("computerid") & "&ShopID=" & dataRows(i).Item("shopid") & "&TransactionID=" & dataRows(i).Item("transactionid") & "', '', 'width=500,height=500,toolbar=0,location=0,directories=0,status=0,menuBar=0,scrollBars=1,resizable=1' ); newWindow.focus()"">" & GenReceiptNo(dataRows(i).Item("documenttypeheader"), CInt(dataRows(i).Item("receiptmonth")), CInt(dataRows(i).Item("receiptyear")), CInt(dataRows(i).Item("receiptid"))) & "</a></td>")
                            End If
                            For k As Integer = 0 To dtColumn.Rows.Count - 1
                                ' A bill is matched on both transactionid and computerid, as in
                                ' the query joins, along with its date, price group and shop.
                                strData = "saledate='" & dataRows(i).Item("saledate") & "' and pricegroupid=" & dtColumn.Rows(k).Item("pricegroupid") & " and shopid=" & dtShop.Rows(j).Item("shopid") & " and transactionid=" & dataRows(i).Item("transactionid") & " and computerid=" & dataRows(i).Item("computerid")
                                dataRowCash = dtBill.Select(strData)
                                If dataRowCash.GetUpperBound(0) >= 0 Then
                                    strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(dataRowCash(0).Item("Discount"), "#,##0.00") & "&nbsp;</td>")
                                Else
                                    strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(0, "#,##0.00") & "&nbsp;</td>")
                                End If
                            Next
                        End If
                        strReportHeader.Append("</tr>")
                    Next
                    ' Per-shop totals come from SumPromo rather than by adding up the printed
                    ' cells. They cover the same filters as the rows above.
                    strReportHeader.Append("<tr style=""background-color:#ebebeb;"">")
                    strReportHeader.Append("<td colspan=""2"" style=""text-align:right"">Sum Total&nbsp;</td>")
                    For k As Integer = 0 To dtColumn.Rows.Count - 1
                        strData = "pricegroupid=" & dtColumn.Rows(k).Item("pricegroupid") & " and shopid=" & dtShop.Rows(j).Item("shopid")
                        dataRowCash = SumPromo.Select(strData)
                        If dataRowCash.GetUpperBound(0) >= 0 Then
                            strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(dataRowCash(0).Item("Discount"), "#,##0.00") & "&nbsp;</td>")
                        Else
                            strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(0, "#,##0.00") & "&nbsp;</td>")
                        End If
                    Next
                    strReportHeader.Append("</tr>")
                End If
            Next

            ' The grand total is one row across all shops, read from GrandTotal by price group
            ' alone.
            strReportHeader.Append("<tr style=""background-color:#ebebeb;"">")
            strReportHeader.Append("<td colspan=""2"" style=""text-align:right"">Grand Total&nbsp;</td>")
            For k As Integer = 0 To dtColumn.Rows.Count - 1
                strData = "pricegroupid=" & dtColumn.Rows(k).Item("pricegroupid")
                dataRowCash = dtGrandTotal.Select(strData)
                If dataRowCash.GetUpperBound(0) >= 0 Then
                    strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(dataRowCash(0).Item("Discount"), "#,##0.00") & "&nbsp;</td>")
                Else
                    strReportHeader.Append("<td style=""text-align:right;width:10%;"">" & Format(0, "#,##0.00") & "&nbsp;</td>")
                End If
            Next
            strReportHeader.Append("</tr>")
        Else
            strReportHeader.Append("<tr><th>No data.</th></tr>")
        End If
        strReportHeader.Append("</table>")

        ' The shop-name line appears only when a specific shop or shop list was chosen. The "0"
        ' value from the all-shops entry leaves it out.
        If strShopID <> "0" Then
            reportHeader = reportHeader + GetShopName(strShopID) + "<br/>"
        End If

        ' Only month and year are shown, so a single-day report on 5 March 2024 reads "March
        ' 2024-March 2024".
        reportHeader = reportHeader & "Report Promotion (" & Format(dateF, "MMMM yyyy") & "-" & Format(dateT, "MMMM yyyy") & ")"


        HeaderResult.InnerHtml = reportHeader
        ResultData.InnerHtml = strReportHeader.ToString

        Dim FileName As String = ""

        ' Clearing the response before writing drops any page output so far. Response.End stops
        ' the rest of the page lifecycle, so only the table HTML reaches the file, named by
        ' today's date, for example SD_20240305.xls.
        If action = 1 Then
            Dim reportDate As Date
            reportDate = Date.Now
            Dim dateString As String
            dateString = reportDate.ToString("yyyyMMdd", enUSCulture)
            FileName = "SD_" & dateString & ".xls"
            Response.Clear()
            Response.ContentType = "application/text"
            Response.AddHeader("Content-Disposition", "attachment; filename=" & Chr(34) & FileName & Chr(34))
            Response.Charset = "UTF-8"
            Response.ContentEncoding = System.Text.Encoding.UTF8
            Response.Flush()
            Response.Write(strReportHeader.ToString)
            Response.End()
        End If
    End Sub
    ''' <summary>
    ''' Builds header + two-digit month + four-digit year + "/" + six-digit number. Adding 100 and
    ''' 1000000 before taking the right-hand digits zero-pads. For example, ("X", 3, 2024, 57) gives
    ''' month "103"→"03" and number "1000057"→"000057", so the result is X032024/000057. A receipt
    ''' ID of a million or more keeps only its last six digits.
    ''' </summary>
    Function GenReceiptNo(ByVal docHeader As String, ByVal receiptMonth As Integer, ByVal receiptYear As Integer, ByVal receiptId As Integer) As String
        Dim strYear, strMonth, strNo As String
        strMonth = (100 + receiptMonth).ToString
        strYear = receiptYear.ToString
        strNo = (1000000 + receiptId).ToString
        Return docHeader & Right(strMonth, 2) & Right(strYear, 4) & "/" & Right(strNo, 6)
    End Function
    ''' <summary>
    ''' Returns a DataSet with PromoColumn, SumPromo and GrandTotal. It adds PromoData for type 1,
    ''' or PromoByBill for type 2, plus dtColumnDate. All queries share strWhere, so the rows,
    ''' columns and totals cover the same bills. A null price group is reported as pricegroupid 0,
    ''' and GenReport matches its lookups on that value.
    ''' </summary>
    Public Function GetPromotionData(ByVal groupOfShopID As String, ByVal fromDate As String, ByVal toDate As String, ByVal promotionId As Integer, ByVal viewReportType As Integer, ByVal filterSaleModeID As String) As DataSet
        Dim strQ As String = ""
        Dim dtdataByBill, dtPromo, dtScoreColumn, dtSumPromo, dtGrandTotal As DataTable
        Dim ds As New DataSet
        Dim strWhere As String = ""
        dtdataByBill = New DataTable
        dtPromo = New DataTable
        dtScoreColumn = New DataTable
        dtSumPromo = New DataTable
        dtGrandTotal = New DataTable
        strWhere = ""
        ' The shop list and date literals are placed directly into the SQL. The shop IDs are
        ' expected as a comma-separated list of numbers, and the dates in the {d '...'} escape
        ' form that MySQL accepts.
        If groupOfShopID <> "0" Then
            strWhere = strWhere & " AND ot.ShopID IN (" & groupOfShopID & ")"
        End If
        If promotionId = 0 Then
            strWhere = strWhere & " AND pg.pricegroupid IS NULL"
        ElseIf promotionId > 0 Then
            strWhere = strWhere & " AND pg.pricegroupid=" & promotionId
        End If
        strWhere = strWhere & " AND ot.SaleDate >=" & fromDate & " AND ot.SaleDate <=" & toDate & ""
        If filterSaleModeID <> "" Then
            strWhere = strWhere & " AND ot.SaleMode IN (" & filterSaleModeID & ") "
        End If
        'get data
        Select Case viewReportType
            Case 1
                ' Sums the discount per price group, shop and sale date. GenReport looks up one
                ' cell of the date view from each of these rows.
                strQ = "SELECT if(pg.pricegroupid is null,0,pg.pricegroupid)As pricegroupid,ot.shopid,ot.saledate,SUM(odd.DiscountPrice)AS Discount " & _
                " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
                " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID " & _
                " AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID " & _
                " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid" & _
                " WHERE ot.TransactionStatusID = 2 And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0" & strWhere & _
                " GROUP BY pg.pricegroupid,ot.shopid,ot.saledate;"
                dtPromo = objDB.List(strQ, objCnn)
                dtPromo.TableName = "PromoData"
                ds.Tables.Add(dtPromo)

                ' The distinct shop and date pairs set the rows of the date view, and this
                ' ordering is the row order on the page.
                strQ = "SELECT DISTINCT  ot.shopid,ot.saledate" & _
                " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
                " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID" & _
                " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid " & _
                " WHERE ot.TransactionStatusID=2  And ot.ReceiptId>0 And ot.DocType=8 " & _
                " AND odd.discountprice<>0" & strWhere & _
                " order by ot.shopid,ot.saledate;"

                dtdataByBill = objDB.List(strQ, objCnn)
                dtdataByBill.TableName = "dtColumnDate"
                ds.Tables.Add(dtdataByBill)
            Case 2
                ' Sums the discount per bill and price group. The documenttype join, limited to
                ' langid 1 and the closing computer, supplies the receipt header. Only bills with
                ' such a documenttype row appear in this table and in the bill list below.
                strQ = "SELECT ot.shopid,ot.TransactionID,ot.ComputerID,ot.ReceiptMonth,ot.ReceiptYear,ot.ReceiptID,ot.saledate,dt.documenttypeheader, if(pg.pricegroupid is null,0,pg.pricegroupid)As pricegroupid,SUM(odd.DiscountPrice)AS Discount " &
                " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
                " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID " & _
                " AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID " & _
                " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid" & _
                " INNER JOIN documenttype dt ON ot.DocType=dt.DocumenttypeId AND dt.langid=1 AND ot.CloseComputerID=dt.computerid" & _
                " WHERE ot.TransactionStatusID=2  And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0" & strWhere & _
                " GROUP BY pg.pricegroupid,ot.shopid,ot.TransactionID,ot.ComputerID,ot.ReceiptMonth,ot.ReceiptYear,ot.ReceiptID,ot.saledate,dt.documenttypeheader"
                dtdataByBill = objDB.List(strQ, objCnn)
                dtdataByBill.TableName = "PromoByBill"
                ds.Tables.Add(dtdataByBill)


                ' The distinct bills set the rows of the bill view, ordered by shop, date and
                ' receipt ID.
                strQ = "SELECT DISTINCT  ot.shopid,ot.TransactionID,ot.ComputerID,ot.ReceiptMonth,ot.ReceiptYear,ot.ReceiptID,ot.saledate,dt.documenttypeheader" & _
                " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
                " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID" & _
                " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid " & _
                " INNER JOIN documenttype dt ON ot.DocType=dt.DocumenttypeId AND dt.langid=1 AND ot.CloseComputerID=dt.computerid" & _
                " WHERE ot.TransactionStatusID=2  And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0" & strWhere & _
                " order by ot.shopid,ot.saledate,ot.ReceiptID;"

                dtdataByBill = objDB.List(strQ, objCnn)
                dtdataByBill.TableName = "dtColumnDate"
                ds.Tables.Add(dtdataByBill)
        End Select

        'Score Column
        strQ = "SELECT DISTINCT if( pg.pricegroupid is null,0,pg.pricegroupid)As pricegroupid, " &
        " if(pg.PromotionPriceName is null ,'Other Discount',pg.PromotionPriceName) As PromotionPriceName, Sum(odd.DiscountPrice) as DiscountPrice " &
        " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" &
        " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID " &
        " AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID " &
        " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid" &
        " WHERE ot.TransactionStatusID=2  And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0 " &
        strWhere &
        " Group By pg.PriceGroupID, pg.PromotionPriceName " &
        " Order By DiscountPrice DESC, PromotionPriceName "
        dtScoreColumn = objDB.List(strQ, objCnn)
        dtScoreColumn.TableName = "PromoColumn"
        ds.Tables.Add(dtScoreColumn)

        ' Totals per price group and shop, used for each shop's Sum Total row.
        strQ = "SELECT if(pg.pricegroupid is null,0,pg.pricegroupid)As pricegroupid,ot.shopid,SUM(odd.DiscountPrice)AS Discount " & _
       " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
       " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID " & _
       " AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID " & _
       " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid" & _
       " WHERE ot.TransactionStatusID = 2 And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0" & strWhere & _
       " GROUP BY pg.pricegroupid,ot.shopid;"
        dtSumPromo = objDB.List(strQ, objCnn)
        dtSumPromo.TableName = "SumPromo"
        ds.Tables.Add(dtSumPromo)


        ' Totals per price group across every matching shop, used for the Grand Total row.
        strQ = "SELECT if(pg.pricegroupid is null,0,pg.pricegroupid)As pricegroupid,SUM(odd.DiscountPrice)AS Discount " & _
       " FROM ordertransaction ot INNER JOIN orderdetail od ON ot.TransactionID=od.TransactionID AND ot.ComputerID=od.ComputerID" & _
       " INNER JOIN orderpromotiondiscountdetail odd ON od.OrderDetailID=odd.OrderDetailID " & _
       " AND od.TransactionID=odd.TransactionID AND od.ComputerID=odd.ComputerID " & _
       " LEFT JOIN promotionpricegroup pg ON odd.PriceGroupID=pg.pricegroupid" & _
       " WHERE ot.TransactionStatusID = 2 And ot.ReceiptId>0 And ot.DocType=8 AND odd.discountprice<>0" & strWhere & _
       " GROUP BY pg.pricegroupid;"
        dtGrandTotal = objDB.List(strQ, objCnn)
        dtGrandTotal.TableName = "GrandTotal"
        ds.Tables.Add(dtGrandTotal)
        Return ds
    End Function

    ''' <summary>
    ''' Lists shops that are marked for reports and not deleted. The display name is "code : name",
    ''' and the same table feeds the dropdown and the per-shop loop in GenReport.
    ''' </summary>
    Public Function GetShopInfo() As DataTable
        Dim strQ As String = ""
        Dim dtShop As New DataTable

        strQ = "select productlevelid As ShopId, concat( productlevelcode,' : ',productlevelname)As ShopName from productlevel where showinreport=1 and deleted=0;"
        dtShop = objDB.List(strQ, objCnn)
        Return dtShop
    End Function
    ''' <summary>
    ''' Joins the names of the listed shops with ", " and drops the trailing separator, so "A, B, "
    ''' becomes "A, B". Null or blank names are skipped, and no match gives an empty string.
    ''' </summary>
    Public Function GetShopName(ByVal shopID As String) As String
        Dim strQ As String = ""
        Dim dtShop As New DataTable
        strQ = "Select productlevelid As ShopId, concat( productlevelcode,' : ',productlevelname) As ShopName, ProductLevelCode, ProductLevelName from productlevel Where showinreport=1 and deleted=0 and ProductLevelID IN (" & shopID & ")"
        dtShop = objDB.List(strQ, objCnn)

        Dim Result As String = ""
        For i As Integer = 0 To dtShop.Rows.Count - 1
            If IsDBNull(dtShop.Rows(i).Item("ProductLevelName")) Then
                dtShop.Rows(i).Item("ProductLevelName") = ""
            End If
            If dtShop.Rows(i).Item("ProductLevelName") <> "" Then
                Result = Result & dtShop.Rows(i).Item("ProductLevelName") & ", "
            End If
        Next
        If Result <> "" Then
            Result = Mid(Result, 1, Len(Result) - 2)
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Adds four years, from last year to two years ahead, so 2024 gives 2023–2026. Item values are
    ''' always the plain year, which lets Page_Load select Now.Year. Only LangID 1 shows the plain
    ''' year as text. Any other LangID shows the year plus 543.
    ''' </summary>
    Sub ShowYear()
        Dim i As Integer
        For i = 0 To 3
            If Session("LangID") = 2 Then
                Rdo1_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo1_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo2_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo2_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3s_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo3s_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3e_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo3e_DdlYear.Items(i).Value = Year(Now) + i - 1
            ElseIf Session("LangID") = 1 Then
                Rdo1_DdlYear.Items.Add(Year(Now) + i - 1)
                Rdo1_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo2_DdlYear.Items.Add(Year(Now) + i - 1)
                Rdo2_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3s_DdlYear.Items.Add(Year(Now) + i - 1)
                Rdo3s_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3e_DdlYear.Items.Add(Year(Now) + i - 1)
                Rdo3e_DdlYear.Items(i).Value = Year(Now) + i - 1
            Else
                Rdo1_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo1_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo2_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo2_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3s_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo3s_DdlYear.Items(i).Value = Year(Now) + i - 1

                Rdo3e_DdlYear.Items.Add(Year(Now) + i - 1 + 543)
                Rdo3e_DdlYear.Items(i).Value = Year(Now) + i - 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Month values are always 1–12, whatever the language, so date building in GenReport works the
    ''' same way. LangID 1 shows Month1 names, and every other value shows Month2 names.
    ''' </summary>
    Sub ShowMonth()
        Dim Month1 As String() = {"January", "February", "March", "April", "May", "June", "July", "August", "September", "October", "November", "December"}
        Dim monthvalue1 As Integer() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}
        Dim i As Integer

        Dim Month2 As String() = {"มกราคม", "กุมภาพันธ์", "มีนาคม", "เมษายน", "พฤษภาคม", "มิถุนายน", "กรกฏาคม", "สิงหาคม", "กันยายน", "ตุลาคม", "พฤศจิกายน", "ธันวาคม"}
        Dim monthvalue2 As Integer() = {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12}
        If Session("LangID") = 2 Then
            For i = 0 To 11
                Rdo1_DdlMonth.Items.Add(Month2(i))
                Rdo1_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo2_DdlMonth.Items.Add(Month2(i))
                Rdo2_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo3s_DdlMonth.Items.Add(Month2(i))
                Rdo3s_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo3e_DdlMonth.Items.Add(Month2(i))
                Rdo3e_DdlMonth.Items(i).Value = monthvalue2(i)
            Next
        ElseIf Session("LangID") = 1 Then
            For i = 0 To 11
                Rdo1_DdlMonth.Items.Add(Month1(i))
                Rdo1_DdlMonth.Items(i).Value = monthvalue1(i)

                Rdo2_DdlMonth.Items.Add(Month1(i))
                Rdo2_DdlMonth.Items(i).Value = monthvalue1(i)

                Rdo3s_DdlMonth.Items.Add(Month1(i))
                Rdo3s_DdlMonth.Items(i).Value = monthvalue1(i)

                Rdo3e_DdlMonth.Items.Add(Month1(i))
                Rdo3e_DdlMonth.Items(i).Value = monthvalue1(i)
            Next
        Else
            For i = 0 To 11
                Rdo1_DdlMonth.Items.Add(Month2(i))
                Rdo1_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo2_DdlMonth.Items.Add(Month2(i))
                Rdo2_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo3s_DdlMonth.Items.Add(Month2(i))
                Rdo3s_DdlMonth.Items(i).Value = monthvalue2(i)

                Rdo3e_DdlMonth.Items.Add(Month2(i))
                Rdo3e_DdlMonth.Items(i).Value = monthvalue2(i)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Days 1–31 are offered for every month. GenReport rejects a day past the month's end. The
    ''' whole-month choice has no day list.
    ''' </summary>
    Sub ShowDay()
        Dim i As Integer
        For i = 0 To 30
            Rdo1_DdlDay.Items.Add(i + 1)
            Rdo1_DdlDay.Items(i).Value = i + 1


            Rdo3s_DdlDay.Items.Add(i + 1)
            Rdo3s_DdlDay.Items(i).Value = i + 1

            Rdo3e_DdlDay.Items.Add(i + 1)
            Rdo3e_DdlDay.Items(i).Value = i + 1
        Next
    End Sub

    Protected Sub BtnShowReport_Click(sender As Object, e As EventArgs) Handles BtnShowReport.Click
        GenReport(0)
    End Sub

    Protected Sub btnExportData_Click(sender As Object, e As EventArgs) Handles btnExportData.Click
        GenReport(1)
    End Sub

    ''' <summary>
    ''' Keeps only digits, commas and hyphens, so "12, 3;x" becomes "12,3". The result goes into SQL
    ''' IN lists. A null input gives an empty string.
    ''' </summary>
    Private Function SafeIdList(ByVal value As String) As String
        Dim clean As New StringBuilder
        If value IsNot Nothing Then
            For Each ch As Char In value
                If Char.IsDigit(ch) OrElse ch = ","c OrElse ch = "-"c Then
                    clean.Append(ch)
                End If
            Next
        End If
        Return clean.ToString()
    End Function

    ''' <summary>
    ''' Removes the escape wrapper and then keeps only digits and hyphens before wrapping again.
    ''' This makes "{d '2024-03-05'}" come back unchanged, while any other characters are dropped.
    ''' </summary>
    Private Function SafeDateLiteral(ByVal value As String) As String
        Dim clean As New StringBuilder
        If value IsNot Nothing Then
            For Each ch As Char In value.Replace("{", "").Replace("}", "").Replace("d", "").Replace("'", "")
                If Char.IsDigit(ch) OrElse ch = "-"c Then
                    clean.Append(ch)
                End If
            Next
        End If
        Return "{d '" & clean.ToString() & "'}"
    End Function
End Class
