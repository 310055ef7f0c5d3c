' Sets up Web API once at application start so routes come from controller attributes and replies
' are JSON only, then lets AppConfig and Database run their per-request cleanup as each request
' ends.
Imports System.Web
Imports System.Web.Http
Imports Newtonsoft.Json

Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(sender As Object, e As EventArgs)

        'Configure the Webapi routing to use whatever attributes you have applied to controllers and their actions.
        GlobalConfiguration.Configuration.MapHttpAttributeRoutes()
        GlobalConfiguration.Configuration.Formatters.Remove(GlobalConfiguration.Configuration.Formatters.XmlFormatter)
        ' Null properties are left out of the JSON instead of being written as null.
        GlobalConfiguration.Configuration.Formatters.JsonFormatter.SerializerSettings = New JsonSerializerSettings() With _
            {.NullValueHandling = NullValueHandling.Ignore}
        ' Configuration is finished here, after the routes and formatters are set.
        GlobalConfiguration.Configuration.EnsureInitialized()

    End Sub

    Sub Application_EndRequest(sender As Object, e As EventArgs)
        AppConfig.RequestEnd()
        Database.RequestEnd()
    End Sub

End Class
