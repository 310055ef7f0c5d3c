' Test page button that creates a ticket as "WebTestClient" and shows its number.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class TestPage
	Inherits System.Web.UI.Page

	Private Sub butAdd_Click(sender As Object, e As EventArgs) Handles butAdd.Click
		lblNewTicket.Text = QueueManager.CreateTicket("WebTestClient").TicketNumber
	End Sub
End Class
