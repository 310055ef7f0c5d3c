' Entity for the Sessions table: a required session key with an optional UTC expiry and an
' optional user id.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Sessions")>
Public Class DBSession
  <Key>
  Public Property ID As Guid = Guid.NewGuid()
  <Required>
  Public Property SessionKey As String
  Public Property SessionExpiryUTC As DateTime?
  Public Property UserID As Guid?
End Class
