Imports System.IO
Imports System.ServiceModel.Syndication
Imports System.ServiceModel.Web
Imports DormeZo.Samples.ComicSyndication.ComicProvider
Imports DormeZo.Samples.ComicSyndication.Service

Namespace Global.DormeZo.Samples.ComicSyndication

    ''' <summary>
    ''' The HTTP face of ComicManager: each operation answers from the ComicManager call of the
    ''' same name, and an item that ComicManager does not find is answered 404 Not Found.
    ''' </summary>
    Public Class ComicService
        Implements IComicService

        ''' <summary>
        ''' The comic query runs inside MakeFeed, and each comic becomes one Atom entry built by
        ''' MakeComicEntry.
        ''' </summary>
        Public Function GetComics() As Atom10FeedFormatter Implements IComicService.GetComics
            Return MakeFeed("Comics", From c In ComicManager.GetComics() Select MakeComicEntry(c))
        End Function

        Public Function GetComicById(ByVal comicId As String) As Atom10ItemFormatter Implements IComicService.GetComicById
            Dim comic As Comic = ComicManager.GetComicById(comicId)
            ' When ComicManager returns Nothing, NotFound has already set 404, and returning
            ' Nothing leaves the response without an entry.
            Return If(NotFound(comic), Nothing, New Atom10ItemFormatter(MakeComicEntry(comic)))
        End Function

        Public Function GetComicVols(ByVal comicId As String) As Atom10FeedFormatter Implements IComicService.GetComicVols
            ' A list is not passed through NotFound, so the answer is a feed with as many entries
            ' as ComicManager returns, possibly none.
            Return MakeFeed("Volumes", From v In ComicManager.GetComicVols(comicId) Select MakeContentEntry(v))
        End Function

        Public Function GetComicVolById(ByVal comicId As String, ByVal volId As String) As Atom10ItemFormatter Implements IComicService.GetComicVolById
            Dim vol As ComicContent = ComicManager.GetComicVolById(comicId, volId)
            Return If(NotFound(vol), Nothing, New Atom10ItemFormatter(MakeContentEntry(vol)))
        End Function

        Public Function GetComicChapters(ByVal comicId As String) As Atom10FeedFormatter Implements IComicService.GetComicChapters
            Return MakeFeed("Chapters", From c In ComicManager.GetComicChapters(comicId) Select MakeContentEntry(c))
        End Function

        Public Function GetComicChapterById(ByVal comicId As String, ByVal chapterId As String) As Atom10ItemFormatter Implements IComicService.GetComicChapterById
            Dim chapter As ComicContent = ComicManager.GetComicChapterById(comicId, chapterId)
            Return If(NotFound(chapter), Nothing, New Atom10ItemFormatter(MakeContentEntry(chapter)))
        End Function

        Public Function GetPictureFromChapter(ByVal comicId As String, ByVal chapterId As String, ByVal pictureId As String) As Stream Implements IComicService.GetPictureFromChapter
            ' OpenPicture both answers 404 for a missing picture and sets the content type, so the
            ' two picture operations differ only in which ComicManager lookup they use.
            Return OpenPicture(ComicManager.GetPictureFromChapter(comicId, chapterId, pictureId))
        End Function

        Public Function GetPictureFromVol(ByVal comicId As String, ByVal volId As String, ByVal pictureId As String) As Stream Implements IComicService.GetPictureFromVol
            Return OpenPicture(ComicManager.GetPictureFromVol(comicId, volId, pictureId))
        End Function

        ''' <summary>
        ''' Sets the answer to 404 Not Found when ComicManager found nothing.
        ''' </summary>
        Private Shared Function NotFound(ByVal item As Object) As Boolean
            ' Setting the status does not end the operation; each caller must still return Nothing
            ' itself when this gives True.
            If item Is Nothing Then
                WebOperationContext.Current.OutgoingResponse.SetStatusAsNotFound()
            End If
            Return item Is Nothing
        End Function

        ''' <summary>
        ''' The URL of a path below this service, with each id escaped as one segment.
        ''' </summary>
        Private Shared Function MakeUrl(ByVal ParamArray segments() As String) As Uri
            ' BaseUri is the service address matched for this request. It is reachable only while
            ' an operation runs, which is why entries must be built before the operation returns.
            Dim baseUri As Uri = WebOperationContext.Current.IncomingRequest.UriTemplateMatch.BaseUri
            Return New Uri(baseUri.AbsoluteUri.TrimEnd("/"c) & "/comics/" & String.Join("/", From s In segments Select Uri.EscapeDataString(s)))
        End Function

        ''' <summary>
        ''' The entries are made here, while the request's context that MakeUrl reads still exists;
        ''' the feed is written after the operation returns.
        ''' </summary>
        Private Shared Function MakeFeed(ByVal title As String, ByVal items As IEnumerable(Of SyndicationItem)) As Atom10FeedFormatter
            ' The feed carries only a title; its description and alternate link are left as
            ' Nothing.
            Return New Atom10FeedFormatter(New SyndicationFeed(title, Nothing, Nothing, items.ToList()))
        End Function

        Private Shared Function MakeEntry(ByVal item As ItemBase, ByVal url As Uri) As SyndicationItem
            ' Casting Nothing to SyndicationContent picks the constructor overload that takes
            ' content. The url becomes the entry's alternate link, and DateModified becomes its
            ' last-updated time.
            Dim entry As New SyndicationItem(item.Title, DirectCast(Nothing, SyndicationContent), url, item.Id, item.DateModified)
            entry.PublishDate = item.DateCreated
            ' item.Image is linked as given, not through MakeUrl, so it points wherever
            ' ComicManager's item says. The link's length is always 0.
            entry.Links.Add(New SyndicationLink(item.Image, "related", Nothing, item.ImageMimeType, 0))
            Return entry
        End Function

        Private Shared Function MakeComicEntry(ByVal comic As Comic) As SyndicationItem
            Dim entry As SyndicationItem = MakeEntry(comic, MakeUrl(comic.Id))
            ' A comic without a description still gets a summary, which the tests read as empty
            ' text.
            entry.Summary = New TextSyndicationContent(comic.Description)
            Return entry
        End Function

        ''' <summary>
        ''' A volume's or chapter's entry, with an enclosure link for each of its pictures.
        ''' </summary>
        Private Shared Function MakeContentEntry(ByVal content As ComicContent) As SyndicationItem
            ' Any ItemType other than Vol is treated as a chapter. The segment matches the
            ' contract's templates, so Comic A's Vol1 gets the URL …/comics/Comic%20A/vols/Vol1,
            ' which GetComicVolById answers.
            Dim kind As String = If(content.ItemType = ContentType.Vol, "vols", "chapters")
            Dim entry As SyndicationItem = MakeEntry(content, MakeUrl(content.ComicId, kind, content.Id))
            For Each p As Picture In content.Items
                ' Each enclosure URL has the shape of the picture templates, such as
                ' …/vols/Vol1/page1.png, and carries the picture's MimeType and Size.
                entry.Links.Add(SyndicationLink.CreateMediaEnclosureLink(MakeUrl(content.ComicId, kind, content.Id, p.Id), p.MimeType, p.Size))
            Next
            Return entry
        End Function

        Private Shared Function OpenPicture(ByVal picture As Picture) As Stream
            If NotFound(picture) Then
                Return Nothing
            End If
            ' The content type must be set before the stream is returned, because the body is
            ' written afterwards.
            WebOperationContext.Current.OutgoingResponse.ContentType = picture.MimeType
            ' The picture is read from the server's disk through the local path of ItemUrl. If the
            ' file has vanished since the lookup, OpenRead throws here instead of giving 404.
            Return File.OpenRead(picture.ItemUrl.LocalPath)
        End Function

    End Class
End Namespace
