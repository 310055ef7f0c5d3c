''' <summary>
''' Drives the ticket queue through its bearer-token API as a client named Counter. Tickets are
''' enqueued, acquired oldest first, released or deleted, and listed under NowServing and InQueue.
''' Most tests empty the queue first, because the queue persists from one test to the next. The last
''' two tests call into the application in process: one seeds and reads back the NextTicketNumber
''' Config row, and the other waits on a QueueManager while a ticket is created.
''' </summary>
Public Class QueueTests
    ''' <summary>
    ''' xUnit builds an instance per test, so each test signs in afresh, and that ends the previous
    ''' Counter token.
    ''' </summary>
    Private ReadOnly m_strToken As String = SignIn("Counter")

    Private Function Enqueue() As JToken
        Return Api("GET", "api/queue/enqueue", strToken:=m_strToken)
    End Function

    ''' <summary>
    ''' Leaves the queue with two tickets: the older acquired, the newer waiting.
    ''' </summary>
    Private Sub AcquiredAndWaiting(ByRef strAcquired As String, ByRef strWaiting As String)
        EmptyQueue(m_strToken)
        strAcquired = Enqueue()("TicketNumber").ToString()
        strWaiting = Enqueue()("TicketNumber").ToString()
        ' Acquire takes the oldest waiting ticket, which is the first one enqueued.
        Api("GET", "api/queue/acquire", strToken:=m_strToken)
    End Sub

    <Fact>
    Public Sub EnqueueAndListOldestFirst()
        EmptyQueue(m_strToken)
        Dim jtFirst = Enqueue()
        Dim jtSecond = Enqueue()
        Assert.Matches("^\d\d$", jtFirst("TicketNumber").ToString())
        Assert.Equal("Counter", jtFirst("CreatedBy").ToString())
        Assert.Equal("InQueue", jtFirst("Status").ToString())

        Dim jt = Api("GET", "api/queue/list", strToken:=m_strToken)
        Assert.Empty(jt("NowServing"))
        ' InQueue lists tickets oldest first.
        Assert.Equal({jtFirst("TicketNumber").ToString(), jtSecond("TicketNumber").ToString()}, jt("InQueue").Select(Function(q) q("TicketNumber").ToString()))
    End Sub

    <Fact>
    Public Sub AcquireTakesTheOldestAndCurrentShowsIt()
        EmptyQueue(m_strToken)
        ' With nothing waiting, acquire answers with JSON null.
        Assert.Equal(JTokenType.Null, Api("GET", "api/queue/acquire", strToken:=m_strToken).Type)
        Dim strOldest = Enqueue()("TicketNumber").ToString()
        Enqueue()

        Dim jt = Api("GET", "api/queue/acquire", strToken:=m_strToken)
        Assert.Equal(strOldest, jt("TicketNumber").ToString())
        Assert.Equal("Acquired", jt("Status").ToString())
        Assert.Equal("Counter", jt("AcquiredBy").ToString())
        Assert.Equal(strOldest, Api("GET", "api/queue/current", strToken:=m_strToken)("TicketNumber").ToString())
    End Sub

    <Fact>
    Public Sub ReleaseRemovesOnlyAnAcquiredTicket()
        Dim strAcquired As String = Nothing, strWaiting As String = Nothing
        AcquiredAndWaiting(strAcquired, strWaiting)

        ' Releasing a waiting ticket still answers 204 but leaves it queued, as the list below
        ' shows.
        Assert.Equal(HttpStatusCode.NoContent, Send("DELETE", "api/queue/release/" & strWaiting, strToken:=m_strToken).StatusCode)
        Assert.Equal(HttpStatusCode.NoContent, Send("DELETE", "api/queue/release/" & strAcquired, strToken:=m_strToken).StatusCode)
        Dim jt = Api("GET", "api/queue/list", strToken:=m_strToken)
        Assert.Empty(jt("NowServing"))
        Assert.Equal(strWaiting, jt("InQueue").Single()("TicketNumber").ToString())
    End Sub

    <Fact>
    Public Sub DeleteRemovesATicketWhateverItsStatus()
        Dim strAcquired As String = Nothing, strWaiting As String = Nothing
        AcquiredAndWaiting(strAcquired, strWaiting)

        ' Delete answers with the removed ticket, whether it was acquired or waiting.
        Assert.Equal(strAcquired, Api("DELETE", "api/queue/" & strAcquired, strToken:=m_strToken)("TicketNumber").ToString())
        Assert.Equal(strWaiting, Api("DELETE", "api/queue/" & strWaiting, strToken:=m_strToken)("TicketNumber").ToString())
        Dim jt = Api("GET", "api/queue/list", strToken:=m_strToken)
        Assert.Empty(jt("NowServing").Concat(jt("InQueue")))
    End Sub

    <Fact>
    Public Sub ButtonPressIssuesATicket()
        ' The button endpoint takes an empty JSON object and issues the ticket under the caller's
        ' client name.
        Dim jt = Api("POST", "api/button", New Object(), m_strToken)
        Assert.Matches("^\d\d$", jt("TicketNumber").ToString())
        Assert.Equal("Counter", jt("CreatedBy").ToString())
    End Sub

    <Fact>
    Public Sub TicketNumbersStartFromConfigWrapAndSkipThoseInUse()
        EmptyQueue(m_strToken)
        ' The Config row sets the next number to issue: 99 is issued, and the counter wraps to 00.
        SetConfig("NextTicketNumber", "99")
        Assert.Equal("99", Enqueue()("TicketNumber").ToString())
        ' The counter is reset to 99 while 99 is still queued, so 99 is skipped, 00 is issued, and
        ' the stored next number becomes 1.
        SetConfig("NextTicketNumber", "99")
        Assert.Equal("00", Enqueue()("TicketNumber").ToString())
        Assert.Equal(1, InProcess.Run(Function() AppConfig.Instance.NextTicketNumber))
    End Sub

    <Fact>
    Public Sub ListenerWakesOnAChangeAndOtherwiseAtItsTimeout()
        EmptyQueue(m_strToken)
        Using qm As New QueueManager()
            Dim sw = Stopwatch.StartNew()
            ' WaitNew runs on its own task until the queue changes or the timeout passes; the
            ' half-second sleep lets it start waiting before the ticket is created.
            Dim tWait = Task.Run(Function() InProcess.Run(Function() qm.WaitNew(TimeSpan.FromSeconds(20))))
            Threading.Thread.Sleep(500)
            Dim strTicket = InProcess.Run(Function() QueueManager.CreateTicket("Listener").TicketNumber)
            Assert.Equal(strTicket, tWait.Result.InQueue.Single().TicketNumber)
            ' This is well under the 20-second timeout, so the new ticket is what woke the wait.
            Assert.True(sw.Elapsed < TimeSpan.FromSeconds(10))

            sw.Restart()
            ' Nothing changes now, so the wait returns the same queue only after the full
            ' one-second timeout; 0.9 seconds allows for timer slack.
            Assert.Equal(strTicket, InProcess.Run(Function() qm.WaitNew(TimeSpan.FromSeconds(1))).InQueue.Single().TicketNumber)
            Assert.True(sw.Elapsed >= TimeSpan.FromSeconds(0.9))
        End Using
    End Sub
End Class
