''' <summary>
''' Waiting (InQueue) or being served (Acquired), stored in one byte.
''' </summary>
Public Enum QueueRecordStatus As Byte
    InQueue
    Acquired
End Enum
