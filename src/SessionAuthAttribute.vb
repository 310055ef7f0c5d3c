' Authorization filter for session users. It looks up the logged-in user through SessionManager
' and rejects the request with 401 when there is none. Otherwise it stores the user in the
' request's HttpContext items for the shared User property and then runs the base filter.
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Http.Controllers
Imports System.Web.Http.Filters

Public Class SessionAuthAttribute
  Inherits AuthorizationFilterAttribute

  Public Shared ReadOnly Property User As DBUser
    Get
      Return TryCast(HttpContext.Current?.Items("AuthenticatedUser"), DBUser)
    End Get
  End Property

  Private Function BaseOnAuthorizationAsync(actionContext As HttpActionContext, cancellationToken As CancellationToken) As Task
    ' Gives the async override access to the base implementation.
    Return MyBase.OnAuthorizationAsync(actionContext, cancellationToken)
  End Function

  Public Overrides Async Function OnAuthorizationAsync(actionContext As HttpActionContext, cancellationToken As CancellationToken) As Task
    Dim dbu As DBUser = Await SessionManager.GetLoggedInUserAsync()
    If dbu Is Nothing Then
      actionContext.Response = New HttpResponseMessage(System.Net.HttpStatusCode.Unauthorized) With {.Content = New StringContent("Not authorized", Encoding.UTF8, "text/plain")}
    Else
      ' Without an HttpContext the user is not stored, and User returns Nothing.
      If HttpContext.Current IsNot Nothing Then
        HttpContext.Current.Items("AuthenticatedUser") = dbu
      End If
      Await BaseOnAuthorizationAsync(actionContext, cancellationToken)
    End If

  End Function
End Class
