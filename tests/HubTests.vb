Imports Microsoft.AspNet.SignalR.Client

Public Class HubTests

    <Fact>
    Public Sub HubBroadcastsQueueChangesAndSyncsTheCaller()
        ' Emptying the queue first makes the acquire below take the ticket enqueued here.
        Dim strToken = SignIn("HubClient")
        EmptyQueue(strToken)
        Using hc As New HubConnection(BaseUrl & "signalr")
            Dim proxy = hc.CreateHubProxy("LineQueueTicketing")
            ' One collection holds all events, so Expect checks both which event comes next and
            ' the order of arrival.
            Dim bcReceived As New Concurrent.BlockingCollection(Of KeyValuePair(Of String, JToken))
            For Each strEvent In {"QueueAdded", "QueueServing", "QueueReleased", "PrintTicket"}
                Dim strName = strEvent
                ' These four events carry JSON text that is parsed here; QueueSync below arrives
                ' already as an object.
                proxy.On(Of String)(strName, Sub(s) bcReceived.Add(New KeyValuePair(Of String, JToken)(strName, JToken.Parse(s))))
            Next
            proxy.On(Of JToken)("QueueSync", Sub(qs) bcReceived.Add(New KeyValuePair(Of String, JToken)("QueueSync", qs)))
            ' The Wait result is not checked, so a slow start shows up later as an event not
            ' received.
            hc.Start(New Transports.LongPollingTransport()).Wait(TimeSpan.FromSeconds(30))

            Dim Expect = Function(strEvent As String) As JToken
                             Dim kvp As KeyValuePair(Of String, JToken)
                             Assert.True(bcReceived.TryTake(kvp, TimeSpan.FromSeconds(15)), strEvent & " not received")
                             Assert.Equal(strEvent, kvp.Key)
                             Return kvp.Value
                         End Function

            Dim strTicket = Api("GET", "api/queue/enqueue", strToken:=strToken)("TicketNumber").ToString()
            Assert.Equal(strTicket, Expect("QueueAdded")("TicketNumber").ToString())
            Api("GET", "api/queue/acquire", strToken:=strToken)
            Assert.Equal("HubClient", Expect("QueueServing")("AcquiredBy").ToString())
            ' DoFullRefresh answers this caller with QueueSync, whose NowServing holds the
            ' acquired ticket.
            proxy.Invoke("DoFullRefresh").Wait(TimeSpan.FromSeconds(15))
            Assert.Equal(strTicket, Expect("QueueSync")("NowServing").Single()("TicketNumber").ToString())
            Send("DELETE", "api/queue/release/" & strTicket, strToken:=strToken)
            Assert.Equal(strTicket, Expect("QueueReleased")("TicketNumber").ToString())

            ' A button press is expected to raise QueueAdded and then PrintTicket for the same
            ' ticket.
            strTicket = Api("POST", "api/button", New Object(), strToken)("TicketNumber").ToString()
            Assert.Equal(strTicket, Expect("QueueAdded")("TicketNumber").ToString())
            Assert.Equal(strTicket, Expect("PrintTicket")("TicketNumber").ToString())
        End Using
    End Sub
End Class
