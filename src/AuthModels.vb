' Plain data classes for a token-based authentication exchange: a client sends a name and key, or
' an existing bearer token to refresh, and gets back a success flag, an error message and a bearer
' token with its expiry.
Imports System.Timers
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Web.Http
Imports System.Net.Http.Formatting

#Region "Models"
Public Class RefreshRequest
    Public Property BearerToken() As String
End Class
Public Class RefreshResponse
    Public Property Success() As Boolean
    Public Property ErrorMessage() As String
    Public Property BearerToken() As String
    Public Property BearerTokenExpiryUtc() As Date
End Class
Public Class AuthRequest
    Public Property ClientName() As String
    Public Property Key() As String
End Class

''' <summary>
''' Has the same shape as RefreshResponse, so both replies carry identical fields.
''' </summary>
Public Class AuthResponse
    Public Property Success() As Boolean
    Public Property ErrorMessage() As String
    Public Property BearerToken() As String
    Public Property BearerTokenExpiryUtc() As Date
End Class
#End Region
