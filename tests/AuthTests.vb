''' <summary>
''' Checks the bearer-token lifecycle. Refresh swaps a token for a new one and ends the old one, and
''' each client name holds one token at a time. A token that is missing, unknown or expired is
''' refused. The last test shortens the lifetime through the TokenExpiry Config row and deletes that
''' row in its Finally block, so later tests get the default again.
''' </summary>
Public Class AuthTests

    <Fact>
    Public Sub RefreshGivesNewTokenAndEndsTheOldOne()
        Dim jtAuth = Api("POST", "api/auth", New With {.ClientName = "RefreshClient", .Key = AccessKey})
        Dim jt = Api("POST", "api/auth/refresh", New With {.BearerToken = jtAuth("BearerToken").ToString()})
        Assert.True(jt("Success").Value(Of Boolean)())
        Assert.NotEqual(jtAuth("BearerToken").ToString(), jt("BearerToken").ToString())
        ' The refreshed token must expire later than the first one did.
        Assert.True(jt("BearerTokenExpiryUtc").Value(Of DateTime)() > jtAuth("BearerTokenExpiryUtc").Value(Of DateTime)())
        ' The old token is refused on a protected endpoint as soon as the refresh succeeds.
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/queue/list", strToken:=jtAuth("BearerToken").ToString()).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/queue/list", strToken:=jt("BearerToken").ToString()).StatusCode)

        jt = Api("POST", "api/auth/refresh", New With {.BearerToken = "unknown"})
        Assert.False(jt("Success").Value(Of Boolean)())
        Assert.Equal("Invalid key", jt("ErrorMessage").ToString())
    End Sub

    <Fact>
    Public Sub SigningInAgainReplacesTheClientsToken()
        ' Tokens are held per ClientName, so the second sign-in under the same name ends the first
        ' token.
        Dim strFirst = SignIn("SameClient")
        Dim strSecond = SignIn("SameClient")
        Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/queue/list", strToken:=strFirst).StatusCode)
        Assert.Equal(HttpStatusCode.OK, Send("GET", "api/queue/list", strToken:=strSecond).StatusCode)
    End Sub

    <Fact>
    Public Sub MissingOrExpiredTokenIsRefused()
        Dim hrm = Send("GET", "api/queue/list")
        Assert.Equal(HttpStatusCode.Unauthorized, hrm.StatusCode)
        ' The body is a JSON string, so its quotes are part of the expected text.
        Assert.Equal("""Auth failed""", hrm.Content.ReadAsStringAsync().Result)

        ' A Config row sets the token lifetime; a value that fails to parse leaves five minutes.
        SetConfig("TokenExpiry", "soon")
        Dim dtmExpiry = Api("POST", "api/auth", New With {.ClientName = "ExpiryA", .Key = AccessKey})("BearerTokenExpiryUtc").Value(Of DateTime)().ToUniversalTime()
        ' The range of 4.9 to 5.1 minutes allows six seconds either way around the five-minute
        ' default.
        Assert.InRange(dtmExpiry, DateTime.UtcNow.AddMinutes(4.9), DateTime.UtcNow.AddMinutes(5.1))
        SetConfig("TokenExpiry", "00:00:02")
        Try
            ' Both sign in with a two-second lifetime; one token is then refreshed and the other
            ' is used on an endpoint, so both paths must reject expiry.
            Dim strRefreshed = SignIn("ExpiryA")
            Dim strValidated = SignIn("ExpiryB")
            ' 2.5 seconds is half a second past the lifetime.
            Threading.Thread.Sleep(2500)
            Assert.Equal("Invalid key", Api("POST", "api/auth/refresh", New With {.BearerToken = strRefreshed})("ErrorMessage").ToString())
            Assert.Equal(HttpStatusCode.Unauthorized, Send("GET", "api/queue/list", strToken:=strValidated).StatusCode)
            ' Both expired rows are gone.
            Assert.Equal(0, InProcess.Run(Function() Database.Instance.AuthenticatedClients.Count(Function(c) c.ClientName = "ExpiryA" OrElse c.ClientName = "ExpiryB")))
        Finally
            ' Deleting the row restores the default for later tests, even when an assertion above
            ' failed.
            SetConfig("TokenExpiry", Nothing)
        End Try
    End Sub
End Class
