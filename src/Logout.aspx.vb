''' <summary>
''' The user menu's Logout entry: signs the session out and goes back to the start page.
''' </summary>
Public Class Logout
    Inherits System.Web.UI.Page

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        SessionManager.SetLoggedInUser(Nothing)
        Response.Redirect("~/", False)
    End Sub
End Class
