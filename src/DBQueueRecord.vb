Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("QueueRecords")>
Public Class DBQueueRecord

    ''' <summary>
    ''' The key is assigned on construction, so a record has its ID before SaveChanges.
    ''' </summary>
    Sub New()
        ID = Guid.NewGuid()
    End Sub

    <Key>
    Public Property ID As Guid

#Region "Required Properties"
    ''' <summary>
    ''' A Long always has a value, so Required here only makes the column non-nullable.
    ''' </summary>
    <Required>
    Public Property TicketNumber As Long

    <Required>
    Public Property IssuedUTC As DateTime
#End Region
End Class
