Imports System.Text.RegularExpressions

''' <summary>
''' A browser in miniature: keeps the SessionKey cookie and posts forms with their hidden fields.
''' </summary>
Public Class Browser
    ''' <summary>
    ''' Holds the last SessionKey cookie the server set; Open sends it with every request until it
    ''' is replaced.
    ''' </summary>
    Public SessionKey As String

    ''' <summary>
    ''' Without dctFields this is a plain GET. With dctFields it posts a form: it first GETs the
    ''' same page and copies every hidden input into the fields, so the WebForms state fields travel
    ''' with the post.
    ''' </summary>
    Public Function Open(strPath As String, Optional dctFields As Dictionary(Of String, String) = Nothing) As HttpResponseMessage
        Dim hrm As New HttpRequestMessage(If(dctFields Is Nothing, HttpMethod.Get, HttpMethod.Post), strPath)
        If dctFields IsNot Nothing Then
            ' The GET also goes through Open, so it carries the current cookie and may itself
            ' replace SessionKey before the post.
            Dim strPage = Open(strPath).Content.ReadAsStringAsync().Result
            ' The pattern expects the attribute order type, name, id, value; the values are
            ' HTML-decoded because the page escapes them.
            For Each m As Match In Regex.Matches(strPage, "<input type=""hidden"" name=""([^""]+)"" id=""[^""]*"" value=""([^""]*)""")
                dctFields(m.Groups(1).Value) = Net.WebUtility.HtmlDecode(m.Groups(2).Value)
            Next
            hrm.Content = New FormUrlEncodedContent(dctFields)
        End If
        If SessionKey IsNot Nothing Then hrm.Headers.Add("Cookie", "SessionKey=" & SessionKey)
        Dim hrmResp As HttpResponseMessage
        Using hc = NewClient()
            hrmResp = hc.SendAsync(hrm).Result
        End Using
        Dim astrCookies As IEnumerable(Of String) = Nothing
        If hrmResp.Headers.TryGetValues("Set-Cookie", astrCookies) Then
            ' Takes the text between "SessionKey=" (11 characters) and the first ";", so
            ' "SessionKey=ab12; path=/" gives "ab12".
            For Each strCookie In astrCookies.Where(Function(c) c.StartsWith("SessionKey="))
                SessionKey = strCookie.Substring(11).Split(";"c)(0)
            Next
        End If
        Return hrmResp
    End Function

    Public Function Login(strUsername As String, strPassword As String) As HttpResponseMessage
        ' The field names carry the master-page prefix of the login controls; including butLogin
        ' makes the post count as a click on that button.
        Return Open("Login.aspx", New Dictionary(Of String, String) From {
            {"ctl00$body$txtUsername", strUsername}, {"ctl00$body$txtPassword", strPassword}, {"ctl00$body$butLogin", "Login"}})
    End Function

    Public Function Html(strPath As String) As String
        Return Open(strPath).Content.ReadAsStringAsync().Result
    End Function
End Class

Public Class PageTests

    Public Shared Function CreateUser(strUsername As String, strPassword As String) As DBUser
        ' A GUID suffix keeps each username unique across runs, and the returned user holds the
        ' full name.
        Return InProcess.Run(Function() UserManager.CreateNewUserAsync(strUsername & Guid.NewGuid().ToString("N"), strPassword).Result)
    End Function

    <Fact>
    Public Sub SignInShowsTheUserMenuAndLogoutSignsOut()
        Dim dbu = CreateUser("pageuser", "secret")
        Dim b As New Browser()
        ' The first visit gets a session key issued before any sign-in.
        b.Html("Login.aspx")
        Dim strKeyBeforeSignIn = b.SessionKey
        Dim hrm = b.Login(dbu.Username, "secret")
        Assert.Equal(HttpStatusCode.Found, hrm.StatusCode)
        ' The client follows no redirects, so the 302 and its target can be read.
        Assert.Equal("/", hrm.Headers.Location.OriginalString)
        Assert.Equal(64, b.SessionKey.Length)
        ' Signing in renews the key: the one held before it stays signed out.
        Assert.NotEqual(strKeyBeforeSignIn, b.SessionKey)
        ' A second browser that holds the pre-sign-in key still sees the Login entry.
        Assert.Contains("title=""Login""", New Browser With {.SessionKey = strKeyBeforeSignIn}.Html("Login.aspx"))

        Dim strPage = b.Html("Login.aspx")
        Assert.Contains(">" & dbu.Username & "<img", strPage)
        Assert.Contains("title=""Logout""", strPage)
        Assert.DoesNotContain("title=""Login""", strPage)

        ' Logout clears the session's user and redirects to the start page.
        hrm = b.Open("Logout.aspx")
        Assert.Equal(HttpStatusCode.Found, hrm.StatusCode)
        strPage = b.Html("Login.aspx")
        Assert.Contains("title=""Login""", strPage)
        Assert.DoesNotContain(dbu.Username, strPage)
    End Sub

    <Fact>
    Public Sub WrongPasswordShowsTheErrorAndSignsNoOneIn()
        Dim dbu = CreateUser("wrongpass", "secret")
        Dim b As New Browser()
        Dim hrm = b.Login(dbu.Username, "not the password")
        ' A failed sign-in renders the page again with 200 instead of redirecting.
        Assert.Equal(HttpStatusCode.OK, hrm.StatusCode)
        Assert.Contains("Invalid username or password</span>", hrm.Content.ReadAsStringAsync().Result)
        Assert.Contains("title=""Login""", b.Html("Login.aspx"))
    End Sub

    <Fact>
    Public Sub TestPageAddIssuesATicket()
        ' The post is made without signing in; sending butAdd as a field makes it the clicked
        ' button.
        Dim strPage = New Browser().Open("TestPage.aspx", New Dictionary(Of String, String) From {{"butAdd", "Add"}}).Content.ReadAsStringAsync().Result
        Dim strTicket = Regex.Match(strPage, "<span id=""lblNewTicket"">(\d\d)</span>").Groups(1).Value
        Assert.Matches("^\d\d$", strTicket)
        Dim jt = Api("GET", "api/queue/list", strToken:=SignIn("PageChecker"))
        ' Tickets from this page are created under the name WebTestClient.
        Assert.Contains(jt("InQueue"), Function(q) q("TicketNumber").ToString() = strTicket AndAlso q("CreatedBy").ToString() = "WebTestClient")
    End Sub

    <Fact>
    Public Sub UserAccountsCheckPasswordsAndDelete()
        Dim dbu = CreateUser("account", "secret")
        ' All the checks share one request context; a wrong password and an unknown user both give
        ' Nothing rather than an error.
        InProcess.Run(Function()
                          Assert.Equal(dbu.ID, UserManager.CheckPasswordAsync(dbu.Username, "secret").Result.ID)
                          Assert.Null(UserManager.CheckPasswordAsync(dbu.Username, "wrong").Result)
                          Assert.Null(UserManager.CheckPasswordAsync("nobody" & Guid.NewGuid().ToString(), "secret").Result)
                          ' Run needs a value back, so the Boolean from Wait is returned.
                          Return UserManager.DeleteUserAsync(dbu.ID).Wait(TimeSpan.FromSeconds(30))
                      End Function)
        Assert.False(InProcess.Run(Function() Database.Instance.Users.Any(Function(u) u.ID = dbu.ID)))
    End Sub

    <Fact>
    Public Sub AnExpiredSessionIsReplaced()
        Dim dbu = CreateUser("expired", "secret")
        Dim b As New Browser()
        b.Login(dbu.Username, "secret")
        Dim strOldKey = b.SessionKey
        InProcess.Run(Function()
                          ' Moving the expiry a minute into the past makes the next request treat
                          ' the session as expired.
                          Database.Instance.Sessions.Single(Function(s) s.SessionKey = strOldKey).SessionExpiryUTC = DateTime.UtcNow.AddMinutes(-1)
                          Return Database.Instance.SaveChanges()
                      End Function)
        Assert.Contains("title=""Login""", b.Html("Login.aspx"))
        ' The server issues a new key for the browser and removes the old session row.
        Assert.NotEqual(strOldKey, b.SessionKey)
        Assert.False(InProcess.Run(Function() Database.Instance.Sessions.Any(Function(s) s.SessionKey = strOldKey)))
    End Sub
End Class
