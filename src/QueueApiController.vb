' JSON API over QueueManager for bearer-authenticated clients, covering reading the queue and
' creating, acquiring, releasing and deleting tickets. Endpoints that act for a client take its
' name from BearerAuthAttribute.Client, which the class-level filter sets before any action runs.
Imports System.Web.Http
Imports Newtonsoft.Json
Imports System.Net

<BearerAuth>
Public Class QueueApiController
  Inherits ApiController

  <Route("api/queue/list")>
  <HttpGet>
  Function GetQueue() As IHttpActionResult
    Dim qsData As QueueState = QueueManager.GetQueueState()
    Return Json(qsData)
  End Function

  <Route("api/queue/current")>
  <HttpGet>
  Function GetCurrent() As IHttpActionResult
    Dim dbqr As DBQueueRecord = QueueManager.GetCurrentTicket(BearerAuthAttribute.Client.ClientName)
    Return Json(dbqr)
  End Function

  <Route("api/queue/enqueue")>
  <HttpGet>
  Function Enqueue() As IHttpActionResult
    ' Creates a ticket like the button endpoint but does not send it for printing, and it is
    ' exposed as a GET.
    Dim dbqr As DBQueueRecord = QueueManager.CreateTicket(BearerAuthAttribute.Client.ClientName)
    Return Json(dbqr)
  End Function

  <Route("api/queue/acquire")>
  <HttpGet>
  Function Acquire() As IHttpActionResult
    Dim dbqr As DBQueueRecord = QueueManager.AcquireTicket(BearerAuthAttribute.Client.ClientName)
    Return Json(dbqr)
  End Function

  <Route("api/queue/release/{ticket}")>
  <HttpDelete>
  Function Release(ticket As String) As IHttpActionResult
    ' Returns 204 with no body whenever ReleaseTicket returns without throwing.
    QueueManager.ReleaseTicket(ticket)
    Return StatusCode(HttpStatusCode.NoContent)
  End Function

  <Route("api/queue/{ticket}")>
  <HttpDelete>
  Function Delete(ticket As String) As IHttpActionResult
    Dim dbqr As DBQueueRecord = QueueManager.DeleteTicket(ticket)
    Return Json(dbqr)
  End Function

End Class
