' Exchanges a client name and key for a bearer token, and swaps an existing bearer token for a
' fresh one, both through AuthManager. Each action copies the returned client's token and UTC
' expiry into a response, or an error message when the manager returns Nothing, and always replies
' as JSON.
Imports System.Web.Http
Imports Newtonsoft.Json

Public Class AuthApiController
  Inherits ApiController

  <Route("api/auth")>
  <HttpPost>
  Function Auth(arReq As AuthRequest) As IHttpActionResult
    Dim dbac As DBAuthenticatedClient = AuthManager.Authenticate(arReq.ClientName, arReq.Key)
    Dim arResp As AuthResponse
    If (dbac IsNot Nothing) Then

      arResp = New AuthResponse() With {.Success = True, .BearerToken = dbac.AccessToken, .BearerTokenExpiryUtc = dbac.ExpiresUTC}
    Else
      ' Failure is reported only in the body, not through the HTTP status, so callers must check
      ' Success.
      arResp = New AuthResponse() With {.Success = False, .ErrorMessage = "Invalid key"}

    End If
    Return Json(arResp)
  End Function

  <Route("api/auth/refresh")>
  <HttpPost>
  Function Refresh(rrReq As RefreshRequest) As IHttpActionResult
    Dim dbac As DBAuthenticatedClient = AuthManager.Refresh(rrReq.BearerToken)
    Dim rrResp As RefreshResponse
    If (dbac IsNot Nothing) Then

      rrResp = New RefreshResponse() With {.Success = True, .BearerToken = dbac.AccessToken, .BearerTokenExpiryUtc = dbac.ExpiresUTC}
    Else
      rrResp = New RefreshResponse() With {.Success = False, .ErrorMessage = "Invalid key"}

    End If
    Return Json(rrResp)
  End Function

End Class
