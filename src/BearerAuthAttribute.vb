' Authorization filter that reads a bearer token from the Authorization header and validates it
' through AuthManager. It stores the matching client in the request's HttpContext items, where
' controller code reads it back through the shared Client property. A request without a valid
' token gets a 401 response before the action runs.
Imports System.Net.Http
Imports System.Text
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters
Imports Newtonsoft.Json

''' <summary>
''' Attribute that verifies bearer tokens
''' </summary>
Public Class BearerAuthAttribute
  Inherits AuthorizationFilterAttribute

  Public Shared ReadOnly Property Client As DBAuthenticatedClient
    Get
      ' Returns Nothing outside an ASP.NET request, or when no client was stored for this request.
      Return TryCast(HttpContext.Current?.Items("AuthenticatedClient"), DBAuthenticatedClient)
    End Get
  End Property

  Public Overrides Sub OnAuthorization(actionContext As HttpActionContext)
    'validate bearer token
    Dim authHeader As IEnumerable(Of String) = Nothing
    Dim bearerToken As String
    Dim dbac As DBAuthenticatedClient = Nothing
    If actionContext.Request.Headers.TryGetValues("Authorization", authHeader) Then
      bearerToken = authHeader.FirstOrDefault()
      ' The prefix check ignores case, so "Bearer abc" and "bearer abc" both yield the token
      ' "abc". Only the first Authorization value is examined.
      If bearerToken IsNot Nothing AndAlso bearerToken.ToLower.StartsWith("bearer ") Then

        bearerToken = bearerToken.Substring(7)
        dbac = AuthManager.Validate(bearerToken)

      End If
    End If

    If dbac IsNot Nothing Then
      'everything is fine
      If HttpContext.Current IsNot Nothing Then
        HttpContext.Current.Items("AuthenticatedClient") = dbac
      End If

      MyBase.OnAuthorization(actionContext)
    Else
      Dim hrmResp As New HttpResponseMessage(System.Net.HttpStatusCode.Unauthorized)
      ' The body is the JSON string literal "Auth failed", quotes included.
      hrmResp.Content = New StringContent(JsonConvert.SerializeObject("Auth failed"), Encoding.UTF8, "application/json")

      actionContext.Response = hrmResp
    End If
  End Sub

End Class
