' Defines the abstract contract a configured comic source must implement: lookups for comics,
' their volumes and chapters, and single pictures within either. It also offers two helpers that
' derived classes can use for a placeholder image and for MIME types. ComicProviderCollection
' holds providers by name and accepts only ComicProvider instances, so its typed indexer can cast
' without checking.
Imports System.IO

Public MustInherit Class ComicProvider
  Inherits System.Configuration.Provider.ProviderBase

  'This methods cover the Comics themselves...
  Public MustOverride Function GetComics() As List(Of Comic)
  Public MustOverride Function GetComicById(comicId As String) As Comic

  Public MustOverride Function GetComicVols(comicId As String) As List(Of ComicContent)
  Public MustOverride Function GetComicVolById(comicId As String, volId As String) As ComicContent

  Public MustOverride Function GetComicChapters(comicId As String) As List(Of ComicContent)
  Public MustOverride Function GetComicChapterById(comicId As String, chapterId As String) As ComicContent

  Public MustOverride Function GetPictureFromChapter(comicId As String, chapterId As String, pictureId As String) As Picture
  Public MustOverride Function GetPictureFromVol(comicId As String, volId As String, pictureId As String) As Picture

  ''' <summary>
  ''' Writes the embedded placeholder bitmap to noimage.png in the temp folder only when no file by
  ''' that name exists, so later calls reuse whatever file is already there. It then returns a file
  ''' Uri pointing at that path.
  ''' </summary>
  Protected Friend Function GetNoImage() As Uri
    Dim imagePath As String = Path.Combine(Path.GetTempPath, "noimage.png")
    If Not File.Exists(imagePath) Then
      Using NewImage As System.Drawing.Bitmap = My.Resources.ComicProvider.NoImage
        NewImage.Save(imagePath, System.Drawing.Imaging.ImageFormat.Png)
      End Using
    End If

    Return New Uri(imagePath)
  End Function

  Protected Friend Function GetMIMEType(ByVal filename As String) As String
    ' determine the filetype                         
    Dim Ext As String = IO.Path.GetExtension(filename)

    ' Matching ignores case; ".jpeg" or a name with no extension returns the empty string.
    Select Case Ext.ToLowerInvariant()
      Case ".jpg"
        Return "image/jpeg"
      Case ".png"
        Return "image/png"
      Case ".gif"
        Return "image/gif"
      Case ".bmp"
        Return "image/bmp"
    End Select

    Return ""
  End Function


End Class

#Region "Collection Class"
Public Class ComicProviderCollection
  Inherits System.Configuration.Provider.ProviderCollection

  ''' <summary>
  ''' Rejects Nothing and any provider that is not a ComicProvider before the base class stores the
  ''' entry, which keeps the cast in Item valid.
  ''' </summary>
  Public Overloads Overrides Sub Add(ByVal provider As System.Configuration.Provider.ProviderBase)
    'Add the entry.
    If provider Is Nothing Then
      Throw New ArgumentNullException(My.Resources.ComicProviderCollection.ArgumentNull)
    End If

    If Not (TypeOf provider Is ComicProvider) Then
      Throw New ArgumentException(My.Resources.ComicProviderCollection.ArgumentTypeErr)
    End If

    MyBase.Add(provider)
  End Sub

  ''' <summary>
  ''' The cast cannot fail on a stored entry, because Add only admits ComicProvider instances.
  ''' </summary>
  Default Public Shadows ReadOnly Property Item(ByVal name As String) As ComicProvider
    Get
      Return CType(MyBase.Item(name), ComicProvider)
    End Get
  End Property

  ''' <summary>
  ''' Typed overload so callers can copy straight into a ComicProvider array instead of the base
  ''' collection's untyped one.
  ''' </summary>
  Public Shadows Sub CopyTo(ByVal array() As ComicProvider, ByVal index As Integer)
    MyBase.CopyTo(array, index)
  End Sub
End Class
#End Region
