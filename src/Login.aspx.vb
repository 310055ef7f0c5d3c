Partial Public Class Login
    Inherits System.Web.UI.Page


    Private Sub butLogin_Click(sender As Object, e As EventArgs) Handles butLogin.Click
        ' Registering the work as a page async task makes it finish before rendering, so the error
        ' label changes reach the response.
        RegisterAsyncTask(ToPageAsyncTask(
            Async Function() As Task
                Dim User As DBUser

                User = Await UserManager.CheckPasswordAsync(txtUsername.Text, txtPassword.Text)
                ' One message for both unknown user and wrong password.
                If User Is Nothing Then
                    sError.Visible = True
                    sError.InnerText = "Invalid username or password"
                    Return
                End If
                Await SessionManager.SetLoggedInUserAsync(User)
                ' The redirect comes only after the session holds the user. It does not end the response,
                ' which from this task would abort a pool thread that another request may then hold.
                Response.Redirect("~/", False)

            End Function))
    End Sub

    ''' <summary>
    ''' The same task through the Begin/End constructor, which every System.Web has; the
    ''' IAsyncResult carries the given state as its AsyncState.
    ''' </summary>
    Private Shared Function ToPageAsyncTask(fnTask As Func(Of Task)) As System.Web.UI.PageAsyncTask
        Return New System.Web.UI.PageAsyncTask(
            Function(sender, e, cb, state)
                Dim tcs As New TaskCompletionSource(Of Object)(state)
                fnTask().ContinueWith(
                    Sub(t)
                        If t.IsFaulted Then tcs.SetException(t.Exception.InnerExceptions) Else tcs.SetResult(Nothing)
                        cb?.Invoke(tcs.Task)
                    End Sub)
                Return tcs.Task
            End Function,
            Sub(ar) CType(ar, Task).Wait(), Nothing, Nothing)
    End Function
End Class
