Imports System.Collections.Specialized
Imports System.Configuration.Provider
Imports DormeZo.Samples.ComicSyndication.ComicProvider
Imports DormeZo.Samples.ComicSyndication.ComicProvider.Providers

Public Class ComicProviderTests

    ''' <summary>
    ''' When comicsPath is Nothing, the key is left out entirely. The name given to Initialize,
    ''' "FileSystem", is the one the collection test looks up.
    ''' </summary>
    Private Shared Function MakeProvider(ByVal comicsPath As String) As FileSystemComicProvider
        Dim provider As New FileSystemComicProvider()
        Dim config As New NameValueCollection()
        If comicsPath IsNot Nothing Then
            config.Add("comicsPath", comicsPath)
        End If
        provider.Initialize("FileSystem", config)
        Return provider
    End Function

    <Fact>
    Public Sub ListsComicsVolumesAndChaptersWithTheirPictures()
        Dim provider As FileSystemComicProvider = MakeProvider(ComicsFolder.Root)

        Dim comics As List(Of Comic) = provider.GetComics()
        ' The order of comics is not assumed, so ids are sorted before comparing.
        Assert.Equal({"Comic A", "Comic B"}, comics.Select(Function(c) c.Id).OrderBy(Function(id) id))
        Dim comicA As Comic = comics.Single(Function(c) c.Id = "Comic A")
        ' ComicsFolder writes each file as "the file " plus its path, so this is the full text of
        ' description.txt.
        Assert.Equal("the file Comic A/description.txt", comicA.Description)
        Assert.Equal(Path.Combine(ComicsFolder.Root, "Comic A", "image.png"), comicA.Image.LocalPath)
        ' Each file holds only text, so image/png must come from the extension, not the content.
        Assert.Equal("image/png", comicA.ImageMimeType)

        Dim vol As ComicContent = provider.GetComicVols("Comic A").Single()
        ' The id is the folder name, while the title differs, with Vol1 giving "Volume 1".
        Assert.Equal({"Vol1", "Volume 1", "Comic A"}, {vol.Id, vol.Title, vol.ComicId})
        Assert.Equal(ContentType.Vol, vol.ItemType)
        Assert.Equal({"page1.png"}, vol.Items.Select(Function(p) p.Id))

        Dim chapter As ComicContent = provider.GetComicChapters("Comic A").Single()
        Assert.Equal({"Chapter1", "Chapter 1"}, {chapter.Id, chapter.Title})
        Assert.Equal(ContentType.Chapter, chapter.ItemType)
        Dim picture As Picture = chapter.Items.Single()
        Assert.Equal({"page1.jpg", "image/jpeg", "Chapter1"}, {picture.Id, picture.MimeType, picture.ItemId})
        ' The chapter has no image of its own, and its ImageMimeType is that of its only picture.
        Assert.Equal("image/jpeg", chapter.ImageMimeType)

        ' A comic with no volumes and an unknown comic both give an empty list, not Nothing or an
        ' exception.
        Assert.Empty(provider.GetComicVols("Comic B"))
        Assert.Empty(provider.GetComicChapters("No such comic"))
    End Sub

    <Fact>
    Public Sub FindsEachItemByIdAndGivesNothingForAnUnknownId()
        Dim provider As FileSystemComicProvider = MakeProvider(ComicsFolder.Root)

        Assert.Equal("Comic A", provider.GetComicById("Comic A").Title)
        Assert.Equal("Volume 1", provider.GetComicVolById("Comic A", "Vol1").Title)
        Assert.Equal("Chapter 1", provider.GetComicChapterById("Comic A", "Chapter1").Title)

        Dim volPicture As Picture = provider.GetPictureFromVol("Comic A", "Vol1", "page1.png")
        Assert.Equal(Path.Combine(ComicsFolder.Root, "Comic A", "Vol1", "page1.png"), volPicture.ItemUrl.LocalPath)
        Assert.Equal(ContentType.Vol, volPicture.ItemType)
        ' Size is the picture file's length in bytes.
        Assert.Equal(New FileInfo(volPicture.ItemUrl.LocalPath).Length, volPicture.Size)
        Dim chapterPicture As Picture = provider.GetPictureFromChapter("Comic A", "Chapter1", "page1.jpg")
        Assert.Equal(Path.Combine(ComicsFolder.Root, "Comic A", "Chapter1", "page1.jpg"), chapterPicture.ItemUrl.LocalPath)
        Assert.Equal(ContentType.Chapter, chapterPicture.ItemType)

        ' At provider level an unknown id gives Nothing; ComicManager instead throws for an empty
        ' one.
        Assert.Null(provider.GetComicById("No such comic"))
        Assert.Null(provider.GetComicVolById("Comic A", "Vol9"))
        Assert.Null(provider.GetComicChapterById("Comic B", "Chapter1"))
        Assert.Null(provider.GetPictureFromVol("Comic A", "Vol1", "page9.png"))
        Assert.Null(provider.GetPictureFromChapter("Comic A", "Chapter1", ""))
        ' An id of .. or a picture id mixing .., ; and %2e%2e must give Nothing, like any unknown
        ' id.
        Assert.Null(provider.GetComicById(".."))
        Assert.Null(provider.GetPictureFromChapter("Comic A", "Chapter1", "..;..;%2e%2e;Tests.dll"))
    End Sub

    <Fact>
    Public Sub InitializeRefusesAComicsPathNotSetOrNotAFolder()
        ' Initialize refuses both a missing comicsPath and one that is not an existing folder.
        Assert.Throws(Of ProviderException)(Sub() MakeProvider(Nothing))
        Assert.Throws(Of ProviderException)(Sub() MakeProvider(Path.Combine(ComicsFolder.Root, "No such folder")))
    End Sub

    <Fact>
    Public Sub AComicWithoutImageGetsTheEmbeddedNoImagePicture()
        Dim noImage As String = Path.Combine(Path.GetTempPath(), "noimage.png")
        ' The file is deleted first, so finding it afterwards shows the provider wrote it for
        ' Comic B.
        File.Delete(noImage)

        Dim comicB As Comic = MakeProvider(ComicsFolder.Root).GetComicById("Comic B")

        Assert.Equal(noImage, comicB.Image.LocalPath)
        Assert.Equal("image/png", comicB.ImageMimeType)
        ' Loading it as a bitmap requires real image data, unlike the text files ComicsFolder
        ' writes.
        Using saved As New System.Drawing.Bitmap(noImage)
            Assert.True(saved.Width > 0)
        End Using
    End Sub

    <Fact>
    Public Sub ProviderCollectionAdmitsOnlyComicProviders()
        Dim providers As New ComicProviderCollection()

        ' The collection refuses Nothing, naming "provider", and throws ArgumentException for a
        ' provider of any other type.
        Assert.Equal("provider", Assert.Throws(Of ArgumentNullException)(Sub() providers.Add(Nothing)).ParamName)
        Assert.Throws(Of ArgumentException)(Sub() providers.Add(New System.Configuration.LocalFileSettingsProvider()))

        providers.Add(MakeProvider(ComicsFolder.Root))
        ' The provider is found by the name passed to Initialize.
        Assert.IsType(Of FileSystemComicProvider)(providers("FileSystem"))
    End Sub

End Class
