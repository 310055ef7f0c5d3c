' Serves queue state in JSON: a plain GET gets one snapshot from QueueManager.GetQueueState, while
' a WebSocket connection gets that snapshot first and then, through its own QueueManager instance,
' whatever WaitNew returns, message after message. Any other request gets status 400 and no body.
Imports System.Net.WebSockets
Imports System.Text
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Web
Imports System.Web.WebSockets
Imports System.Web.Script.Serialization

Public Class Listen
    Implements System.Web.IHttpHandler

    Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

        ' The WebSocket upgrade is checked before the HTTP method.
        If context.IsWebSocketRequest Then
            context.AcceptWebSocketRequest(AddressOf WebSocketRequestHandler)
        Else
            If context.Request.HttpMethod = "GET" Then
                SendCurrentQueues(context)
            Else
                context.Response.StatusCode = 400
            End If
        End If

    End Sub

    ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
        Get
            ' ASP.NET does not reuse this handler instance for another request.
            Return False
        End Get
    End Property

    Private Sub SendCurrentQueues(ByVal context As HttpContext)
        Dim state As QueueState = QueueManager.GetQueueState()

        context.Response.StatusCode = 200

        context.Response.Write(JsonConvert.SerializeObject(state))
    End Sub

    Public Function WebSocketRequestHandler(ByVal webSocketContext As AspNetWebSocketContext) As Threading.Tasks.Task
        ' The async part takes only the WebSocket, so no state machine holds a System.Web.WebSockets
        ' type that a host may lack.
        Return WebSocketRequestHandler(webSocketContext.WebSocket)
    End Function

    Private Async Function WebSocketRequestHandler(ByVal websocket As WebSocket) As Threading.Tasks.Task

        ' A default CancellationToken is never cancelled, so each send ends only by completing or
        ' throwing.
        Dim cancellationToken As CancellationToken = New CancellationToken()

        ' The Using disposes the channel when the loop ends or a send throws.
        Using channel As New QueueManager
            Dim state As String = JsonConvert.SerializeObject(QueueManager.GetQueueState())
            Dim buffer As Byte() = Encoding.UTF8.GetBytes(state)

            Await websocket.SendAsync(New ArraySegment(Of Byte)(buffer), WebSocketMessageType.Text, True, cancellationToken)

            ' State is checked only between sends, so a closed socket is noticed only after the
            ' current WaitNew returns.
            While websocket.State = WebSocketState.Open

                ' Each message is the whole result of WaitNew, which is given up to five seconds.
                Dim newState As String = JsonConvert.SerializeObject(channel.WaitNew(TimeSpan.FromSeconds(5)))
                Dim buffer2 As Byte() = Encoding.UTF8.GetBytes(newState)

                Await websocket.SendAsync(New ArraySegment(Of Byte)(buffer2), WebSocketMessageType.Text, True, cancellationToken)

            End While
        End Using
    End Function


End Class
