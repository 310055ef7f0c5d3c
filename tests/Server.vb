<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program under test, as test.sh starts it: its address and helpers to call it over HTTP.
''' </summary>
Public Module Server
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("LQ_BASE_URL"), "http://127.0.0.1:8081/")
    Public Const AccessKey As String = "ChangeThisAccessKey"

    Public Function NewClient() As HttpClient
        Return New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False}) With {.BaseAddress = New Uri(BaseUrl)}
    End Function

    Public Function Send(strMethod As String, strPath As String, Optional objBody As Object = Nothing, Optional strToken As String = Nothing, Optional strSessionKey As String = Nothing) As HttpResponseMessage
        Dim hrm As New HttpRequestMessage(New HttpMethod(strMethod), strPath)
        If objBody IsNot Nothing Then hrm.Content = New StringContent(Newtonsoft.Json.JsonConvert.SerializeObject(objBody), Text.Encoding.UTF8, "application/json")
        If strToken IsNot Nothing Then hrm.Headers.Add("Authorization", "Bearer " & strToken)
        If strSessionKey IsNot Nothing Then hrm.Headers.Add("Cookie", "SessionKey=" & strSessionKey)
        Using hc = NewClient()
            Return hc.SendAsync(hrm).Result
        End Using
    End Function

    Public Function Api(strMethod As String, strPath As String, Optional objBody As Object = Nothing, Optional strToken As String = Nothing, Optional strSessionKey As String = Nothing) As JToken
        Dim hrm = Send(strMethod, strPath, objBody, strToken, strSessionKey)
        Dim strBody = hrm.Content.ReadAsStringAsync().Result
        Return If(strBody = "", Nothing, JToken.Parse(strBody))
    End Function

    ''' <summary>
    ''' Deletes every ticket through the API, so a test starts from an empty queue.
    ''' </summary>
    Public Sub EmptyQueue(strToken As String)
        Dim jt = Api("GET", "api/queue/list", strToken:=strToken)
        For Each qr In jt("NowServing").Concat(jt("InQueue"))
            Send("DELETE", "api/queue/" & qr("TicketNumber").ToString(), strToken:=strToken)
        Next
    End Sub

    ''' <summary>
    ''' Signs a client in through api/auth and returns its bearer token.
    ''' </summary>
    Public Function SignIn(strClientName As String) As String
        Return Api("POST", "api/auth", New With {.ClientName = strClientName, .Key = AccessKey})("BearerToken").ToString()
    End Function
End Module

''' <summary>
''' Runs the application's own code in this process, as one request would: an HttpContext for the
''' call and the Web.config of the web root under test, which test.sh copies beside this assembly.
''' </summary>
Public Module InProcess
    ''' <summary>
    ''' Mono's System.Web reads configuration for the web root named by the domain's .appPath while
    ''' an HttpContext is set; outside a web host its settings provider finds no applicationSettings
    ''' and Entity Framework no entityFramework section. So the Web.config under test (copied beside
    ''' this assembly by test.sh) is handed to My.Settings, and EF gets MySQL in code.
    ''' </summary>
    Public ReadOnly Settings As Configuration.ApplicationSettingsBase

    Sub New()
        AppDomain.CurrentDomain.SetData(".appDomain", "*")
        AppDomain.CurrentDomain.SetData(".appPath", Environment.GetEnvironmentVariable("WEB_ROOT") & "/")
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Settings = CType(GetType(AppConfig).Assembly.GetType("LineQueueTicketingDisplay.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        Dim section = CType(Configuration.ConfigurationManager.GetSection("applicationSettings/LineQueueTicketingDisplay.My.MySettings"), Configuration.ClientSettingsSection)
        For Each element As Configuration.SettingElement In section.Settings
            Settings(element.Name) = element.Value.ValueXml.InnerText
        Next
        Data.Entity.DbConfiguration.SetConfiguration(New MySql.Data.Entity.MySqlEFConfiguration())
    End Sub

    Public Function Run(Of T)(fn As Func(Of T)) As T
        Web.HttpContext.Current = New Web.HttpContext(New Web.HttpRequest("", BaseUrl, ""), New Web.HttpResponse(New IO.StringWriter()))
        Try
            Return fn()
        Finally
            AppConfig.RequestEnd()
            Database.RequestEnd()
            Web.HttpContext.Current = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Writes one Config row as the operator would, or deletes it when strValue is Nothing.
    ''' </summary>
    Public Sub SetConfig(strKey As String, strValue As String)
        Run(Function()
                Dim db = Database.Instance
                Dim row = db.Config.Find(strKey)
                If row Is Nothing Then
                    db.Config.Add(New DBConfig With {.Key = strKey, .Value = strValue})
                ElseIf strValue Is Nothing Then
                    db.Config.Remove(row)
                Else
                    row.Value = strValue
                End If
                Return db.SaveChanges()
            End Function)
    End Sub
End Module
