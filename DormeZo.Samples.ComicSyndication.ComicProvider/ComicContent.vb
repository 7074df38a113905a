''' <summary>
''' Models a volume or chapter of a comic, adding to ItemBase the owning comic's id, a size, a MIME
''' type, a kind fixed at construction and a list of Picture objects. From outside the class,
''' GenerateVolContent and GenerateChapterContent build populated instances: each calls the
''' protected constructor with its kind preset, and that constructor chains to the full one with a
''' new empty picture list.
''' </summary>
Public Class ComicContent
  Inherits ItemBase


#Region "Member Variables"
  'The type of the content this object represents...
  Private ReadOnly _contentType As ContentType

  'Object properties...
  Private _comicId As String
  Private _size As Integer
  Private _mimeType As String
  ''' <summary>
  ''' Not Nothing after the public constructor or the eleven-argument constructor, but the
  ''' twelve-argument constructor and the Items setter store whatever list they are given, including
  ''' Nothing.
  ''' </summary>
  Private _items As List(Of Picture)
#End Region

  ''' <summary>
  ''' The kind can only be chosen here or in the protected constructors, because ItemType has no
  ''' setter; the ItemBase fields stay at their defaults.
  ''' </summary>
  Public Sub New(ByVal contentType As ContentType)
    _contentType = contentType
    _items = New List(Of Picture)
  End Sub

  'these protected constructor will only be used internally
  Protected Sub New(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset, _
                    contentType As ContentType, comicId As String, size As Integer, mimeType As String)
    Me.New(id, title, image, imageMimeType, itemUrl, dateCreated, dateModified, _
           contentType, comicId, size, mimeType, New List(Of Picture))
  End Sub

  'these protected constructor will only be used internally
  Protected Sub New(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset, _
                    contentType As ContentType, comicId As String, size As Integer, mimeType As String, items As List(Of Picture))

    MyBase.New(id, title, image, imageMimeType, itemUrl, dateCreated, dateModified)

    _contentType = contentType
    _comicId = comicId
    _size = size
    _mimeType = mimeType
    _items = items
  End Sub

  Public Property ComicId() As String
    Get
      Return _comicId
    End Get
    Set(ByVal value As String)
      _comicId = value
    End Set
  End Property

  ''' <summary>
  ''' The getter returns the live list, so adding or removing pictures through it changes this
  ''' object's contents, and a list passed to the setter stays shared with the caller.
  ''' </summary>
  Public Property Items() As List(Of Picture)
    Get
      Return _items
    End Get
    Set(ByVal value As List(Of Picture))
      _items = value
    End Set
  End Property

  Public ReadOnly Property ItemType() As ContentType
    Get
      Return _contentType
    End Get
  End Property

  Public Property MimeType() As String
    Get
      Return _mimeType
    End Get
    Set(ByVal value As String)
      _mimeType = value
    End Set
  End Property

  Public Property Size() As Integer
    Get
      Return _size
    End Get
    Set(ByVal value As Integer)
      _size = value
    End Set
  End Property

  ''' <summary>
  ''' Example: GenerateVolContent(...) yields an item whose ItemType is ContentType.Vol and whose
  ''' Items is an empty list ready to be filled; GenerateChapterContent differs only in setting
  ''' ContentType.Chapter.
  ''' </summary>
  Public Shared Function GenerateVolContent(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset, _
                                            comicId As String, size As Integer, mimeType As String) As ComicContent
    Return New ComicContent(id, title, image, imageMimeType, itemUrl, dateCreated, dateModified, ContentType.Vol, comicId, size, mimeType)
  End Function

  Public Shared Function GenerateChapterContent(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset, _
                                                comicId As String, size As Integer, mimeType As String) As ComicContent
    Return New ComicContent(id, title, image, imageMimeType, itemUrl, dateCreated, dateModified, ContentType.Chapter, comicId, size, mimeType)
  End Function


End Class
