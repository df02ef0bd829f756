Imports System.Net
Imports System.Net.Http
Imports MySql.Data.MySqlClient

''' <summary>
''' Drives the page served by start.sh as a browser does, with rows of its own (IDs from 901, roles
''' 8 and 9) in the site's database.
''' </summary>
Public Class ReportPageTests
    ''' <summary>
    ''' The site root uses the PORT environment variable, falling back to 8080.
    ''' </summary>
    Private Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/"
    Private Shared ReadOnly Page As String = Site & "LinkOtherSystemReports/report_prefinish.aspx"
    ''' <summary>
    ''' Fixture dates fall in last year, so their months are complete and Y lies inside the year
    ''' combo's range of today plus or minus five years.
    ''' </summary>
    Private Shared ReadOnly Y As Integer = Date.Today.Year - 1
    ''' <summary>
    ''' Each test instance has its own cookie container, so the sign-in cookies from signin.axd
    ''' carry over to that test's later requests and to no other test.
    ''' </summary>
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})

    Public Sub New()
        ' The constructor runs before each test and deletes then reinserts the fixture rows, so
        ' every test starts from the same data. INSERT IGNORE keeps any existing shop 1, and {0}
        ' becomes Y. The Prefinish amounts are powers of two, so each total shows exactly which
        ' rows it counted: 3 = 1 + 2.
        Dim sql As String = "DELETE FROM ProductLevel WHERE ProductLevelID > 900; DELETE FROM StaffRoleAccess WHERE StaffRoleID IN (8, 9);" &
            "DELETE FROM MaterialGroup WHERE MaterialGroupID > 900; DELETE FROM MaterialDept WHERE MaterialDeptID > 900;" &
            "DELETE FROM Materials WHERE MaterialID > 900; DELETE FROM Prefinish WHERE MaterialID > 900;" &
            "INSERT IGNORE INTO ProductLevel VALUES (1, 'Z1', 'Head Office');" &
            "INSERT INTO ProductLevel VALUES (901, 'T1', 'Test One'), (902, 'T2', 'Test Two'), (903, 'T3', 'Hidden');" &
            "INSERT INTO StaffRoleAccess VALUES (9, 901), (9, 1), (9, 902), (8, 902), (8, 903);" &
            "INSERT INTO MaterialGroup VALUES (901, 'TG Kitchen', 0), (902, 'TG Bar', 0), (903, 'TG Gone', 1);" &
            "INSERT INTO MaterialDept VALUES (901, 901, 'TD Sauce', 0), (902, 901, 'TD Meat', 0), (903, 902, 'TD Syrup', 0), (904, 903, 'TD Gone', 0);" &
            "INSERT INTO Materials VALUES (901, 901, 'TM1', 'Paste', 'kg', 1, 0), (902, 902, 'TM2', 'Ball', 'pc', 1, 0)," &
            " (903, 903, 'TM3', 'Syrup', 'l', 1, 0), (904, 904, 'TM4', 'Old', 'kg', 1, 0);" &
            "INSERT INTO Prefinish (ProductLevelID, MaterialID, PrefinishDate, Amount) VALUES " &
            "(901, 901, '{0}-03-01', 1), (901, 901, '{0}-03-31 23:59', 2), (901, 901, '{0}-02-28 23:00', 4), (901, 901, '{0}-04-01', 8)," &
            " (901, 902, '{0}-03-15 23:30', 16), (901, 903, '{0}-03-15 10:00', 32), (902, 901, '{0}-03-10', 64);"
        Using cnn As New MySqlConnection("server=127.0.0.1;database=prefinish;user id=backoffice;password=backoffice;SslMode=None")
            cnn.Open()
            Call New MySqlCommand(String.Format(sql, Y), cnn).ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' HttpClient follows the sign-in redirect, so the result is the report page. With url given,
    ''' that url is then fetched with the signed-in cookies.
    ''' </summary>
    Private Function SignIn(ByVal role As Integer, Optional ByVal url As String = Nothing) As String
        Dim html As String = Client.GetStringAsync(Site & "signin.axd?role=" & role).Result
        Return If(url Is Nothing, html, Client.GetStringAsync(url).Result)
    End Function

    ''' <summary>
    ''' Posts the form back as a browser would, with the given fields changed.
    ''' </summary>
    Private Function Post(ByVal html As String, ByVal changes As Dictionary(Of String, String), Optional ByVal url As String = Nothing) As HttpResponseMessage
        ' The postback is rebuilt from the page: hidden fields with decoded values, each select's
        ' selected or first option, and the checked period radio. Changes are applied last, so
        ' they override these.
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""(\w+)""(.*?)</select>", RegexOptions.Singleline)
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "selected=""selected"" value=""([^""]*)""")
            ' A select with no option marked selected posts its first option, as a browser does.
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "value=""([^""]*)""")
            form(m.Groups(1).Value) = opt.Groups(1).Value
        Next
        form("period") = Regex.Match(html, "name=""period"" value=""(\w+)"" checked").Groups(1).Value
        For Each change In changes
            form(change.Key) = change.Value
        Next
        ' Posting back to url keeps the query string that the page was opened with.
        Return Client.PostAsync(If(url, Page), New FormUrlEncodedContent(form)).Result
    End Function

    Private Function View(ByVal html As String, ByVal changes As Dictionary(Of String, String), Optional ByVal url As String = Nothing) As String
        ' Posting the View button's name as a field makes the page treat the postback as a click
        ' on that button.
        changes("cmdDisplayReport") = "View"
        Return Post(html, changes, url).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' The report's rows as "cell|cell|...".
    ''' </summary>
    Private Shared Function Rows(ByVal html As String) As List(Of String)
        Dim result As New List(Of String)
        ' Only rows inside the ResultData div count. Each row's cells are joined with |, after
        ' tags such as the material link are stripped.
        For Each row As Match In Regex.Matches(Regex.Match(html, "<div id=""ResultData"">(.*?)</div>", RegexOptions.Singleline).Value, "<tr[^>]*>(.*?)</tr>")
            result.Add(String.Join("|", Regex.Matches(row.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>").Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", ""))))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Takes alternating name and value arguments; an odd count fails on the last pair.
    ''' </summary>
    Private Shared Function Fields(ByVal ParamArray pairs() As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            result(pairs(i)) = pairs(i + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Lists a combo's option texts joined with |, marking the selected one with *, for example *Z1
    ''' - Head Office.
    ''' </summary>
    Private Shared Function Options(ByVal html As String, ByVal combo As String) As String
        Dim list As String = Regex.Match(html, "id=""" & combo & """>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return String.Join("|", Regex.Matches(list, "<option (selected=""selected"" )?value=""\d+"">([^<]*)").Select(Function(m) If(m.Groups(1).Success, "*", "") & m.Groups(2).Value))
    End Function

    <Fact>
    Public Sub OpenPage_ShowsTheRolesShopsGroupsDepartmentsDatesAndCaptions()
        Dim html As String = SignIn(9)
        ' Role 9 reaches shops 901, 1 and 902, listed by code, and shop 1 is preselected.
        Assert.Equal("T1 - Test One|T2 - Test Two|*Z1 - Head Office", Options(html, "cboShopInfo"))
        Assert.StartsWith("*---- All Group ----|", Options(html, "cboMaterialGroup"))
        Assert.Contains("|TG Bar|TG Kitchen", Options(html, "cboMaterialGroup"))
        ' Group 903 is flagged deleted, so it stays out of the list.
        Assert.DoesNotContain("TG Gone", Options(html, "cboMaterialGroup"))
        Assert.Contains("TD Meat|TD Sauce|TD Syrup", Options(html, "cboMaterialDept"))
        Assert.Contains("*" & Date.Today.ToString("MMMM", Globalization.CultureInfo.GetCultureInfo("en-US")), Options(html, "cboMonthlyMonth"))
        ' The day combo always offers 31 days, whatever the month.
        Assert.Equal(31, Options(html, "cboRangeEndDay").Split("|"c).Length)
        Assert.Contains(">Prefinish By Material Report<", html)
        Assert.Contains("value=""View""", html)
    End Sub

    <Fact>
    Public Sub OpenPage_WithoutShopOne_PreselectsTheFirstOfTheRolesShops()
        ' Role 8 lacks shop 1, so the first of its shops by code is preselected.
        Assert.Equal("*T2 - Test Two|T3 - Hidden", Options(SignIn(8), "cboShopInfo"))
    End Sub

    <Fact>
    Public Sub OpenPage_NotSignedIn_IsDenied()
        ' A new client without the sign-in cookie gets the denial text and no shop combo.
        Dim html As String = Client.GetStringAsync(Page).Result
        Assert.Contains(">Access Denied<", html)
        Assert.DoesNotContain("cboShopInfo", html)
    End Sub

    <Fact>
    Public Sub PickGroup_RefillsTheDepartments()
        ' Naming the group combo in __EVENTTARGET acts like its autopostback. Group 901 then
        ' leaves only its departments, after the all option, which is not starred.
        Dim html As String = Post(SignIn(9), Fields("__EVENTTARGET", "cboMaterialGroup", "cboMaterialGroup", "901")).Content.ReadAsStringAsync().Result
        Assert.Equal("---- All Dept ----|TD Meat|TD Sauce", Options(html, "cboMaterialDept"))
    End Sub

    <Fact>
    Public Sub View_Month_ShowsEachMaterialsTotalOfThatMonthOnly()
        ' For March of Y at shop 901, Paste totals 1 + 2 = 3, leaving out February 28 (4), April 1
        ' (8) and shop 902's 64.
        Dim html As String = View(SignIn(9), Fields("cboShopInfo", "901", "cboMonthlyMonth", "3", "cboMonthlyYear", Y))
        Assert.Equal({"Code|Material|Unit|Amount", "TM1|Paste|kg|3.00", "TM2|Ball|pc|16.00", "TM3|Syrup|l|32.00"}, Rows(html))
        Assert.Contains(">Prefinish By Material : T1 - Test One (March " & Y & ")<", html)
        Assert.Matches(">Report created on \d\d \w+ \d{4} \d\d:\d\d:\d\d<", html)
    End Sub

    <Fact>
    Public Sub View_DateRangeByDate_CoversTheFirstAndLastDaysWholeAndSplitsByDate()
        ' A browser posts "on" for a ticked checkbox.
        Dim html As String = View(SignIn(9), Fields("cboShopInfo", "901", "period", "optDateRange", "chkDisplayByDate", "on",
            "cboRangeStartDay", "1", "cboRangeStartMonth", "3", "cboRangeStartYear", Y, "cboRangeEndDay", "31", "cboRangeEndMonth", "3", "cboRangeEndYear", Y))
        ' Day 31 counts whole, including 23:59. Paste's 1 and 2 fall on separate date rows, and
        ' the 15th lists Ball before Syrup by group.
        Assert.Equal({"Date|Code|Material|Unit|Amount", Y & "-03-01|TM1|Paste|kg|1.00", Y & "-03-15|TM2|Ball|pc|16.00",
            Y & "-03-15|TM3|Syrup|l|32.00", Y & "-03-31|TM1|Paste|kg|2.00"}, Rows(html))
        Assert.Contains(" By Date : T1 - Test One (01 March " & Y & "-31 March " & Y & ")<", html)
    End Sub

    <Fact>
    Public Sub View_GroupAndDepartment_LeaveOutTheOthers()
        ' Group 901 is picked by postback first, so department 902 is in the refilled combo.
        Dim picked As String = Post(SignIn(9), Fields("__EVENTTARGET", "cboMaterialGroup", "cboMaterialGroup", "901")).Content.ReadAsStringAsync().Result
        Dim month As Dictionary(Of String, String) = Fields("cboShopInfo", "901", "cboMonthlyMonth", "3", "cboMonthlyYear", Y)
        ' Group 901 leaves out Syrup, which belongs to group 902.
        Assert.Equal({"Code|Material|Unit|Amount", "TM1|Paste|kg|3.00", "TM2|Ball|pc|16.00"}, Rows(View(picked, month)))
        month("cboMaterialDept") = "902"
        Assert.Equal({"Code|Material|Unit|Amount", "TM2|Ball|pc|16.00"}, Rows(View(picked, month)))
    End Sub

    <Fact>
    Public Sub View_QueryStringDates_OverrideTheCombosAndEndBeforeToDate()
        ' The query string dates replace the combos. From 15 March to 1 April, Paste counts only
        ' the 2 of March 31: March 1's 1 is before the start and April 1's 8 is not before toDate.
        Dim url As String = Page & "?fromDate=" & Y & "-03-15&toDate=" & Y & "-04-01"
        Dim html As String = View(SignIn(9, url), Fields("cboShopInfo", "901"), url)
        Assert.Equal({"Code|Material|Unit|Amount", "TM1|Paste|kg|2.00", "TM2|Ball|pc|16.00", "TM3|Syrup|l|32.00"}, Rows(html))
        Assert.Contains("(15 March " & Y & "-01 April " & Y & ")<", html)
        url = Page & "?fromDate=x&toDate=" & Y & "-04-01"
        ' An unparsable fromDate gives the date error.
        Assert.Contains(">Invalid Select Date<", View(SignIn(9, url), Fields(), url))
    End Sub

    <Fact>
    Public Sub View_ImpossibleDate_SaysInvalidSelectDate()
        ' 31 February cannot exist, so the page shows the error and no report rows.
        Dim html As String = View(SignIn(9), Fields("period", "optDateRange", "cboRangeStartDay", "31", "cboRangeStartMonth", "2"))
        Assert.Contains(">Invalid Select Date<", html)
        Assert.Empty(Rows(html))
    End Sub

    <Fact>
    Public Sub Export_SendsTheLastViewedReportAsAnExcelFile()
        Dim viewed As String = View(SignIn(9), Fields("cboShopInfo", "901", "cboMonthlyMonth", "3", "cboMonthlyYear", Y))
        ' Export is a postback of cmdExportData on the page that has just shown the report.
        Dim file As HttpResponseMessage = Post(viewed, Fields("__EVENTTARGET", "cmdExportData"))
        Assert.Equal("attachment", file.Content.Headers.ContentDisposition.DispositionType)
        ' The file name is the report name followed by eight-digit and six-digit date and time
        ' stamps.
        Assert.Matches("^PrefinishByMaterial\d{8}_\d{6}\.xls$", file.Content.Headers.ContentDisposition.FileName)
        Assert.Equal("utf-8", file.Content.Headers.ContentType.CharSet)
        Dim body As String = file.Content.ReadAsStringAsync().Result
        ' The stylesheet's rules are inlined in the file's style element, so table.report shows in
        ' the body.
        Assert.Contains("table.report {", body)
        Assert.Contains(">Prefinish By Material : T1 - Test One (March " & Y & ")<", body)
        Assert.Contains(">Report created on ", body)
        Assert.Contains("<td>TM2</td><td>Ball</td><td>pc</td><td align=""right"">16.00</td>", body)

        ' A View that fails on its date leaves nothing for the export.
        Dim failed As String = View(viewed, Fields("period", "optDateRange", "cboRangeStartDay", "31", "cboRangeStartMonth", "2"))
        Assert.DoesNotContain("<table", Post(failed, Fields("__EVENTTARGET", "cmdExportData")).Content.ReadAsStringAsync().Result)
    End Sub
End Class
