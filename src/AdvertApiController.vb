Imports System.Data.Entity
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Web
Imports System.Web.Http
Imports System.Web.Http.Results

Public Class AdvertApiController
    Inherits ApiController

    ''' <summary>
    ''' Maps a file extension to a display type, ignoring case. The six listed video extensions give
    ''' Video and anything else, including an empty extension, gives Image; for example ".MKV" gives
    ''' Video and ".gif" gives Image.
    ''' </summary>
    Private Shared Function GetAdvertDisplayType(strExtension As String) As AdvertDisplayType
        Select Case strExtension.ToLower()
            Case ".mov", ".mp4", ".webm", ".avi", ".mpeg", ".mkv"
                Return AdvertDisplayType.Video
            Case Else
                Return AdvertDisplayType.Image
        End Select
    End Function

    ''' <summary>
    ''' Body sent by the client to start an upload. FileName is used only for its extension, and
    ''' FileSize sets how large the stored file is made before any chunk arrives.
    ''' </summary>
    Public Class AdvertCreateRequest
        Public Property Name As String
        Public Property FileName As String
        Public Property Length As Decimal
        Public Property FileSize As Long
    End Class

    Public Class AdvertCreateResponse
        Public Property Success As Boolean
        Public Property ErrorMessage As String
        ''' <summary>
        ''' This is set only on success; CreateUpload and CreateUploadComplete take it to find the
        ''' advert record.
        ''' </summary>
        Public Property UploadTicket As Guid?
    End Class

    ''' <summary>
    ''' First of three calls for adding an advert: this one creates a disabled record and an empty
    ''' file of the declared size, CreateUpload fills that file chunk by chunk, and
    ''' CreateUploadComplete enables the record. Failures come back as JSON with Success False
    ''' rather than as an HTTP error status.
    ''' </summary>
    <SessionAuth()>
    <Route("api/adverts")>
    <HttpPost()>
    Public Async Function CreateStart(<FromBody()> acrRequest As AdvertCreateRequest) As Task(Of IHttpActionResult)
        Dim stRoot As String = AppConfig.Instance.AdvertStoragePath
        ' The storage folder is checked before anything is written, so a bad configuration leaves
        ' no orphan database row.
        If String.IsNullOrEmpty(stRoot) = True OrElse Directory.Exists(stRoot) = False Then
            Return Json(New AdvertCreateResponse() With {
                .Success = False,
                .ErrorMessage = "Upload storage is not correctly configured on the server"
            })
        End If

        Try
            Dim arrIds As List(Of Integer) = Await (From e In Database.Instance.Adverts
                                   Select e.Sequence).ToListAsync()
            ' DefaultIfEmpty makes an empty table yield 0, so the first advert gets sequence 1;
            ' with existing sequences 3 and 7 the next is 8.
            Dim intNextSequence As Integer = arrIds.DefaultIfEmpty().Max() + 1

            Dim gID As Guid = Guid.NewGuid()
            Dim fiInfo As New FileInfo(acrRequest.FileName)
            Dim stExtension As String = fiInfo.Extension
            ' The stored name is the new GUID plus the client's extension, so "clip.MP4" is stored
            ' as "<guid>.MP4" and the client's base name is discarded.
            Dim stFileName As String = $"{gID.ToString()}{stExtension}"
            Dim stPath As String = Path.Combine(stRoot, stFileName)

            ' The record starts disabled and holds the GUID as its upload ticket. GetAdvertList
            ' and GetAdvert skip it until CreateUploadComplete clears the ticket.
            Dim dbaNew As New DBAdvert() With {
                .Sequence = intNextSequence,
                .Name = acrRequest.Name,
                .FileName = stFileName,
                .LengthSeconds = acrRequest.Length,
                .MimeType = MimeMapping.GetMimeMapping(stFileName),
                .DisplayType = GetAdvertDisplayType(stExtension),
                .Impressions = 0,
                .UploadTicketNum = gID,
                .Enabled = False,
                .CreatedBy = SessionAuthAttribute.User.ID,
                .CreatedUTC = DateTime.UtcNow
            }

            Database.Instance.Adverts.Add(dbaNew)
            ' The row is saved before the file is created. If creating the file throws, the row
            ' stays in the database with its ticket.
            Await Database.Instance.SaveChangesAsync()

            Using fsNew As New FileStream(stPath, FileMode.Create, FileAccess.Write, FileShare.None)
                ' Preallocating the file fixes its length, which CreateUpload uses as the bound
                ' for every chunk.
                fsNew.SetLength(acrRequest.FileSize)
            End Using

            Return Json(New AdvertCreateResponse() With {
                .Success = True,
                .UploadTicket = gID
            })
        Catch ex As Exception
            Return Json(New AdvertCreateResponse() With {
                .Success = False,
                .ErrorMessage = ex.Message
            })
        End Try
    End Function

    Public Class AdvertUploadRequest
        Public Property UploadTicket As Guid
        Public Property ChunkOffset As Long
        Public Property Data As String
    End Class

    Public Class AdvertUploadResponse
        Public Property Success As Boolean
        Public Property ErrorMessage As String
    End Class

    <SessionAuth()>
    <Route("api/adverts/upload")>
    <HttpPost()>
    Public Async Function CreateUpload(<FromBody()> aurRequest As AdvertUploadRequest) As Task(Of IHttpActionResult)
        Try
            ' Only a record that still holds this ticket matches, so once the upload is completed
            ' the ticket is rejected here.
            Dim dbaAdvert As DBAdvert = Await (From e In Database.Instance.Adverts
                          Where e.UploadTicketNum.Value = aurRequest.UploadTicket).FirstOrDefaultAsync()
            If dbaAdvert Is Nothing Then
                Return Json(New AdvertUploadResponse() With {
                    .Success = False,
                    .ErrorMessage = "Invalid upload ticket"
                })
            End If

            Dim stPath As String = Path.Combine(AppConfig.Instance.AdvertStoragePath, dbaAdvert.FileName)
            ' Invalid base64 throws, and the Catch below turns it into a failure response.
            Dim arrData As Byte() = Convert.FromBase64String(aurRequest.Data)

            Using fsFile As New FileStream(stPath, FileMode.Open, FileAccess.Write, FileShare.None)
                ' The chunk must lie wholly inside the preallocated file. For a 1000-byte file and
                ' a 200-byte chunk, offsets 0 to 800 pass and 801 fails. Because the file's length
                ' was fixed by CreateStart, a write never makes it grow.
                If aurRequest.ChunkOffset < 0 OrElse aurRequest.ChunkOffset > fsFile.Length - arrData.Length Then
                    Return Json(New AdvertUploadResponse() With {
                        .Success = False,
                        .ErrorMessage = "Chunk is outside the declared file size"
                    })
                End If
                ' Chunks are placed by offset, so they may arrive in any order or be sent again; a
                ' chunk sent again overwrites the same bytes.
                fsFile.Position = aurRequest.ChunkOffset
                fsFile.Write(arrData, 0, arrData.Length)
            End Using

            Return Json(New AdvertUploadResponse() With {
                .Success = True
            })
        Catch ex As Exception
            Return Json(New AdvertUploadResponse() With {
                .Success = False,
                .ErrorMessage = ex.Message
            })
        End Try
    End Function

    Public Class AdvertUploadCompleteRequest
        Public Property UploadTicket As Guid
    End Class

    Public Class AdvertUploadCompleteResponse
        Public Property Success As Boolean
        Public Property ErrorMessage As String
    End Class

    <SessionAuth()>
    <Route("api/adverts/complete")>
    <HttpPost()>
    Public Async Function CreateUploadComplete(<FromBody()> aucrRequest As AdvertUploadCompleteRequest) As Task(Of IHttpActionResult)
        Try
            Dim dbaAdvert As DBAdvert = Await (From e In Database.Instance.Adverts
                          Where e.UploadTicketNum.Value = aucrRequest.UploadTicket).FirstOrDefaultAsync()
            If dbaAdvert Is Nothing Then
                Return Json(New AdvertUploadCompleteResponse() With {
                    .Success = False,
                    .ErrorMessage = "Invalid upload ticket"
                })
            End If

            ' Clearing the ticket ends the upload phase: later CreateUpload calls with this ticket
            ' fail, and the advert becomes visible to GetAdvertList and GetAdvert once Enabled is
            ' also set.
            dbaAdvert.UploadTicketNum = Nothing
            dbaAdvert.Enabled = True
            Await Database.Instance.SaveChangesAsync()

            Return Json(New AdvertUploadCompleteResponse() With {
                .Success = True
            })
        Catch ex As Exception
            Return Json(New AdvertUploadCompleteResponse() With {
                .Success = False,
                .ErrorMessage = ex.Message
            })
        End Try
    End Function

    Public Class AdvertListEntry
        Public Property ID As Guid
        Public Property MimeType As String
        Public Property DisplayType As String
        ''' <summary>
        ''' The stored length is a Decimal and is converted to Double here when the list entries are
        ''' built.
        ''' </summary>
        Public Property LengthSeconds As Double
    End Class

    ''' <summary>
    ''' This route carries no SessionAuth attribute. If the storage folder is missing it returns an
    ''' empty list instead of an error.
    ''' </summary>
    <Route("api/adverts")>
    <HttpGet>
    Public Async Function GetAdvertList() As Task(Of IHttpActionResult)
        If String.IsNullOrEmpty(AppConfig.Instance.AdvertStoragePath) = True OrElse Directory.Exists(AppConfig.Instance.AdvertStoragePath) = False Then
            Return Json(New List(Of AdvertListEntry))
        End If

        ' The filter matches GetAdvert's rule, so every listed ID can also be served by GetAdvert.
        Dim arrAdverts As List(Of DBAdvert) = Await (From e In Database.Instance.Adverts
                                                     Where (e.UploadTicketNum Is Nothing AndAlso e.Enabled = True)).ToListAsync()
        Return Json((From e In arrAdverts
                    Select New AdvertListEntry With {
                        .ID = e.ID,
                        .MimeType = e.MimeType,
                        .DisplayType = e.DisplayType.ToString(),
                        .LengthSeconds = e.LengthSeconds
                    }).ToList())
    End Function

    <Route("api/adverts/{ID:guid}")>
    <HttpGet()>
    Public Async Function GetAdvert(ID As Guid) As Task(Of IHttpActionResult)
        Dim strRoot As String = AppConfig.Instance.AdvertStoragePath
        If String.IsNullOrEmpty(strRoot) = True OrElse Directory.Exists(strRoot) = False Then
            Return NotFound()
        End If

        ' Adverts that are unknown, still uploading or disabled all give the same NotFound.
        Dim dbaAdvert As DBAdvert = Await Database.Instance.Adverts.FindAsync(ID)
        If dbaAdvert Is Nothing OrElse dbaAdvert.UploadTicketNum IsNot Nothing OrElse dbaAdvert.Enabled = False Then Return NotFound()

        ' The impression is counted and saved before the file is opened, so a failure to open the
        ' file still counts as an impression.
        dbaAdvert.Impressions += 1
        Await Database.Instance.SaveChangesAsync()

        Dim stAdvertPath As String = Path.Combine(AppConfig.Instance.AdvertStoragePath, dbaAdvert.FileName)
        ' The stream is not wrapped in Using because StreamContent owns it and disposes it
        ' together with the response content after the body is sent.
        Dim fsInput As New FileStream(stAdvertPath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Dim msgResp As New HttpResponseMessage(HttpStatusCode.OK) With {
            .Content = New StreamContent(fsInput)
        }
        ' The Content-Type comes from the MIME type stored when the advert was created, which was
        ' based on the stored file name's extension.
        msgResp.Content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(dbaAdvert.MimeType)
        Return ResponseMessage(msgResp)
    End Function

End Class
