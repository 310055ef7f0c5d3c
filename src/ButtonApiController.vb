' On a button press, creates a queue ticket for the authenticated client. When a ticket is created
' it goes to the ticket hub for printing, and it is returned as JSON.
Imports System.Web.Http
Imports Newtonsoft.Json

<BearerAuth>
Public Class ButtonApiController
  Inherits ApiController

  <Route("api/button")>
  <HttpPost>
  Function ButtonPressed() As IHttpActionResult
    Dim dbqr As DBQueueRecord = QueueManager.CreateTicket(BearerAuthAttribute.Client.ClientName)
    If dbqr IsNot Nothing Then LineQueueTicketingHub.PrintTicket(dbqr)
    Return Json(dbqr)
  End Function

End Class
