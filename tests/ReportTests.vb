''' <summary>
''' Drives Report_Promotions.aspx on the site that start.sh runs, over HTTP, with rows seeded in its
''' database; every test starts from empty tables.
''' </summary>
Public Class ReportTests
    ''' <summary>
    ''' Reads the "POS" connection string from the site's own web.config through VB XML axis
    ''' properties. ...&lt;add&gt; finds add elements at any depth, and First picks the one named
    ''' POS, so the rows the tests seed land in the database the page reads.
    ''' </summary>
    Private Shared ReadOnly ConnectionString As String = XDocument.Load(IO.Path.Combine(FindRoot(), "src", "web.config"))...<add>.
        First(Function(a) a.@name = "POS").@connectionString
    ''' <summary>
    ''' When WEB_PORT is unset, If falls back to 8080.
    ''' </summary>
    Private Shared ReadOnly PageUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("WEB_PORT"), "8080") & "/Reports/Report_Promotions.aspx"
    ''' <summary>
    ''' With cookies kept, any cookie set by the GET in Open is sent back with the postback that
    ''' follows on the same client.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.UseCookies = True})
    ''' <summary>
    ''' Sales are dated in this year so that it can be picked in the page's lists. The year list
    ''' runs from last year to two years ahead, as OpeningFillsEveryList checks.
    ''' </summary>
    Private Shared ReadOnly NextYear As Integer = Now.Year + 1

    ''' <summary>
    ''' Walks up from the test binary's folder, one parent at a time, until it finds a folder
    ''' holding src/web.config. TrimEnd drops a trailing separator so that GetDirectoryName returns
    ''' the parent and not the same folder.
    ''' </summary>
    Private Shared Function FindRoot() As String
        Dim dir = AppContext.BaseDirectory
        Do Until IO.File.Exists(IO.Path.Combine(dir, "src", "web.config"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Private Shared Sub Exec(sql As String, ParamArray values() As Object)
        Using cnn As New MySqlConnection(ConnectionString), cmd As New MySqlCommand(sql, cnn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cnn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Two shops in the report, one hidden and one deleted, two promotions and the INV header.</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so this constructor empties and reseeds the
        ' tables before every test.
        For Each table In {"productlevel", "ordertransaction", "orderdetail", "orderpromotiondiscountdetail", "promotionpricegroup", "documenttype"}
            Exec("DELETE FROM " & table)
        Next
        ' Only S1 and S2 reach the shop list. S3 differs from them only by 0 in the fourth column,
        ' and S4 only by 1 in the fifth.
        Exec("INSERT INTO productlevel VALUES (1,'S1','Shop One',1,0),(2,'S2','Shop Two',1,0),(3,'S3','Hidden',0,0),(4,'S4','Gone',1,1)")
        Exec("INSERT INTO promotionpricegroup VALUES (10,'Promo Ten'),(20,'Promo Twenty')")
        ' Receipt numbers such as INV032024/000057 take their INV prefix from document type 8,
        ' which Sale uses by default.
        Exec("INSERT INTO documenttype VALUES (8,1,1,'INV')")
    End Sub

    ''' <summary>
    ''' This counter is shared and never reset, so transaction IDs keep rising across tests while
    ''' the tables are emptied. The first ID is 1.
    ''' </summary>
    Private Shared LastTransaction As Integer

    ''' <summary>One receipt (month 3, year 2024, number 57) with one discount line.</summary>
    Private Shared Function Sale(shop As Integer, saleDate As Date, priceGroup As Integer, discount As Decimal,
                                 Optional status As Integer = 2, Optional receiptId As Integer = 57,
                                 Optional docType As Integer = 8, Optional saleMode As Integer = 1) As Integer
        ' Computer 1, month 3 and year 2024 are fixed, so every receipt number reads
        ' INV032024/0000xx whatever saleDate is.
        LastTransaction += 1
        Exec("INSERT INTO ordertransaction VALUES (@p0,1,@p1,@p2,@p3,@p4,@p5,@p6,3,2024,1)",
             LastTransaction, shop, saleDate, saleMode, status, docType, receiptId)
        Exec("INSERT INTO orderdetail VALUES (1,@p0,1)", LastTransaction)
        ' A price group with no promotionpricegroup row, such as 99, is shown by the report under
        ' Other Discount.
        Exec("INSERT INTO orderpromotiondiscountdetail VALUES (1,@p0,1,@p1,@p2)", LastTransaction, priceGroup, discount)
        Return LastTransaction
    End Function

    ''' <summary>
    ''' The query is appended as is, so it must start with "?". GetStringAsync throws on a
    ''' non-success status.
    ''' </summary>
    Private Function Open(Optional query As String = "") As String
        Return Client.GetStringAsync(PageUrl & query).Result
    End Function

    ''' <summary>Posts the form back as a browser does: hidden fields, selected options, the checked radio, then the given fields.</summary>
    Private Function Post(page As String, ParamArray fields() As String) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        ' The pattern needs the attributes in the order type, name, id, value, which is how the
        ' page renders its hidden fields, view state among them.
        For Each m As Match In Regex.Matches(page, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = m.Groups(2).Value
        Next
        For Each m As Match In Regex.Matches(page, "<select name=""(\w+)"".*?</select>", RegexOptions.Singleline)
            Dim chosen = Regex.Match(m.Value, "<option selected=""selected"" value=""([^""]*)""")
            ' Sends the selected option, or the first option when none is marked, as a browser
            ' would.
            form(m.Groups(1).Value) = If(chosen.Success, chosen, Regex.Match(m.Value, "<option value=""([^""]*)""")).Groups(1).Value
        Next
        ' Takes only the first checked radio button, which sets the default Period.
        Dim radio = Regex.Match(page, "type=""radio"" name=""(\w+)"" value=""(\w+)"" checked")
        form(radio.Groups(1).Value) = radio.Groups(2).Value
        ' Fields come as name/value pairs and override the scraped values. For example, "Period",
        ' "Rdo2" switches the period radio. An odd count throws.
        For i = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Return Client.PostAsync(PageUrl, New FormUrlEncodedContent(form)).Result
    End Function

    Private Function Show(ParamArray fields() As String) As String
        ' Each call starts from a fresh GET, then posts BtnShowReport's value so that the server
        ' runs that button's click.
        Return Post(Open(), fields.Concat({"BtnShowReport", "Show Report"}).ToArray()).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The text of the result table, tags and spaces folded.</summary>
    Private Shared Function Text(page As String) As String
        ' The lazy .*? stops at the first </div>, so the result must contain no nested div. A page
        ' without ResultData gives "". Tags and &nbsp; become spaces, then whitespace runs fold.
        ' For example, "<td>5.50&nbsp;</td>" becomes "5.50".
        Dim result = Regex.Match(page, "<div id=""ResultData"">(.*?)</div>", RegexOptions.Singleline).Groups(1).Value
        Return Regex.Replace(Regex.Replace(result, "<[^>]+>", " ").Replace("&nbsp;", " "), "\s+", " ").Trim()
    End Function

    Private Shared Function Options(page As String, list As String) As String()
        Dim body = Regex.Match(page, "<select name=""" & list & """.*?</select>", RegexOptions.Singleline).Value
        ' Each option becomes value=text, with "*" in front when it is selected. For example:
        ' "*1=S1 : Shop One".
        Return Regex.Matches(body, "<option (selected=""selected"" )?value=""([^""]*)"">([^<]*)<").
            Select(Function(m) If(m.Groups(1).Success, "*", "") & m.Groups(2).Value & "=" & m.Groups(3).Value).ToArray()
    End Function

    <Fact>
    Public Sub OpeningFillsEveryList()
        Dim page = Open()
        Assert.Equal({"0=-- All Shop--", "1=S1 : Shop One", "2=S2 : Shop Two"}, Options(page, "DdlProductLevel"))
        ' Expects four years starting last year, each shown as the year plus 543. For example,
        ' 2024 shows as 2567.
        Assert.Equal(Enumerable.Range(Now.Year - 1, 4).Select(Function(y) If(y = Now.Year, "*", "") & y & "=" & (y + 543)),
                     Options(page, "Rdo3e_DdlYear"))
        Dim months = Options(page, "Rdo2_DdlMonth")
        Assert.Equal(12, months.Length)
        Assert.StartsWith("*" & Now.Month & "=", months(Now.Month - 1))
        Dim days = Options(page, "Rdo1_DdlDay")
        Assert.Equal(31, days.Length)
        Assert.Equal("*" & Now.Day & "=" & Now.Day, days(Now.Day - 1))
    End Sub

    <Fact>
    Public Sub OneDayByDateSumsEachPromotionPerShop()
        Dim day As New Date(NextYear, 5, 10)
        ' Each 100.00 sale below differs from a counted sale in one field: status 1, receipt 0,
        ' document type 9 or the next day. None of them reach the totals.
        Sale(1, day, 10, 5.5D)
        Sale(1, day, 99, 2D)
        Sale(2, day, 20, 7D)
        Sale(1, day, 10, 100D, status:=1)
        Sale(1, day, 10, 100D, receiptId:=0)
        Sale(1, day, 10, 100D, docType:=9)
        Sale(1, day.AddDays(1), 10, 100D)
        Dim page = Show("Rdo1_DdlDay", "10", "Rdo1_DdlMonth", "5", "Rdo1_DdlYear", CStr(NextYear))
        ' Promotion columns are ordered Twenty before Ten, and group 99 goes to Other Discount.
        Assert.Equal($"# Date Promo Twenty Promo Ten Other Discount S1 : Shop One 1) 10 May {NextYear} 0.00 5.50 2.00 Sum Total 0.00 5.50 2.00 " &
                     $"S2 : Shop Two 1) 10 May {NextYear} 7.00 0.00 0.00 Sum Total 7.00 0.00 0.00 Grand Total 7.00 5.50 2.00", Text(page))
        ' The Other Discount cell links to the drill-down with promotionid=0 and the dates written
        ' as ODBC literals.
        Assert.Contains($"<a href=""../Reports/Report_Promotions.aspx?op=1&viewreporttype=2&fromdate={{d '{NextYear}-05-10'}}&todate={{d '{NextYear}-05-10'}}&shopid=1&promotionid=0"" target=""_blank"">2.00</a>", page)
    End Sub

    <Fact>
    Public Sub OneMonthCoversItsFirstToLastDay()
        ' March 31 and May 1 fall either side of April, so only April 1 and April 30 are counted,
        ' for a total of 2.00.
        For Each saleDay In {New Date(NextYear, 3, 31), New Date(NextYear, 4, 1), New Date(NextYear, 4, 30), New Date(NextYear, 5, 1)}
            Sale(1, saleDay, 10, 1D)
        Next
        Dim page = Show("Period", "Rdo2", "Rdo2_DdlMonth", "4", "Rdo2_DdlYear", CStr(NextYear))
        Assert.Equal($"# Date Promo Ten S1 : Shop One 1) 01 April {NextYear} 1.00 2) 30 April {NextYear} 1.00 Sum Total 2.00 Grand Total 2.00", Text(page))
    End Sub

    <Fact>
    Public Sub RangeForOneShopNamesItAndLeavesOthersOut()
        Sale(1, New Date(NextYear, 1, 31), 10, 1D)
        Sale(2, New Date(NextYear, 2, 1), 10, 4D)
        Sale(1, New Date(NextYear, 2, 2), 10, 8D)
        ' With shop 1 and 31 January to 1 February, the February 1 sale is left out for its shop
        ' and the February 2 sale for its date.
        Dim page = Show("Period", "Rdo3", "DdlProductLevel", "1",
                        "Rdo3s_DdlDay", "31", "Rdo3s_DdlMonth", "1", "Rdo3s_DdlYear", CStr(NextYear),
                        "Rdo3e_DdlDay", "1", "Rdo3e_DdlMonth", "2", "Rdo3e_DdlYear", CStr(NextYear))
        Assert.Contains($"<div id=""HeaderResult"">Shop One<br/>Report Promotion (January {NextYear}-February {NextYear})</div>", page)
        Assert.Equal($"# Date Promo Ten S1 : Shop One 1) 31 January {NextYear} 1.00 Sum Total 1.00 Grand Total 1.00", Text(page))
    End Sub

    <Fact>
    Public Sub ByReceiptNumbersAndLinksEachReceipt()
        Dim day As New Date(NextYear, 6, 1)
        Dim transaction = Sale(2, day, 20, 3D)
        Dim page = Show("Rdo1_DdlDay", "1", "Rdo1_DdlMonth", "6", "Rdo1_DdlYear", CStr(NextYear), "DdlViewReportType", "2")
        ' INV, then month 03, year 2024 and receipt 57 padded to six digits, all from Sale's fixed
        ' values.
        Assert.Equal("# ReceiptNo. Promo Twenty S2 : Shop Two 1) INV032024/000057 3.00 Sum Total 3.00 Grand Total 3.00", Text(page))
        Assert.Contains($"BillDetails.aspx?ComputerID=1&ShopID=2&TransactionID={transaction}'", page)
    End Sub

    <Fact>
    Public Sub ExportDownloadsTheTableWithoutLinks()
        Sale(1, New Date(NextYear, 7, 1), 10, 5.5D)
        ' Setting __EVENTTARGET to btnExportData makes ASP.NET raise that control's postback
        ' event, as a __doPostBack link would.
        Dim response = Post(Open(), "Rdo1_DdlDay", "1", "Rdo1_DdlMonth", "7", "Rdo1_DdlYear", CStr(NextYear), "__EVENTTARGET", "btnExportData")
        ' The file name carries today's date, not the report period.
        Assert.Equal($"attachment; filename=""SD_{Now:yyyyMMdd}.xls""", response.Content.Headers.GetValues("Content-Disposition").Single())
        Dim body = response.Content.ReadAsStringAsync().Result
        Assert.StartsWith("<table style=""width:500px;"">", body)
        Assert.Contains("Grand Total&nbsp;</td><td style=""text-align:right;width:10%;"">5.50", body)
        Assert.DoesNotContain("<a ", body)
        Assert.DoesNotContain("<html", body)
    End Sub

    <Fact>
    Public Sub DrillDownCountsOnlyItsPromotionShopAndSaleModes()
        Dim day As New Date(NextYear, 8, 1)
        Sale(1, day, 10, 5.5D)
        Sale(1, day, 99, 2D)
        Sale(1, day, 10, 3D, saleMode:=2)
        Sale(2, day, 10, 1D)
        ' The drill-down reads its dates as escaped ODBC literals, the same form the Other
        ' Discount link carries.
        Dim literal = Uri.EscapeDataString($"{{d '{day:yyyy-MM-dd}'}}")
        Dim query = "?op=1&viewreporttype=2&fromdate=" & literal & "&todate=" & literal & "&shopid=1&promotionid="
        Dim page = Open(query & "10")
        Assert.Contains("<table id=""tbCondition"" style=""display:none;"">", page)
        ' Without SaleModeID, both sale modes count: 5.50 + 3.00 = 8.50. Shop 2 and group 99 are
        ' left out.
        Assert.Equal("# ReceiptNo. Promo Ten S1 : Shop One 1) INV032024/000057 5.50 2) INV032024/000057 3.00 Sum Total 8.50 Grand Total 8.50", Text(page))
        Assert.EndsWith("Other Discount S1 : Shop One 1) INV032024/000057 2.00 Sum Total 2.00 Grand Total 2.00", Text(Open(query & "0")))
        Assert.EndsWith("Sum Total 3.00 Grand Total 3.00", Text(Open(query & "10&SaleModeID=2")))
    End Sub

    <Fact>
    Public Sub BadDayOrEmptyPeriodGiveNoTable()
        Sale(1, New Date(NextYear, 4, 30), 10, 1D)
        ' April 31 does not exist, so no result table is rendered at all. April 29 is valid but
        ' has no sales, so it gives "No data." instead.
        Dim page = Show("Rdo1_DdlDay", "31", "Rdo1_DdlMonth", "4", "Rdo1_DdlYear", CStr(NextYear))
        Assert.Equal("", Text(page))
        page = Show("Rdo1_DdlDay", "29", "Rdo1_DdlMonth", "4", "Rdo1_DdlYear", CStr(NextYear))
        Assert.Equal("No data.", Text(page))
    End Sub
End Class
