''' <summary>
''' The program under test, as test.sh starts it: its address and helpers to call it over HTTP.
''' </summary>
Public Module Server
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("LQ_BASE_URL"), "http://127.0.0.1:8081/")
    Public Const AccessKey As String = "ChangeThisAccessKey"

    Public Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(BaseUrl)}
    End Function

    Public Function Send(strMethod As String, strPath As String, Optional objBody As Object = Nothing, Optional strToken As String = Nothing) As HttpResponseMessage
        Dim hrm As New HttpRequestMessage(New HttpMethod(strMethod), strPath)
        If objBody IsNot Nothing Then hrm.Content = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(objBody), Text.Encoding.UTF8, "application/json")
        If strToken IsNot Nothing Then hrm.Headers.Add("Authorization", "Bearer " & strToken)
        Using hc = NewClient()
            Return hc.SendAsync(hrm).Result
        End Using
    End Function

    Public Function Api(strMethod As String, strPath As String, Optional objBody As Object = Nothing, Optional strToken As String = Nothing) As JToken
        Dim hrm = Send(strMethod, strPath, objBody, strToken)
        Dim strBody = hrm.Content.ReadAsStringAsync().Result
        Return If(strBody = "", Nothing, JToken.Parse(strBody))
    End Function

    ''' <summary>
    ''' Signs a client in through api/auth and returns its bearer token.
    ''' </summary>
    Public Function SignIn(strClientName As String) As String
        Return Api("POST", "api/auth", New With {.ClientName = strClientName, .Key = AccessKey})("BearerToken").ToString()
    End Function
End Module
