''' <summary>
''' Checks the health endpoint and bearer-token sign-in over HTTP. It also calls the health
''' controller once in this process with an unreachable database.
''' </summary>
Public Class ApiTests

    <Fact>
    Public Sub HealthAnswersTrue()
        Assert.Equal(True, Api("GET", "api/test").Value(Of Boolean)())
    End Sub

    <Fact>
    Public Sub HealthAnswersFalseWhenTheDatabaseCannotBeRead()
        Dim strConnection = InProcess.Settings("ConnectionString").ToString()
        ' Only this process's setting changes, so the running server is untouched; "port=N"
        ' becomes "port=1N", pointing at a port with no database.
        InProcess.Settings("ConnectionString") = strConnection.Replace("port=", "port=1")
        Try
            Dim result = InProcess.Run(Function() New TestApiController().Test())
            ' The controller reports the failure as a false JsonResult rather than throwing.
            Assert.False(CType(result, Web.Http.Results.JsonResult(Of Boolean)).Content)
        Finally
            InProcess.Settings("ConnectionString") = strConnection
        End Try
    End Sub

    <Fact>
    Public Sub SignInGivesTokenAndExpiry()
        Dim dtmBefore = DateTime.UtcNow
        Dim jt = Api("POST", "api/auth", New With {.ClientName = "SignInClient", .Key = AccessKey})
        Assert.True(jt("Success").Value(Of Boolean)())
        Assert.Equal(64, jt("BearerToken").ToString().Length)
        ' The default TokenExpiry is five minutes.
        Dim dtmExpiry = jt("BearerTokenExpiryUtc").Value(Of DateTime)().ToUniversalTime()
        ' The window runs from five minutes after the request to five minutes after the answer,
        ' with five seconds of slack either side.
        Assert.InRange(dtmExpiry, dtmBefore.AddMinutes(5).AddSeconds(-5), DateTime.UtcNow.AddMinutes(5).AddSeconds(5))

        ' A wrong key still gets a JSON answer with Success false and a message, not an HTTP error
        ' code.
        jt = Api("POST", "api/auth", New With {.ClientName = "SignInClient", .Key = "wrong"})
        Assert.False(jt("Success").Value(Of Boolean)())
        Assert.Equal("Invalid key", jt("ErrorMessage").ToString())
    End Sub
End Class
