''' <summary>
''' Represents a comic as the shared ItemBase fields plus a free-text description. The parameterless
''' constructor leaves every field at its default, while the full constructor forwards the first
''' seven arguments to ItemBase and keeps the description.
''' </summary>
Public Class Comic
  Inherits ItemBase

#Region "Member Variables"
  'Object Properties...
  Private _description As String
#End Region


#Region "Constructors"
  Public Sub New()
    MyBase.New()
  End Sub

  'this constructor will only be used internally
  Public Sub New(id As String, title As String, image As Uri, imageMimeType As String, itemUrl As Uri, dateCreated As DateTimeOffset, dateModified As DateTimeOffset, _
                 description As String)
    MyBase.New(id, title, image, imageMimeType, itemUrl, dateCreated, dateModified)
    _description = description
  End Sub
#End Region

  Public Property Description() As String
    Get
      Return _description
    End Get
    Set(ByVal value As String)
      _description = value
    End Set
  End Property

End Class
