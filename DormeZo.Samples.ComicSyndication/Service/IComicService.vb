Imports System.IO
Imports System.ServiceModel
Imports System.ServiceModel.Syndication
Imports System.ServiceModel.Web

Namespace Global.DormeZo.Samples.ComicSyndication.Service

    ''' <summary>
    ''' The comic feed over HTTP: comics, their volumes and chapters in Atom, and their pictures.
    ''' </summary>
    <ServiceContract()> _
    Public Interface IComicService

        ''' <summary>
        ''' Each UriTemplate is relative to the endpoint's base address. A {name} segment binds,
        ''' unescaped, to the parameter of the same name, so comics/Comic%20A gives comicId "Comic
        ''' A".
        ''' </summary>
        <OperationContract(), WebGet(UriTemplate:="comics")> _
        Function GetComics() As Atom10FeedFormatter

        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}")> _
        Function GetComicById(ByVal comicId As String) As Atom10ItemFormatter

        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/vols")> _
        Function GetComicVols(ByVal comicId As String) As Atom10FeedFormatter

        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/vols/{volId}")> _
        Function GetComicVolById(ByVal comicId As String, ByVal volId As String) As Atom10ItemFormatter

        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/chapters")> _
        Function GetComicChapters(ByVal comicId As String) As Atom10FeedFormatter

        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/chapters/{chapterId}")> _
        Function GetComicChapterById(ByVal comicId As String, ByVal chapterId As String) As Atom10ItemFormatter

        ''' <summary>
        ''' Pictures sit one segment below a chapter or volume. The literal chapters and vols
        ''' segments keep this template and GetPictureFromVol's apart.
        ''' </summary>
        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/chapters/{chapterId}/{pictureId}")> _
        Function GetPictureFromChapter(ByVal comicId As String, ByVal chapterId As String, ByVal pictureId As String) As Stream

        ''' <summary>
        ''' ComicService builds each volume's enclosure URLs in this shape, so a link from a volume
        ''' entry leads here.
        ''' </summary>
        <OperationContract(), WebGet(UriTemplate:="comics/{comicId}/vols/{volId}/{pictureId}")> _
        Function GetPictureFromVol(ByVal comicId As String, ByVal volId As String, ByVal pictureId As String) As Stream

    End Interface
End Namespace
