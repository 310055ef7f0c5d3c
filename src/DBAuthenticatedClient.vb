' Entity mapped to AuthenticatedClients that holds one client's current access token and its UTC
' expiry, with its ID generated in the constructor.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("AuthenticatedClients")>
Public Class DBAuthenticatedClient

    Sub New()
        ID = Guid.NewGuid()
    End Sub

    <Key>
    Public Property ID As Guid

    <MaxLength(100)>
    Public Property ClientName As String

    <Required, MaxLength(64)>
    Public Property AccessToken As String

    <Required>
    Public Property ExpiresUTC As DateTime

End Class
