''' <summary>
''' Code-behind for an ASP.NET master page that adds no behaviour.
''' </summary>
Public Class Site
    Inherits System.Web.UI.MasterPage
    ''' <summary>
    ''' Runs on the master page's Load event and does nothing.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub
End Class
