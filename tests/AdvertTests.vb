''' <summary>
''' Exercises the advert upload flow over HTTP as a signed-in web user. A create call returns an
''' upload ticket, base64 chunks are posted against that ticket at byte offsets, and a complete call
''' finishes the advert, after which it is listed and served. The constructor points the
''' AdvertStoragePath Config row at a directory under DATA_DIR and signs a fresh user in through the
''' login page. It keeps that session key, which every helper sends as a cookie. ListNew compares
''' against a listing taken before the upload, so adverts left by earlier tests don't disturb the
''' counts.
''' </summary>
Public Class AdvertTests
    ''' <summary>
    ''' Path.Combine throws if DATA_DIR is unset, since its first argument is then Nothing.
    ''' </summary>
    Private ReadOnly m_strStorage As String = IO.Path.Combine(Environment.GetEnvironmentVariable("DATA_DIR"), "adverts")
    Private ReadOnly m_strSessionKey As String

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own user and session, and
    ''' the storage row is set again even after a test has blanked it; CreateDirectory does nothing
    ''' when the directory already exists.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(m_strStorage)
        SetConfig("AdvertStoragePath", m_strStorage)
        Dim dbu = PageTests.CreateUser("advertiser", "secret")
        Dim b As New Browser()
        b.Login(dbu.Username, "secret")
        m_strSessionKey = b.SessionKey
    End Sub

    ''' <summary>
    ''' Declares the file name and total size before any data is sent, and returns only the
    ''' UploadTicket from the answer.
    ''' </summary>
    Private Function Create(strFileName As String, lngSize As Long) As String
        Return Api("POST", "api/adverts", New With {.Name = "Advert", .FileName = strFileName, .Length = 5, .FileSize = lngSize}, strSessionKey:=m_strSessionKey)("UploadTicket").ToString()
    End Function

    ''' <summary>
    ''' ChunkOffset is the byte position of abytData within the declared file; the bytes travel
    ''' base64-encoded in the JSON body.
    ''' </summary>
    Private Function Upload(strTicket As String, lngOffset As Long, abytData As Byte()) As JToken
        Return Api("POST", "api/adverts/upload", New With {.UploadTicket = strTicket, .ChunkOffset = lngOffset, .Data = Convert.ToBase64String(abytData)}, strSessionKey:=m_strSessionKey)
    End Function

    Private Function Complete(strTicket As String) As JToken
        Return Api("POST", "api/adverts/complete", New With {.UploadTicket = strTicket}, strSessionKey:=m_strSessionKey)
    End Function

    ''' <summary>
    ''' Returns only the adverts whose ID was absent from jtBefore; the listing call carries no
    ''' session cookie.
    ''' </summary>
    Private Function ListNew(jtBefore As JToken) As JToken()
        Dim hsKnown = New HashSet(Of String)(jtBefore.Select(Function(a) a("ID").ToString()))
        Return Api("GET", "api/adverts").Where(Function(a) Not hsKnown.Contains(a("ID").ToString())).ToArray()
    End Function

    <Fact>
    Public Sub UploadedAdvertsAreListedAndServed()
        Dim jtBefore = Api("GET", "api/adverts")
        ' The bytes run 0 to 250 and repeat; byte 600 is 600 mod 251 = 98, so a chunk stored at
        ' the wrong offset changes the content compared below.
        Dim abytImage = Enumerable.Range(0, 1000).Select(Function(i) CByte(i Mod 251)).ToArray()
        Dim strTicket = Create("picture.png", abytImage.Length)
        ' The tail chunk (bytes 600 to 999) goes first, so the server must place chunks by offset,
        ' not by arrival order.
        Assert.True(Upload(strTicket, 600, abytImage.Skip(600).ToArray())("Success").Value(Of Boolean)())
        Assert.True(Upload(strTicket, 0, abytImage.Take(600).ToArray())("Success").Value(Of Boolean)())
        Assert.True(Complete(strTicket)("Success").Value(Of Boolean)())

        Dim jtImage = ListNew(jtBefore).Single()
        Assert.Equal("Image", jtImage("DisplayType").ToString())
        Assert.Equal("image/png", jtImage("MimeType").ToString())
        Dim strId = jtImage("ID").ToString()
        ' Each fetch must return the whole file with its MIME type and counts one impression,
        ' giving the 2 checked below.
        For i = 1 To 2
            Dim hrm = Send("GET", "api/adverts/" & strId)
            Assert.Equal("image/png", hrm.Content.Headers.ContentType.MediaType)
            Assert.Equal(abytImage, hrm.Content.ReadAsByteArrayAsync().Result)
        Next
        Assert.Equal(2, InProcess.Run(Function() Database.Instance.Adverts.Find(Guid.Parse(strId)).Impressions))

        jtBefore = Api("GET", "api/adverts")
        ' A 4-byte .mp4 sent in one chunk; only its display type is checked, which differs from
        ' the .png case above.
        strTicket = Create("clip.mp4", 4)
        Upload(strTicket, 0, {1, 2, 3, 4})
        Complete(strTicket)
        Assert.Equal("Video", ListNew(jtBefore).Single()("DisplayType").ToString())
    End Sub

    <Fact>
    Public Sub UploadErrorsAreReported()
        ' Without a session cookie, creating an advert is refused with 401 and a plain-text body.
        Dim hrm = Send("POST", "api/adverts", New With {.Name = "Advert", .FileName = "a.png", .Length = 5, .FileSize = 10})
        Assert.Equal(HttpStatusCode.Unauthorized, hrm.StatusCode)
        Assert.Equal("Not authorized", hrm.Content.ReadAsStringAsync().Result)

        ' A random GUID was never issued as a ticket, so both upload and complete reject it.
        Assert.Equal("Invalid upload ticket", Upload(Guid.NewGuid().ToString(), 0, {1})("ErrorMessage").ToString())
        Assert.Equal("Invalid upload ticket", Complete(Guid.NewGuid().ToString())("ErrorMessage").ToString())
        Dim jtBefore = Api("GET", "api/adverts")
        Dim strTicket = Create("a.png", 10)
        ' Declared size is 10 bytes; 3 bytes at offset 8 would end at byte 11, past the end.
        Assert.Equal("Chunk is outside the declared file size", Upload(strTicket, 8, {1, 2, 3})("ErrorMessage").ToString())
        ' An unfinished advert is neither listed nor served, and neither is an unknown one.
        Assert.Empty(ListNew(jtBefore))
        Dim gTicket = Guid.Parse(strTicket)
        ' The listing hides this advert, so its ID is read from the database by the ticket the
        ' create call returned.
        Dim strUnfinished = InProcess.Run(Function() Database.Instance.Adverts.Single(Function(a) a.UploadTicketNum = gTicket).ID.ToString())
        Assert.Equal(HttpStatusCode.NotFound, Send("GET", "api/adverts/" & strUnfinished).StatusCode)
        Assert.Equal(HttpStatusCode.NotFound, Send("GET", "api/adverts/" & Guid.NewGuid().ToString()).StatusCode)

        ' With an empty storage path, create answers with an error message instead of a ticket.
        SetConfig("AdvertStoragePath", "")
        Dim jt = Api("POST", "api/adverts", New With {.Name = "Advert", .FileName = "a.png", .Length = 5, .FileSize = 10}, strSessionKey:=m_strSessionKey)
        Assert.Equal("Upload storage is not correctly configured on the server", jt("ErrorMessage").ToString())
        ' The listing is empty while the path is blank, whatever adverts earlier tests finished.
        Assert.Empty(Api("GET", "api/adverts"))
    End Sub
End Class
