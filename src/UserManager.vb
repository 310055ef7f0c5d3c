' Creates, verifies and deletes users through the shared Database.Instance context, storing each
' password as a salt plus a hash of that salt and the password.
Imports System.Data.Entity

Public Class UserManager
    Public Shared Async Function CreateNewUserAsync(strUsername As String, strPassword As String) As Task(Of DBUser)
        Dim NewUser As New DBUser

        Dim passwordSalt As Byte() = Security.GeneratePasswordSalt
        NewUser.Username = strUsername
        NewUser.PasswordSalt = passwordSalt
        NewUser.PasswordHash = Security.GeneratePasswordHash(passwordSalt, strPassword)
        NewUser.Enabled = True

        Database.Instance.Users.Add(NewUser)
        ' The add is only written to the store here, and the same tracked entity is then returned.
        Await Database.Instance.SaveChangesAsync()

        Return NewUser
    End Function
    Public Shared Async Function CheckPasswordAsync(strUsername As String, strPassword As String) As Task(Of DBUser)
        Dim user As DBUser = Await Database.Instance.Users.FirstOrDefaultAsync(Function(e) e.Username = strUsername)

        ' An unknown username and a wrong password both yield Nothing, so callers cannot tell
        ' which check failed.
        If user Is Nothing Then Return Nothing
        If Not Security.CheckPasswordHash(user.PasswordSalt, user.PasswordHash, strPassword) Then Return Nothing
        Return user
    End Function

    Public Shared Async Function DeleteUserAsync(gID As Guid) As Task
        Dim user As DBUser = Await Database.Instance.Users.FirstOrDefaultAsync(Function(e) e.ID = gID)
        ' An ID with no matching user is silently ignored, with no error and no save.
        If user IsNot Nothing Then
            Database.Instance.Users.Remove(user)
            Await Database.Instance.SaveChangesAsync()
        End If
    End Function
End Class
