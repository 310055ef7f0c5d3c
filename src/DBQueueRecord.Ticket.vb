' Maps a queue ticket to the QueueRecords table as one part of a partial class. Each instance gets
' a fresh Guid key, and the acquisition fields are optional while the creation fields are
' required.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Newtonsoft.Json.Converters

<Table("QueueRecords")>
Partial Public Class DBQueueRecord
    <Key()>
    Public Property ID As Guid = Guid.NewGuid()

    ''' <summary>
    ''' MaxLength and MinLength of 2 together require exactly two characters.
    ''' </summary>
    <Required()>
    <MaxLength(2)>
    <MinLength(2)>
    Public Property TicketNumber As String

    <Required()>
    <Newtonsoft.Json.JsonConverterAttribute(GetType(StringEnumConverter))>
    Public Property Status As QueueRecordStatus

    <Required()>
    Public Property CreatedBy As String

    <Required()>
    Public Property CreatedUTC As Date

    Public Property AcquiredBy As String

    Public Property AcquiredUTC As Date?

End Class
