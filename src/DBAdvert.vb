' Entity Framework entity mapped to the Adverts table, describing one advert file with its
' ordering, length, MIME type, display type, impression count, enabled flag and audit fields. The
' constructor assigns a new Guid, so ID is set before the record is inserted.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("Adverts")>
Public Class DBAdvert
    Public Sub New()
        ID = Guid.NewGuid
    End Sub

    <Key>
    Public Property ID As Guid

    <Required>
    Public Property Sequence As Integer

    <Required>
    Public Property Name As String

    <Required>
    Public Property FileName As String

    <Required>
    Public Property LengthSeconds As Decimal

    <Required>
    Public Property MimeType As String

    <Required>
    Public Property DisplayType As AdvertDisplayType

    <Required>
    Public Property Impressions As Integer

    ''' <summary>
    ''' Nullable, so an advert may have no upload ticket.
    ''' </summary>
    Public Property UploadTicketNum As Guid?

    <Required>
    Public Property Enabled As Boolean

#Region "Audit"
    <Required>
    Public Property CreatedBy As Guid

    <Required>
    Public Property CreatedUTC As DateTime

    ''' <summary>
    ''' The updated pair is nullable, unlike the required created pair.
    ''' </summary>
    Public Property UpdatedBy As Guid?

    Public Property UpdatedUTC As DateTime?

#End Region
End Class
