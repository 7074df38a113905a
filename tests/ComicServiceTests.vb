Imports System.ServiceModel
Imports System.ServiceModel.Syndication
Imports System.Xml
Imports DormeZo.Samples.ComicSyndication

''' <summary>
''' Opens the service as WinHost does, on the endpoint of the tests' configuration.
''' </summary>
Public Class ServiceHostFixture
    Implements IDisposable

    ''' <summary>
    ''' The address and endpoints are not set here, so they come from the tests' configuration file.
    ''' </summary>
    Private ReadOnly host As New ServiceHost(GetType(ComicService))

    Public Sub New()
        ' The comics folder is made before the service first reads the configuration.
        Dim comics As String = ComicsFolder.Root
        ' Opening fails if the configured port is already taken.
        host.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' xUnit makes one fixture for the whole class and disposes it after the class's last test,
        ' so the host stays open across all of them.
        host.Close()
    End Sub
End Class

Public Class ComicServiceTests
    Implements IClassFixture(Of ServiceHostFixture)

    Private Shared Function LoadFeed(ByVal path As String) As SyndicationFeed
        ' Given a URL string, XmlReader.Create fetches the document itself, so this reads the
        ' service's Atom response directly.
        Using reader As XmlReader = XmlReader.Create(BaseUrl & path)
            Return SyndicationFeed.Load(reader)
        End Using
    End Function

    Private Shared Function LoadEntry(ByVal path As String) As SyndicationItem
        Using reader As XmlReader = XmlReader.Create(BaseUrl & path)
            Return SyndicationItem.Load(reader)
        End Using
    End Function

    Private Shared Function LinkOf(ByVal entry As SyndicationItem, ByVal relation As String) As SyndicationLink
        ' Single fails when there is no link, or more than one, with that relation.
        Return entry.Links.Single(Function(l) l.RelationshipType = relation)
    End Function

    ''' <summary>
    ''' Asserts a picture's bytes and content type against the file.
    ''' </summary>
    Private Shared Sub AssertPicture(ByVal path As String, ByVal file As String, ByVal mimeType As String)
        Using client As New WebClient()
            ' The response bytes must equal the file on disk, which shows that the service streams
            ' the file without change.
            Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(ComicsFolder.Root, file)), client.DownloadData(BaseUrl & path))
            ' ResponseHeaders holds the headers of the last download, so this checks the type
            ' OpenPicture set.
            Assert.Equal(mimeType, client.ResponseHeaders(HttpResponseHeader.ContentType))
        End Using
    End Sub

    <Fact>
    Public Sub ListComics()
        Dim entries As List(Of SyndicationItem) = LoadFeed("comics").Items.ToList()

        Assert.Equal({"Comic A", "Comic B"}, entries.Select(Function(e) e.Id).OrderBy(Function(id) id))
        Dim comicA As SyndicationItem = entries.Single(Function(e) e.Id = "Comic A")
        Dim folder As New DirectoryInfo(Path.Combine(ComicsFolder.Root, "Comic A"))
        Assert.Equal("Comic A", comicA.Title.Text)
        Assert.Equal("the file Comic A/description.txt", comicA.Summary.Text)
        ' PublishDate comes from the folder's creation time and the update time from its last
        ' write. Both are compared in whole Unix seconds, so fractions of a second do not count.
        Assert.Equal(New DateTimeOffset(folder.CreationTime).ToUnixTimeSeconds(), comicA.PublishDate.ToUnixTimeSeconds())
        Assert.Equal(New DateTimeOffset(folder.LastWriteTime).ToUnixTimeSeconds(), comicA.LastUpdatedTime.ToUnixTimeSeconds())
        ' The alternate link is built by MakeUrl, with the space in the id escaped as %20.
        Assert.Equal(BaseUrl & "comics/Comic%20A", LinkOf(comicA, "alternate").Uri.AbsoluteUri)
        ' The related link is the image's path on the server, not a service URL.
        Assert.Equal(Path.Combine(folder.FullName, "image.png"), LinkOf(comicA, "related").Uri.LocalPath)
        Assert.Equal("image/png", LinkOf(comicA, "related").MediaType)
    End Sub

    <Fact>
    Public Sub OneComicById()
        Dim comicB As SyndicationItem = LoadEntry("comics/Comic%20B")

        Assert.Equal("Comic B", comicB.Id)
        ' Comic B has no description.txt, and its summary reads as empty text.
        Assert.Equal("", comicB.Summary.Text)
        Assert.Equal(BaseUrl & "comics/Comic%20B", LinkOf(comicB, "alternate").Uri.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub AnUnknownIdIsNotFound()
        ' The answer is 404 both for an unknown comic and for an unknown picture in an existing
        ' volume.
        Assert.Equal(HttpStatusCode.NotFound, StatusOf("comics/No%20such%20comic"))
        Assert.Equal(HttpStatusCode.NotFound, StatusOf("comics/Comic%20A/vols/Vol1/page9.png"))
    End Sub

    <Fact>
    Public Sub ListVolumes()
        Dim vol As SyndicationItem = LoadFeed("comics/Comic%20A/vols").Items.Single()

        Assert.Equal({"Vol1", "Volume 1"}, {vol.Id, vol.Title.Text})
        Assert.Equal(BaseUrl & "comics/Comic%20A/vols/Vol1", LinkOf(vol, "alternate").Uri.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub OneVolumeWithItsPictures()
        Dim enclosure As SyndicationLink = LinkOf(LoadEntry("comics/Comic%20A/vols/Vol1"), "enclosure")

        Assert.Equal(BaseUrl & "comics/Comic%20A/vols/Vol1/page1.png", enclosure.Uri.AbsoluteUri)
        Assert.Equal("image/png", enclosure.MediaType)
        ' The enclosure length equals the picture file's size in bytes.
        Assert.Equal(New FileInfo(Path.Combine(ComicsFolder.Root, "Comic A", "Vol1", "page1.png")).Length, enclosure.Length)
    End Sub

    <Fact>
    Public Sub ListChapters()
        Dim chapter As SyndicationItem = LoadFeed("comics/Comic%20A/chapters").Items.Single()

        Assert.Equal({"Chapter1", "Chapter 1"}, {chapter.Id, chapter.Title.Text})
        Assert.Equal(BaseUrl & "comics/Comic%20A/chapters/Chapter1", LinkOf(chapter, "alternate").Uri.AbsoluteUri)
    End Sub

    <Fact>
    Public Sub OneChapterWithItsPictures()
        Dim enclosure As SyndicationLink = LinkOf(LoadEntry("comics/Comic%20A/chapters/Chapter1"), "enclosure")

        Assert.Equal(BaseUrl & "comics/Comic%20A/chapters/Chapter1/page1.jpg", enclosure.Uri.AbsoluteUri)
        Assert.Equal("image/jpeg", enclosure.MediaType)
    End Sub

    <Fact>
    Public Sub APictureOfAChapter()
        ' The URL path is escaped; the file path is relative to ComicsFolder.Root.
        AssertPicture("comics/Comic%20A/chapters/Chapter1/page1.jpg", "Comic A/Chapter1/page1.jpg", "image/jpeg")
    End Sub

    <Fact>
    Public Sub APictureOfAVolume()
        AssertPicture("comics/Comic%20A/vols/Vol1/page1.png", "Comic A/Vol1/page1.png", "image/png")
    End Sub

End Class
