Imports System.Net
Imports System.Net.Http
Imports MySql.Data.MySqlClient

''' <summary>
''' Drives the page served by start.sh as a browser does, with rows of its own (IDs from 901, roles
''' 8 and 9) in the site's database.
''' </summary>
Public Class ReportPageTests
    Private Shared ReadOnly Site As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/"
    Private Shared ReadOnly Page As String = Site & "LinkOtherSystemReports/report_prefinish.aspx"
    Private Shared ReadOnly Y As Integer = Date.Today.Year - 1
    Private ReadOnly Client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer})

    Public Sub New()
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

    Private Function SignIn(ByVal role As Integer, Optional ByVal url As String = Nothing) As String
        Dim html As String = Client.GetStringAsync(Site & "signin.axd?role=" & role).Result
        Return If(url Is Nothing, html, Client.GetStringAsync(url).Result)
    End Function

    ''' <summary>
    ''' Posts the form back as a browser would, with the given fields changed.
    ''' </summary>
    Private Function Post(ByVal html As String, ByVal changes As Dictionary(Of String, String), Optional ByVal url As String = Nothing) As HttpResponseMessage
        Dim form As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(html, "<input type=""hidden"" name=""(\w+)"" id=""\w+"" value=""([^""]*)""")
            form(m.Groups(1).Value) = WebUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For Each m As Match In Regex.Matches(html, "<select name=""(\w+)""(.*?)</select>", RegexOptions.Singleline)
            Dim opt As Match = Regex.Match(m.Groups(2).Value, "selected=""selected"" value=""([^""]*)""")
            If Not opt.Success Then opt = Regex.Match(m.Groups(2).Value, "value=""([^""]*)""")
            form(m.Groups(1).Value) = opt.Groups(1).Value
        Next
        form("period") = Regex.Match(html, "name=""period"" value=""(\w+)"" checked").Groups(1).Value
        For Each change In changes
            form(change.Key) = change.Value
        Next
        Return Client.PostAsync(If(url, Page), New FormUrlEncodedContent(form)).Result
    End Function

    Private Function View(ByVal html As String, ByVal changes As Dictionary(Of String, String), Optional ByVal url As String = Nothing) As String
        changes("cmdDisplayReport") = "View"
        Return Post(html, changes, url).Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>
    ''' The report's rows as "cell|cell|...".
    ''' </summary>
    Private Shared Function Rows(ByVal html As String) As List(Of String)
        Dim result As New List(Of String)
        For Each row As Match In Regex.Matches(Regex.Match(html, "<div id=""ResultData"">(.*?)</div>", RegexOptions.Singleline).Value, "<tr[^>]*>(.*?)</tr>")
            result.Add(String.Join("|", Regex.Matches(row.Groups(1).Value, "<t[dh][^>]*>(.*?)</t[dh]>").Select(Function(c) Regex.Replace(c.Groups(1).Value, "<[^>]+>", ""))))
        Next
        Return result
    End Function

    Private Shared Function Options(ByVal html As String, ByVal combo As String) As String
        Dim list As String = Regex.Match(html, "id=""" & combo & """>(.*?)</select>", RegexOptions.Singleline).Groups(1).Value
        Return String.Join("|", Regex.Matches(list, "<option (selected=""selected"" )?value=""\d+"">([^<]*)").Select(Function(m) If(m.Groups(1).Success, "*", "") & m.Groups(2).Value))
    End Function

    <Fact>
    Public Sub OpenPage_ShowsTheRolesShopsGroupsDepartmentsDatesAndCaptions()
        Dim html As String = SignIn(9)
        Assert.Equal("T1 - Test One|T2 - Test Two|*Z1 - Head Office", Options(html, "cboShopInfo"))
        Assert.StartsWith("*---- All Group ----|", Options(html, "cboMaterialGroup"))
        Assert.Contains("|TG Bar|TG Kitchen", Options(html, "cboMaterialGroup"))
        Assert.DoesNotContain("TG Gone", Options(html, "cboMaterialGroup"))
        Assert.Contains("TD Meat|TD Sauce|TD Syrup", Options(html, "cboMaterialDept"))
        Assert.Contains("*" & Date.Today.ToString("MMMM", Globalization.CultureInfo.GetCultureInfo("en-US")), Options(html, "cboMonthlyMonth"))
        Assert.Equal(31, Options(html, "cboRangeEndDay").Split("|"c).Length)
        Assert.Contains(">Prefinish By Material Report<", html)
        Assert.Contains("value=""View""", html)
    End Sub

    <Fact>
    Public Sub OpenPage_WithoutShopOne_PreselectsTheFirstOfTheRolesShops()
        Assert.Equal("*T2 - Test Two|T3 - Hidden", Options(SignIn(8), "cboShopInfo"))
    End Sub

    <Fact>
    Public Sub OpenPage_NotSignedIn_IsDenied()
        Dim html As String = Client.GetStringAsync(Page).Result
        Assert.Contains(">Access Denied<", html)
        Assert.DoesNotContain("cboShopInfo", html)
    End Sub

    <Fact>
    Public Sub PickGroup_RefillsTheDepartments()
        Dim html As String = Post(SignIn(9), New Dictionary(Of String, String) From {{"__EVENTTARGET", "cboMaterialGroup"}, {"cboMaterialGroup", "901"}}).Content.ReadAsStringAsync().Result
        Assert.Equal("---- All Dept ----|TD Meat|TD Sauce", Options(html, "cboMaterialDept"))
    End Sub
End Class
