''' <summary>
''' Describes one picture file inside a volume or chapter: its own id, the ids of the content item
''' and comic it belongs to, and which kind of item that is. It also records the file name,
''' extension, size, link, MIME type and dates. It does not inherit ItemBase, so it repeats some of
''' those fields itself; the long constructor fills them all at once, while the parameterless one
''' leaves them empty for setting one by one.
''' </summary>
Public Class Picture

#Region "Member Variables"
  Private _id As String
  ''' <summary>
  ''' Together with _itemType and _comicId, this locates the parent item, matching the comic id and
  ''' volume or chapter id that GetPictureFromChapter and GetPictureFromVol take alongside the
  ''' picture id.
  ''' </summary>
  Private _itemId As String
  Private _itemType As ContentType
  Private _comicId As String
  ''' <summary>
  ''' File name and extension are stored separately and neither is derived from the other, nor is
  ''' _mimeType computed from them here.
  ''' </summary>
  Private _fileName As String
  Private _fileExtension As String
  Private _size As Integer
  Private _itemUrl As Uri
  Private _mimeType As String
  Private _dateCreated As DateTimeOffset
  Private _dateModified As DateTimeOffset
#End Region

  ''' <summary>
  ''' Leaves ItemType at the enum's zero value and the strings and Uri at Nothing until the
  ''' properties are set.
  ''' </summary>
  Public Sub New()
  End Sub

  'Thise Constructor is used to enforce the usage of the required parameters...
  Public Sub New(ByVal id As String, _
          ByVal itemId As String, _
          ByVal itemType As ContentType, _
          ByVal comicId As String, _
          ByVal fileName As String, _
          ByVal fileExtension As String, _
          ByVal size As Integer, _
          ByVal itemUrl As Uri, _
          ByVal mimeType As String, _
          ByVal dateCreated As DateTimeOffset, _
          ByVal dateModified As DateTimeOffset)

    ' Every argument is stored as given, with no validation or derivation.
    With Me
      ._id = id
      ._itemId = itemId
      ._itemType = itemType
      ._comicId = comicId
      ._fileName = fileName
      ._fileExtension = fileExtension
      ._size = size
      ._itemUrl = itemUrl
      ._mimeType = mimeType
      ._dateCreated = dateCreated
      ._dateModified = dateModified
    End With
  End Sub

  Public Property ComicId() As String
    Get
      Return _comicId
    End Get
    Set(ByVal value As String)
      _comicId = value
    End Set
  End Property

  Public Property DateCreated() As DateTimeOffset
    Get
      Return _dateCreated
    End Get
    Set(ByVal value As DateTimeOffset)
      _dateCreated = value
    End Set
  End Property

  Public Property DateModified() As DateTimeOffset
    Get
      Return _dateModified
    End Get
    Set(ByVal value As DateTimeOffset)
      _dateModified = value
    End Set
  End Property

  Public Property FileExtension() As String
    Get
      Return _fileExtension
    End Get
    Set(ByVal value As String)
      _fileExtension = value
    End Set
  End Property

  Public Property FileName() As String
    Get
      Return _fileName
    End Get
    Set(ByVal value As String)
      _fileName = value
    End Set
  End Property

  Public Property Id() As String
    Get
      Return _id
    End Get
    Set(ByVal value As String)
      _id = value
    End Set
  End Property

  Public Property ItemId() As String
    Get
      Return _itemId
    End Get
    Set(ByVal value As String)
      _itemId = value
    End Set
  End Property

  Public Property ItemType() As ContentType
    Get
      Return _itemType
    End Get
    Set(ByVal value As ContentType)
      _itemType = value
    End Set
  End Property

  Public Property ItemUrl() As Uri
    Get
      Return _itemUrl
    End Get
    Set(ByVal value As Uri)
      _itemUrl = value
    End Set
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


End Class
