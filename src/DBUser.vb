' Maps a login account to the Users table, with a Guid key generated per instance and an enabled
' flag.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Users")>
Public Class DBUser

    <Key()>
    Public Property ID As Guid = Guid.NewGuid()

    <Required()>
    <MaxLength(250)>
    Public Property Username As String

    ''' <summary>
    ''' Salt and hash must each be exactly 32 bytes, since MinLength and MaxLength are both 32.
    ''' </summary>
    <Required()>
    <MaxLength(32)>
    <MinLength(32)>
    Public Property PasswordSalt As Byte()

    <Required()>
    <MaxLength(32)>
    <MinLength(32)>
    Public Property PasswordHash As Byte()

    <Required()>
    Public Property Enabled As Boolean

End Class
