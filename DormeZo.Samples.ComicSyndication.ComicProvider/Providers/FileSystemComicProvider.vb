#Region "Using directives"
Imports System.Collections.ObjectModel

Imports DormeZo.Samples.ComicSyndication.Extensions
#End Region

Namespace Providers

    ''' <summary>
    ''' ComicProvider based on file system
    ''' </summary>
    Public Class FileSystemComicProvider
        Inherits ComicProvider

#Region "Const"
        ''' <summary>
        ''' Search pattern for an item's cover file; SetItemBase takes the first top-level match
        ''' whatever its extension, e.g. image.png or image.jpg.
        ''' </summary>
        Private Const STR_ImageFileName As String = "image.*"
        ''' <summary>
        ''' Optional plain-text file in a comic folder; its whole text becomes the comic's
        ''' description.
        ''' </summary>
        Private Const STR_DescriptionFileName As String = "description.txt"

        ''' <summary>
        ''' Folder-name patterns for volumes and chapters; MakeContent also strips the text before
        ''' the trailing asterisk, e.g. "Vol", from titles.
        ''' </summary>
        Private Const STR_Vol As String = "Vol*"
        Private Const STR_Chapter As String = "Chapter*"
#End Region

#Region "Private members"
        ''' <summary>
        ''' Full path of the comics root, set by Initialize; every id is resolved against it, so
        ''' Initialize must run before any Get method.
        ''' </summary>
        Private _comicsPath As String
#End Region

#Region "Properties"
        ''' <summary>
        ''' Path to folder with comics
        ''' </summary>
        Public ReadOnly Property ComicsPath() As String
            Get
                Return _comicsPath
            End Get
        End Property
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Initialize the ComicProvider 
        ''' </summary>
        Public Overrides Sub Initialize(ByVal name As String, ByVal config As System.Collections.Specialized.NameValueCollection)
            MyBase.Initialize(name, config)

            ' comicsPath contains path to folder with comics
            Dim comicsPath As String = config.Get("comicsPath")

            ' A missing comicsPath key, for which Get returns Nothing, and a folder that does not
            ' exist (including an empty value) both stop initialization with a ProviderException.
            If comicsPath Is Nothing Then
                Throw New Configuration.Provider.ProviderException(My.Resources.FileSystemComicProvider.ComicsPathNotSet)
            End If

            If Not IO.Directory.Exists(comicsPath) Then
                Throw New Configuration.Provider.ProviderException(My.Resources.FileSystemComicProvider.ComicsPathNotExists)
            End If

            ' Storing the full path turns a relative setting such as "Comics" into an absolute
            ' one, which the Uri constructors and IsInFolder prefix checks below need.
            Dim di As New IO.DirectoryInfo(comicsPath)
            _comicsPath = di.FullName
        End Sub

        ''' <summary>
        ''' Returns all comics.
        ''' </summary>
        Public Overrides Function GetComics() As System.Collections.Generic.List(Of Comic)
            ' Every top-level subfolder of the root is one comic; files in the root are ignored
            ' and deeper folders are not searched here.
            Dim folders As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(_comicsPath, FileIO.SearchOption.SearchTopLevelOnly, "*")
            Dim returnList As New List(Of Comic)
            For Each p As String In folders
                returnList.Add(MakeComic(p))
            Next

            Return returnList
        End Function

        ''' <summary>
        ''' Appends a directory separator unless the path already ends with one. Example:
        ''' "C:\Comics" (length 9, last separator at 2) becomes "C:\Comics\", while "C:\Comics\"
        ''' (length 10, last separator at 9) is returned as is; an empty string gives 0 - (-1) = 1
        ''' and is returned unchanged. The trailing separator makes a base Uri treat the last
        ''' segment as a folder and keeps IsInFolder from accepting a sibling such as
        ''' "C:\ComicsOld".
        ''' </summary>
        Private Shared Function MakeBasePath(ByVal basePath As String) As String
            If (basePath.Length - basePath.LastIndexOf(IO.Path.DirectorySeparatorChar)) <= 1 Then
                Return basePath
            End If
            Return basePath & IO.Path.DirectorySeparatorChar
        End Function

        ''' <summary>
        ''' Whether path, once resolved, lies inside folder, so that no id leads out of the comics folder.
        ''' </summary>
        Private Shared Function IsInFolder(ByVal folder As String, ByVal path As String) As Boolean
            ' Both paths go through GetFullPath, so ".." segments collapse before the
            ' case-sensitive prefix test; the folder itself, lacking the trailing separator, does
            ' not count as inside.
            Return IO.Path.GetFullPath(path).StartsWith(MakeBasePath(IO.Path.GetFullPath(folder)))
        End Function

        ''' <summary>
        ''' Fills the fields shared by comics and content folders. The id is the folder's path
        ''' relative to basePath: with base C:\Comics and folder C:\Comics\My Comic, MakeRelativeUri
        ''' gives "My%20Comic", which is unescaped to "My Comic".
        ''' </summary>
        Private Sub SetItemBase(ByVal basePath As String, ByVal di As IO.DirectoryInfo, ByVal item As ItemBase)
            Dim basePathUri As New Uri(MakeBasePath(basePath))
            Dim itemUri As New Uri(di.FullName)
            Dim relativeItemUri As Uri

            relativeItemUri = basePathUri.MakeRelativeUri(itemUri)

            Dim id As String = Uri.UnescapeDataString(relativeItemUri.ToString())

            item.Id = id
            item.Title = di.Name
            Dim fi As IO.FileInfo

            ' The first image.* file in the folder is the cover; with none, the GetNoImage
            ' fallback is used, and the MIME type follows whichever Uri was chosen.
            fi = di.GetFiles(STR_ImageFileName, IO.SearchOption.TopDirectoryOnly).FirstOrDefault
            item.Image = If(fi IsNot Nothing, New Uri(fi.FullName), GetNoImage)
            item.ImageMimeType = GetMIMEType(item.Image.ToString)

            ' ItemUrl is the local folder as a file Uri.
            item.ItemUrl = New Uri(di.FullName)
            item.DateCreated = di.CreationTime
            item.DateModified = di.LastWriteTime
        End Sub

        ''' <summary>
        ''' Builds a comic from its folder: base fields relative to the root, then description, then
        ''' the title wrapped in the ComicTitle format. The title must be formatted after
        ''' SetItemBase, which sets it to the bare folder name.
        ''' </summary>
        Private Function MakeComic(ByVal d As String) As Comic
            ' get info about the comic
            Dim di As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(d)
            Dim thisComic As New Comic

            ' set base properties
            SetItemBase(ComicsPath, di, thisComic)

            ' try read description
            Dim descriptionFile As String = IO.Path.Combine(di.FullName, STR_DescriptionFileName)
            ' A comic without description.txt gets an empty description rather than Nothing.
            thisComic.Description = If(My.Computer.FileSystem.FileExists(descriptionFile), My.Computer.FileSystem.ReadAllText(descriptionFile), "")

            thisComic.Title = String.Format(My.Resources.FileSystemComicProvider.ComicTitle, thisComic.Title)
            Return thisComic
        End Function

        ''' <summary>
        ''' Builds a volume or chapter from its folder. Ids come from comicPath, so a chapter's id
        ''' is relative to its comic folder, e.g. "Chapter 1", which is how GetComicChapterById and
        ''' GetComicVolById resolve it back. Size and MimeType are reset because a folder has
        ''' neither.
        ''' </summary>
        Private Function MakeContent(ByVal comicId As String, ByVal comicPath As String, ByVal type As ContentType, ByVal path As String) As ComicContent
            Dim di As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(path)
            Dim content As New ComicContent(type) With {.ComicId = comicId}


            ' set base properties
            SetItemBase(comicPath, di, content)

            With content
                .Size = 0
                .MimeType = ""
            End With

            ' A picture is a file whose extension GetMIMEType knows.
            Dim images = From x As IO.FileInfo In di.GetFiles _
                                 Where GetMIMEType(x.Name) <> ""

            ' The query is deferred, so the folder is listed here and again by FirstOrDefault
            ' below; pictures are added in the order GetFiles returns them, and files whose
            ' extension GetMIMEType does not recognize are skipped.
            For Each p As IO.FileInfo In images
                ' make picture
                content.Items.Add(MakePicture(comicId, content.Id, di.FullName, content.ItemType, p))
            Next

            Dim fi = images.FirstOrDefault

            ' When the folder holds any picture, the first one replaces the cover chosen by
            ' SetItemBase; otherwise that cover or the GetNoImage fallback stays.
            If fi IsNot Nothing Then
                content.Image = New Uri(fi.FullName)
                content.ImageMimeType = GetMIMEType(fi.FullName)
            End If

            If type = ContentType.Chapter Then
                ' The prefix is the pattern without its asterisk. Example: folder "Chapter 12"
                ' loses "Chapter", leaving " 12", trimmed to "12" and put into the ChapterTitle
                ' format. Replace removes every case-sensitive occurrence, not only a leading one.
                content.Title = String.Format(My.Resources.FileSystemComicProvider.ChapterTitle, content.Title.Replace(STR_Chapter.Substring(0, STR_Chapter.Length - 1), "").Trim)
            ElseIf type = ContentType.Vol Then
                ' Volumes follow the same rule with "Vol" and the VolTitle format, e.g. "Vol 3"
                ' gives "3".
                content.Title = String.Format(My.Resources.FileSystemComicProvider.VolTitle, content.Title.Replace(STR_Vol.Substring(0, STR_Vol.Length - 1), "").Trim)
            End If

            Return content
        End Function

        ''' <summary>
        ''' Builds a picture whose id is its file path relative to basepath, with "/" turned into
        ''' ";" so the id fits one URL segment; unlike SetItemBase the id keeps URI escaping, e.g.
        ''' "page%2001.jpg", which the lookup methods undo with UnescapeDataString.
        ''' </summary>
        Private Function MakePicture(ByVal comicId As String, ByVal contentId As String, ByVal basepath As String, ByVal ItemType As ContentType, ByVal info As IO.FileInfo) As Picture
            Dim p As New Picture
            Dim basePathUri As New Uri(MakeBasePath(basepath))
            Dim itemUri As New Uri(info.FullName)
            Dim relativeItemUri As Uri

            relativeItemUri = basePathUri.MakeRelativeUri(itemUri)

            Dim id As String = relativeItemUri.ToString.Replace("/", ";")

            p.Id = id
            ' ItemId ties the picture to its volume or chapter, and ItemType says which of the two
            ' it is.
            p.ItemId = contentId
            p.ItemType = ItemType
            p.ComicId = comicId

            p.FileName = info.Name
            p.FileExtension = info.Extension
            p.ItemUrl = New Uri(info.FullName)
            ' CInt throws an OverflowException for a file larger than Integer.MaxValue bytes.
            p.Size = CInt(info.Length)
            ' The MIME type here comes from the extension alone, e.g. ".jpg".
            p.MimeType = GetMIMEType(p.FileExtension)

            p.DateCreated = info.CreationTime
            p.DateModified = info.LastWriteTime

            Return p
        End Function

        ''' <summary>
        ''' Ids use ";" where the path has "/"; the id is resolved against the root with a trailing
        ''' separator so it is appended rather than replacing the root's last segment. Null or empty
        ''' ids, missing folders and folders outside the root all give Nothing.
        ''' </summary>
        Public Overrides Function GetComicById(ByVal comicId As String) As Comic
            If comicId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim path As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                ' Uri resolution already collapses dot segments, so "..;Other" becomes a folder
                ' beside the root; IsInFolder rejects it even when it exists.
                If Not IO.Directory.Exists(path) OrElse Not IsInFolder(ComicsPath, path) Then
                    Return Nothing
                End If
                Return MakeComic(path)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Resolves the comic folder first, then the chapter id relative to that folder, checking
        ''' existence and containment at each level; the chapter must lie inside its comic, not just
        ''' inside the root.
        ''' </summary>
        Public Overrides Function GetComicChapterById(ByVal comicId As String, ByVal chapterId As String) As ComicContent
            If comicId.IsNotNullOrEmpty AndAlso chapterId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return Nothing
                End If

                Dim convertedChapterId As String = chapterId.Replace(";", "/")
                Dim chapterUri As New Uri(New Uri(MakeBasePath(comicPath), UriKind.Absolute), New Uri(convertedChapterId, UriKind.Relative))
                Dim path As String = Uri.UnescapeDataString(chapterUri.AbsolutePath)

                If Not IO.Directory.Exists(path) OrElse Not IsInFolder(comicPath, path) Then
                    Return Nothing
                End If

                ' comicId is passed on unchanged, so the content and its pictures carry the id as
                ' the caller gave it.
                Return MakeContent(comicId, comicPath, ContentType.Chapter, path)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Unlike the single-item lookups, this returns an empty list rather than Nothing for an
        ''' empty, missing or out-of-root comic id.
        ''' </summary>
        Public Overrides Function GetComicChapters(ByVal comicId As String) As System.Collections.Generic.List(Of ComicContent)
            Dim returnList As New List(Of ComicContent)

            If comicId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return returnList
                End If

                ' Only direct subfolders whose names match Chapter* count; other folders in the
                ' comic, such as volumes, are left to GetComicVols.
                Dim chapters As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(comicPath, FileIO.SearchOption.SearchTopLevelOnly, STR_Chapter)

                For Each c As String In chapters
                    returnList.Add(MakeContent(comicId, comicPath, ContentType.Chapter, c))
                Next
            End If

            Return returnList
        End Function

        ''' <summary>
        ''' Volume counterpart of GetComicChapterById, with the same two-level resolution and
        ''' checks.
        ''' </summary>
        Public Overrides Function GetComicVolById(ByVal comicId As String, ByVal volId As String) As ComicContent
            If comicId.IsNotNullOrEmpty AndAlso volId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return Nothing
                End If

                Dim convertedVolumeId As String = volId.Replace(";", "/")
                Dim volUri As New Uri(New Uri(MakeBasePath(comicPath), UriKind.Absolute), New Uri(convertedVolumeId, UriKind.Relative))
                Dim path As String = Uri.UnescapeDataString(volUri.AbsolutePath)

                If Not IO.Directory.Exists(path) OrElse Not IsInFolder(comicPath, path) Then
                    Return Nothing
                End If

                Return MakeContent(comicId, comicPath, ContentType.Vol, path)
            End If
            Return Nothing
        End Function

        Public Overrides Function GetComicVols(ByVal comicId As String) As System.Collections.Generic.List(Of ComicContent)
            Dim returnList As New List(Of ComicContent)

            If comicId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return returnList
                End If

                ' Vol* is matched as a file-system pattern, so any direct subfolder whose name
                ' begins with Vol counts, e.g. "Volume 2".
                Dim vols As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetDirectories(comicPath, FileIO.SearchOption.SearchTopLevelOnly, STR_Vol)

                For Each p As String In vols
                    returnList.Add(MakeContent(comicId, comicPath, ContentType.Vol, p))
                Next
            End If

            Return returnList
        End Function

        ''' <summary>
        ''' Resolves comic, chapter and picture in turn, each relative to the one before; the
        ''' picture must be an existing file inside the chapter folder, so its id has the form
        ''' MakePicture produced for MakeContent.
        ''' </summary>
        Public Overrides Function GetPictureFromChapter(ByVal comicId As String, ByVal chapterId As String, ByVal pictureId As String) As Picture
            If comicId.IsNotNullOrEmpty AndAlso chapterId.IsNotNullOrEmpty AndAlso pictureId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return Nothing
                End If

                Dim convertedChapterId As String = chapterId.Replace(";", "/")
                Dim chapterUri As New Uri(New Uri(MakeBasePath(comicPath), UriKind.Absolute), New Uri(convertedChapterId, UriKind.Relative))
                Dim chapterPath As String = Uri.UnescapeDataString(chapterUri.AbsolutePath)

                If Not IO.Directory.Exists(chapterPath) OrElse Not IsInFolder(comicPath, chapterPath) Then
                    Return Nothing
                End If

                Dim convertedPictureId As String = pictureId.Replace(";", "/")
                Dim pictureUri As New Uri(New Uri(MakeBasePath(chapterPath), UriKind.Absolute), New Uri(convertedPictureId, UriKind.Relative))
                Dim fullPicturePath As String = Uri.UnescapeDataString(pictureUri.AbsolutePath)

                If Not IO.File.Exists(fullPicturePath) OrElse Not IsInFolder(chapterPath, fullPicturePath) Then
                    Return Nothing
                End If

                ' The chapter folder's full path is the base for the picture id, matching what
                ' MakeContent passed to MakePicture, so the rebuilt id equals the listed one.
                Dim chapterDirectoryInfo As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(chapterPath)
                Dim file As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fullPicturePath)

                ' ItemId is the chapterId as the caller sent it, not recomputed from the folder.
                Return MakePicture(comicId, chapterId, chapterDirectoryInfo.FullName, ContentType.Chapter, file)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Volume counterpart of GetPictureFromChapter with the same three-level resolution; a
        ''' picture id only resolves here if that relative file exists inside the volume folder.
        ''' </summary>
        Public Overrides Function GetPictureFromVol(ByVal comicId As String, ByVal volId As String, ByVal pictureId As String) As Picture
            If comicId.IsNotNullOrEmpty AndAlso volId.IsNotNullOrEmpty AndAlso pictureId.IsNotNullOrEmpty Then
                Dim convertedID As String = comicId.Replace(";", "/")
                Dim comicUri As New Uri(New Uri(MakeBasePath(ComicsPath), UriKind.Absolute), New Uri(convertedID, UriKind.Relative))
                Dim comicPath As String = Uri.UnescapeDataString(comicUri.AbsolutePath)

                If Not IO.Directory.Exists(comicPath) OrElse Not IsInFolder(ComicsPath, comicPath) Then
                    Return Nothing
                End If

                Dim convertedVolumeId As String = volId.Replace(";", "/")
                Dim volUri As New Uri(New Uri(MakeBasePath(comicPath), UriKind.Absolute), New Uri(convertedVolumeId, UriKind.Relative))
                Dim volPath As String = Uri.UnescapeDataString(volUri.AbsolutePath)

                If Not IO.Directory.Exists(volPath) OrElse Not IsInFolder(comicPath, volPath) Then
                    Return Nothing
                End If

                Dim convertedPictureId As String = pictureId.Replace(";", "/")
                Dim pictureUri As New Uri(New Uri(MakeBasePath(volPath), UriKind.Absolute), New Uri(convertedPictureId, UriKind.Relative))
                Dim fullPicturePath As String = Uri.UnescapeDataString(pictureUri.AbsolutePath)

                If Not IO.File.Exists(fullPicturePath) OrElse Not IsInFolder(volPath, fullPicturePath) Then
                    Return Nothing
                End If

                Dim volDirectoryInfo As IO.DirectoryInfo = My.Computer.FileSystem.GetDirectoryInfo(volPath)
                Dim file As IO.FileInfo = My.Computer.FileSystem.GetFileInfo(fullPicturePath)

                ' The picture is tagged as belonging to a volume and carries volId as given.
                Return MakePicture(comicId, volId, volDirectoryInfo.FullName, ContentType.Vol, file)
            End If
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
