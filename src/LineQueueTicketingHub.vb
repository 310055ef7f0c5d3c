' Broadcasts queue ticket events to every connected SignalR client and serves a full resync to one
' caller on request. The shared methods are called from server code outside any hub invocation, so
' each looks up the hub context, does nothing if it is missing, and sends the record serialized to
' a JSON string.
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Serialization

<HubName("LineQueueTicketing")>
Public Class LineQueueTicketingHub
	Inherits Hub

	Private Shared ReadOnly Property HubContext As IHubContext
		Get
			Return GlobalHost.ConnectionManager.GetHubContext(Of LineQueueTicketingHub)()
		End Get
	End Property

    Public Shared Sub PrintTicket(qrTicket As DBQueueRecord)
		Dim hc = HubContext
		If hc Is Nothing Then Return
        hc.Clients.All.PrintTicket(JsonConvert.SerializeObject(qrTicket))
	End Sub

    Public Shared Sub QueueAdded(qrTicket As DBQueueRecord)
		Dim hc = HubContext
		If hc Is Nothing Then Return
        hc.Clients.All.QueueAdded(JsonConvert.SerializeObject(qrTicket))
	End Sub

	Public Shared Sub QueueServing(qrTicket As DBQueueRecord)
		Dim hc = HubContext
		If hc Is Nothing Then Return
        hc.Clients.All.QueueServing(JsonConvert.SerializeObject(qrTicket))
	End Sub

    Public Shared Sub QueueReleased(qrTicket As DBQueueRecord)
		Dim hc = HubContext
		If hc Is Nothing Then Return
        hc.Clients.All.QueueReleased(JsonConvert.SerializeObject(qrTicket))
	End Sub

	Public Sub DoFullRefresh()
        Dim qs = QueueManager.GetQueueState()
        ' Unlike the broadcasts, the state object is passed unserialized and goes only to the
        ' requesting connection.
        Clients.Caller.QueueSync(qs)
	End Sub
End Class
