''' <summary>
''' Drives the login page over HTTP against a local server and checks outcomes directly in the pos
''' MySQL database. Post replays the page's hidden __ fields scraped from a fresh GET, so each
''' submission carries current page state, while Sql seeds and reads tables between requests.
''' Redirects and cookies are turned off so each test sees the raw 302 Location and Set-Cookie
''' headers. Tests share and change the same database tables.
''' </summary>
Public Class LoginTests
    Const Site As String = "http://127.0.0.1:8080/login.aspx"
    Shared ReadOnly Http As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False, .UseCookies = False})

    ''' <summary>
    ''' Opens a fresh connection per call and returns the first column of the first row as text,
    ''' giving "" when there is no row or the value is null.
    ''' </summary>
    Shared Function Sql(ByVal text As String, ByVal ParamArray values() As Object) As String
        Using cnn As New MySqlConnection("server=127.0.0.1;database=pos;uid=pos;pwd=pos")
            cnn.Open()
            Dim cmd As New MySqlCommand(text, cnn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return Convert.ToString(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Always logs in as admin, with language 0 and shop 1 by default; the hidden-field regex
    ''' requires name before id with identical values, matching the page's attribute order.
    ''' </summary>
    Shared Function Post(ByVal pwd As String, Optional ByVal lang As String = "0", Optional ByVal shop As String = "1", Optional ByVal query As String = "") As HttpResponseMessage
        Dim form As New Dictionary(Of String, String) From {{"txtUsr", "admin"}, {"txtPwd", pwd}, {"ddlLanguage", lang}, {"shopid", shop}, {"btnLogIn", "Log In"}}
        For Each m As Match In Regex.Matches(Http.GetStringAsync(Site & query).Result, "name=""(__\w+)"" id=""\1"" value=""([^""]*)""")
            form(m.Groups(1).Value) = m.Groups(2).Value
        Next
        Return Http.PostAsync(Site & query, New FormUrlEncodedContent(form)).Result
    End Function

    ''' <summary>
    ''' Checking Contains first avoids GetValues throwing when no Set-Cookie header is present.
    ''' </summary>
    Shared Function HasAuthCookie(ByVal res As HttpResponseMessage) As Boolean
        Return res.Headers.Contains("Set-Cookie") AndAlso res.Headers.GetValues("Set-Cookie").Any(Function(c) c.Contains("AUTH="))
    End Function

    <Fact>
    Public Sub PageShowsShopAndAvailableLanguages()
        Dim page As String = Http.GetStringAsync(Site).Result
        Assert.Contains("id=""txtShop"" type=""text"" readonly=""readonly"" value=""" & Sql("SELECT InventoryName FROM inventoryview WHERE InventoryID=1") & """", page)
        Assert.Contains("id=""shopid"" type=""hidden"" value=""1""", page)
        Dim options = Regex.Matches(page, "<option[^>]*value=""(\d+)"">").Select(Function(m) m.Groups(1).Value)
        Assert.Equal("0," & Sql("SELECT GROUP_CONCAT(LangID ORDER BY LangID) FROM language WHERE IsAvailable=1"), String.Join(",", options))
    End Sub

    <Fact>
    Public Sub RightPasswordRedirectsWithStaffQueryAndCookie()
        Dim res = Post("admin")
        Assert.Equal(Net.HttpStatusCode.Found, res.StatusCode)
        Assert.EndsWith("?LangID=2&StaffRoleID=1&StaffID=1&InvenID=1", res.Headers.Location.ToString())
        Assert.True(HasAuthCookie(res))
        ' Posting language 1 yields LangID=1 in the redirect, whereas the default 0 gave LangID=2
        ' above.
        Assert.EndsWith("?LangID=1&StaffRoleID=1&StaffID=1&InvenID=1", Post("admin", "1").Headers.Location.ToString())
        ' ReturnUrl decodes to /index.aspx?a=1, so the staff query is appended after its existing
        ' query with &.
        Assert.EndsWith("/index.aspx?a=1&LangID=2&StaffRoleID=1&StaffID=1&InvenID=1", Post("admin", query:="?ReturnUrl=%2findex.aspx%3fa%3d1").Headers.Location.ToString())
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsInvalidCredentials()
        Dim res = Post("wrong")
        Assert.Contains("Invalid credentials", res.Content.ReadAsStringAsync().Result)
        Assert.False(HasAuthCookie(res))
    End Sub

    <Fact>
    Public Sub UnknownShopAlerts()
        Assert.Contains("Shop not found", Post("admin", "0", "0").Content.ReadAsStringAsync().Result)
    End Sub

    <Fact>
    Public Sub PastEstimateDateEmptiesForecastTables()
        Dim tables() As String = {"Zenvovex_forecast", "Zenvovex_EstimatePurchase", "Zenvovex_EstimatePurchaseByUnitSetting"}
        ' days 1 sets the estimate date to tomorrow, and -1 to yesterday; after login the three
        ' tables must keep rows only for the future date.
        For Each days As Integer In {1, -1}
            Sql("DELETE FROM Zenvovex_ConfigEstimateDate; INSERT INTO Zenvovex_ConfigEstimateDate VALUES (@p0)", Date.Today.AddDays(days))
            For Each t As String In tables
                Sql("INSERT INTO " & t & " VALUES (1)")
            Next
            Post("admin")
            For Each t As String In tables
                Assert.Equal(days > 0, CInt(Sql("SELECT COUNT(*) FROM " & t)) > 0)
            Next
        Next
    End Sub

    <Fact>
    Public Sub SignInReleasesOnlyThatStaffsHeldDocuments()
        Dim tables() As String = {"currentstaffaccessdocument", "currentstaffaccessdocumentbatch"}
        For Each t As String In tables
            ' Seeds rows for staff 1 and staff 2, so an admin login must delete only StaffID 1,
            ' leaving "2" in each table.
            Sql("DELETE FROM " & t & "; INSERT INTO " & t & " VALUES (1, 1), (2, 2)")
        Next
        Post("admin")
        For Each t As String In tables
            Assert.Equal("2", Sql("SELECT GROUP_CONCAT(StaffID) FROM " & t))
        Next
    End Sub
End Class
