''' <summary>
''' Holds two arrays of queue records: those now serving and those waiting.
''' </summary>
Public Class QueueState
    Public Property NowServing() As DBQueueRecord()
    Public Property InQueue() As DBQueueRecord()
End Class
