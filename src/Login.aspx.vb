Partial Public Class Login
    Inherits System.Web.UI.Page


    Private Sub butLogin_Click(sender As Object, e As EventArgs) Handles butLogin.Click
        ' Registering the work as a page async task makes it finish before rendering, so the error
        ' label changes reach the response.
        RegisterAsyncTask(New System.Web.UI.PageAsyncTask(
            Async Function() As Task
                Dim User As DBUser

                User = Await UserManager.CheckPasswordAsync(txtUsername.Text, txtPassword.Text)
                ' One message for both unknown user and wrong password.
                If User Is Nothing Then
                    sError.InnerText = "Invalid username or password"
                    sError.Visible = True
                    Return
                End If
                Await SessionManager.SetLoggedInUserAsync(User)
                ' The redirect comes only after the session holds the user.
                Response.Redirect("~/")

            End Function))
    End Sub
End Class
