' Holds the identity, title, image, link and timestamps shared by Comic and ComicContent, which
' pass them up through the protected constructor. Every value is exposed as a plain read-write
' property with no validation.
Imports System.Configuration.Provider

Public MustInherit Class ItemBase

  Private _id As String
  Private _title As String
  Private _image As Uri
  Private _imageMimeType As String
  Private _itemUrl As Uri
  Private _dateCreated As DateTimeOffset
  Private _dateModified As DateTimeOffset

  ''' <summary>
  ''' Leaves every field at its default: Nothing for the strings and Uris and the default
  ''' DateTimeOffset for both dates.
  ''' </summary>
  Public Sub New()
  End Sub

  'these protected constructor will only be used internally
  Protected Friend Sub New(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset)
    ' Stores each argument as given; Nothing is accepted for any reference argument, and
    ' dateModified is not compared with dateCreated.
    With Me
      ._id = id
      ._title = title
      ._image = image
      ._imageMimeType = imageMimeType
      ._itemUrl = itemUrl
      ._dateCreated = dateCreated
      ._dateModified = dateModified
    End With
  End Sub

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

  Public Property Id() As String
    Get
      Return _id
    End Get
    Set(ByVal value As String)
      _id = value
    End Set
  End Property

  Public Property ImageMimeType() As String
    Get
      Return _imageMimeType
    End Get
    Set(ByVal value As String)
      _imageMimeType = value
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

  Public Property Title() As String
    Get
      Return _title
    End Get
    Set(ByVal value As String)
      _title = value
    End Set
  End Property

  ''' <summary>
  ''' Image and ImageMimeType are set independently, so changing one does not update the other.
  ''' </summary>
  Public Property Image() As Uri
    Get
      Return _image
    End Get
    Set(value As Uri)
      _image = value
    End Set
  End Property

End Class
