Imports DormeZo.Samples.ComicSyndication.ComicProvider

Public Class ComicManagerTests

    <Fact>
    Public Sub EachCallIsAnsweredByTheConfiguredDefaultProvider()
        ' Reading ComicsFolder.Root creates the comics folder first. The cast fails unless the
        ' configured default provider is the file-system provider, and its path must be that
        ' folder.
        Assert.Equal(ComicsFolder.Root, DirectCast(ComicManager.Provider, Providers.FileSystemComicProvider).ComicsPath)

        ' ComicsFolder makes exactly two comics, Comic A and Comic B.
        Assert.Equal(2, ComicManager.GetComics().Count)
        Assert.Equal("the file Comic A/description.txt", ComicManager.GetComicById("Comic A").Description)
        Assert.Equal("Vol1", ComicManager.GetComicVols("Comic A").Single().Id)
        Assert.Equal("Volume 1", ComicManager.GetComicVolById("Comic A", "Vol1").Title)
        Assert.Equal("Chapter1", ComicManager.GetComicChapters("Comic A").Single().Id)
        Assert.Equal("Chapter 1", ComicManager.GetComicChapterById("Comic A", "Chapter1").Title)

        Dim chapterPicture As Picture = ComicManager.GetPictureFromChapter("Comic A", "Chapter1", "page1.jpg")
        ' ItemId names the chapter or volume holding the picture, and ItemType tells which of the
        ' two it is.
        Assert.Equal({"page1.jpg", "Chapter1"}, {chapterPicture.Id, chapterPicture.ItemId})
        Assert.Equal(ContentType.Chapter, chapterPicture.ItemType)
        Dim volPicture As Picture = ComicManager.GetPictureFromVol("Comic A", "Vol1", "page1.png")
        Assert.Equal({"page1.png", "Vol1"}, {volPicture.Id, volPicture.ItemId})
        Assert.Equal(ContentType.Vol, volPicture.ItemType)
    End Sub

    <Fact>
    Public Sub AnEmptyIdIsRefusedNamingTheFirstMissingParameter()
        ' The lambda runs the action, requires an ArgumentNullException, and returns the parameter
        ' it names. An empty string is refused the same way as Nothing.
        Dim paramName = Function(failing As Action) Assert.Throws(Of ArgumentNullException)(failing).ParamName

        Assert.Equal("comicId", paramName(Sub() ComicManager.GetComicById(Nothing)))
        Assert.Equal("comicId", paramName(Sub() ComicManager.GetComicVols("")))
        Assert.Equal("comicId", paramName(Sub() ComicManager.GetComicChapters("")))
        ' With both ids empty, comicId is named, so parameters are checked in order and only the
        ' first failure is reported.
        Assert.Equal("comicId", paramName(Sub() ComicManager.GetComicVolById("", "")))
        Assert.Equal("volId", paramName(Sub() ComicManager.GetComicVolById("Comic A", "")))
        Assert.Equal("chapterId", paramName(Sub() ComicManager.GetComicChapterById("Comic A", Nothing)))
        Assert.Equal("comicId", paramName(Sub() ComicManager.GetPictureFromChapter("", "", "")))
        Assert.Equal("chapterId", paramName(Sub() ComicManager.GetPictureFromChapter("Comic A", "", "")))
        ' pictureId is named only once comicId and chapterId are both set.
        Assert.Equal("pictureId", paramName(Sub() ComicManager.GetPictureFromChapter("Comic A", "Chapter1", "")))
        Assert.Equal("volId", paramName(Sub() ComicManager.GetPictureFromVol("Comic A", "", "page1.png")))
        Assert.Equal("pictureId", paramName(Sub() ComicManager.GetPictureFromVol("Comic A", "Vol1", Nothing)))
    End Sub

    ''' <summary>
    ''' This is the start of an add element for the file-system provider. Each InlineData appends
    ''' its own attributes and the closing /&gt;.
    ''' </summary>
    Private Const FileSystemProvider As String = "<add name=""FileSystem"" type=""DormeZo.Samples.ComicSyndication.ComicProvider.Providers.FileSystemComicProvider, DormeZo.Samples.ComicSyndication.ComicProvider"" "

    ''' <summary>
    ''' ComicManager keeps its setup for the life of its application domain, so each faulty
    ''' configuration is read in a domain of its own, where ComicManager is called twice.
    ''' </summary>
    <Theory>
    <InlineData("<Providers>" & FileSystemProvider & "comicsPath=""comics""/></Providers>", "ProviderException: You must specify a valid default provider.")>
    <InlineData("<DefaultProvider value=""FileSystem""/>", "ProviderException: You must specify a valid default provider.")>
    <InlineData("<DefaultProvider value=""Other""/><Providers>" & FileSystemProvider & "comicsPath=""comics""/></Providers>", "ConfigurationErrorsException: You must specify a default provider for the feature.")>
    <InlineData("<DefaultProvider value=""FileSystem""/><Providers>" & FileSystemProvider & "/></Providers>", "ProviderException: The comicsPath attribute of the provider is not set.")>
    Public Sub ASetupFaultFailsAndIsThrownAgainOnLaterCalls(ByVal comicService As String, ByVal exception As String)
        ' The value is unused; the read only makes sure the comics folder exists before the new
        ' domain reads the configuration.
        Dim comics As String = ComicsFolder.Root
        Dim configFile As String = Path.GetTempFileName()
        ' The file holds only the section declaration and a comicService element wrapping the
        ' case's XML.
        File.WriteAllText(configFile, "<configuration><configSections><section name=""comicService"" type=""DormeZo.Samples.ComicSyndication.Configuration.ComicServiceSection, DormeZo.Samples.ComicSyndication""/></configSections>" & _
                                      "<comicService>" & comicService & "</comicService></configuration>")
        ' The domain takes this test's base folder, so it can load the same assemblies, and the
        ' temporary file as its configuration.
        Dim domain As AppDomain = AppDomain.CreateDomain("faulty setup", Nothing, _
            New AppDomainSetup With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = configFile})
        Try
            ' CallTwice runs inside the new domain. Results come back through SetData and GetData
            ' as a string and a Boolean.
            domain.DoCallBack(AddressOf CallTwice)
            ' StartsWith lets the message continue past the expected text.
            Assert.StartsWith(exception, CStr(domain.GetData("exception")))
            Assert.True(CBool(domain.GetData("thrownAgain")))
        Finally
            ' Unloading the domain discards its ComicManager state before the file is deleted.
            AppDomain.Unload(domain)
            File.Delete(configFile)
        End Try
    End Sub

    ''' <summary>
    ''' CallTwice calls two different operations. thrownAgain is True only when both threw the very
    ''' same exception object, so a failed setup is kept and rethrown rather than tried again.
    ''' </summary>
    Private Shared Sub CallTwice()
        Dim first As Exception = Nothing
        Dim second As Exception = Nothing
        Try
            ComicManager.GetComics()
        Catch e As Exception
            first = e
        End Try
        Try
            ComicManager.GetComicById("Comic A")
        Catch e As Exception
            second = e
        End Try
        ' If the first call succeeds, the text "none" makes the assertion fail with a readable
        ' value.
        AppDomain.CurrentDomain.SetData("exception", If(first Is Nothing, "none", first.GetType().Name & ": " & first.Message))
        AppDomain.CurrentDomain.SetData("thrownAgain", first IsNot Nothing AndAlso first Is second)
    End Sub

End Class
