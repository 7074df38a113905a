''' <summary>
''' Kinds of content folder inside a comic: volumes and chapters.
''' </summary>
Public Enum ContentType
    Vol
    Chapter
End Enum
