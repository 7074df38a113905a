Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Configuration.Provider
Imports System.Web.Configuration
Imports System.Security.Permissions
Imports DormeZo.Samples.ComicSyndication.Configuration
Imports DormeZo.Samples.ComicSyndication.Service
Imports DormeZo.Samples.ComicSyndication.Extensions

'*********************************************************************
'
' ComicManager Class
'
' This class acts as a factory to create the configured provider. If the
' provider is not loaded yet, the appropriate provider will be created.
'
'*********************************************************************
Public NotInheritable Class ComicManager


#Region "Provider Properties and Initialization Methods"


    ''' <summary>
    ''' Set to True only after a provider has loaded successfully. Callers read it without the
    ''' lock, so after success each call is just a flag check.
    ''' </summary>
    Private Shared isInitialized As Boolean
    Private Shared initializationException As Exception
    Private Shared initializationLock As Object = New Object()
    Private Shared defaultProvider As ComicProvider
    Private Shared providerCollection As ComicProviderCollection


    '*********************************************************************
    '
    ' ComicManager.Provider Property
    '
    ' This property returns the current Comic Provider.
    '
    '*********************************************************************

    Public Shared ReadOnly Property Provider() As ComicProvider
        Get
            ' Every access runs Initialize first, so any Get method can throw a stored setup
            ' exception even when its arguments are valid.
            Initialize()
            Return defaultProvider
        End Get
    End Property


    '*********************************************************************
    '
    ' ComicManager.Providers Property
    '
    ' This property returns the collection of Providers.
    '
    '*********************************************************************

    Public Shared ReadOnly Property Providers() As ComicProviderCollection
        Get
            Initialize()
            ' The collection was made read-only during setup, so callers cannot add or remove
            ' providers through it.
            Return providerCollection
        End Get
    End Property


    '*********************************************************************
    '
    ' ComicManager.Initialize Method
    '
    ' Initialize the ComicManager singleton instance.
    '
    '*********************************************************************

    Private Shared Sub Initialize()
        ' If the initialization failed before, throw the stored exception
        '
        If isInitialized Then
            If initializationException IsNot Nothing Then
                Throw initializationException
            End If
        Else
            ' If ComicManager is not initialized, alocate exclusive access to the class in the current thread context 
            '
            If initializationException IsNot Nothing Then
                ' A failed setup leaves isInitialized False but stores the exception, so every
                ' later call rethrows that same exception here without taking the lock or
                ' reading the configuration again. The failure lasts until the application
                ' domain restarts.
                Throw initializationException
            End If
            ' Lock on the singleton to obtain exclusive access
            '
            SyncLock initializationLock
                ' This pattern is needed because we don't want to serialize access to the class once the 
                ' class is initialized.
                '
                If isInitialized Then
                    ' Another thread may have finished setup while this one waited for the
                    ' lock. Checking again stops the providers from being built twice.
                    If initializationException IsNot Nothing Then
                        Throw initializationException
                    End If
                Else
                    ' Every exception type is caught here, so a bad type name, an unreadable
                    ' section or a missing provider all become the stored failure. The bare
                    ' Throw below hands the first caller the original stack trace.
                    Try
                        ' Get a reference to the comic service configuration section
                        Dim section As ComicServiceSection = ConfigManager.GetSettings()

                        ' Read the web.config to determine which provider to use
                        If section.DefaultProvider Is Nothing OrElse String.IsNullOrEmpty(section.DefaultProvider.Value) OrElse _
                           section.Providers Is Nothing OrElse section.Providers.Count < 1 Then
                            ' This is checked before any provider is built, so a section with
                            ' no default name or an empty provider list fails without creating
                            ' any providers.
                            Throw New ProviderException("You must specify a valid default provider.")
                        End If

                        ' Get a collection of the parameters for each provider whose type class derives
                        ' from the ComicProvider 

                        providerCollection = New ComicProviderCollection()
                        ' Each configured entry is created and initialized. An entry whose
                        ' type does not derive from ComicProvider makes this call throw, so
                        ' the whole setup fails even if that entry is not the default.
                        ProvidersHelper.InstantiateProviders(section.Providers, providerCollection, GetType(ComicProvider))

                        ' Sets an internal property to prevent the collection of providers from being modified
                        providerCollection.SetReadOnly()

                        ' Get the instance of the provider that will be used as the default provider
                        defaultProvider = providerCollection(section.DefaultProvider.Value)

                        ' Makes sure that the provider exists in the ProviderCollection
                        If defaultProvider Is Nothing Then
                            ' The default name does not match any configured provider. The
                            ' error points at the file and line of the DefaultProvider
                            ' attribute, so the configuration mistake can be located.
                            Throw New ConfigurationErrorsException("You must specify a default provider for the feature.", _
                                                                    section.ElementInformation.Properties("DefaultProvider").Source, _
                                                                    section.ElementInformation.Properties("DefaultProvider").LineNumber)
                        End If
                    Catch e As Exception
                        ' Catch all the exceptions and store them in initializationException
                        '
                        initializationException = e

                        ' Rethrow the exception
                        Throw
                    End Try

                    ' Now that the class is fully initialized, it is safe for the section of code to execute simultaneously
                    '
                    isInitialized = True
                End If
            End SyncLock
        End If
    End Sub

#End Region
#Region "ComicProvider default method"


    '*********************************************************************
    '
    ' ComicManager.GetComics Method
    '
    ' This method is used to get all comics.
    '
    '*********************************************************************
    Public Shared Function GetComics() As List(Of Comic)
        ' There are no arguments to check, so the only exceptions here come from setup or from
        ' the provider.
        Return Provider.GetComics()
    End Function


    '*********************************************************************
    '
    ' ComicManager.GetComicById Method
    '
    ' This method is used to get a comic by unique ids.
    '
    '*********************************************************************
    Public Shared Function GetComicById(ByVal comicId As String) As Comic

        ' Arguments are checked before Provider is touched. A missing id is therefore reported
        ' as ArgumentNullException even when setup has failed.
        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        Return Provider.GetComicById(comicId)

    End Function

    '*********************************************************************
    '
    ' ComicManager.GetComicVols Method
    '
    ' This method is used to get all comic volumes.
    '
    '*********************************************************************
    Public Shared Function GetComicVols(ByVal comicId As String) As List(Of ComicContent)

        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        Return Provider.GetComicVols(comicId)

    End Function

    ''' <summary>
    ''' Returns one volume of a comic. Both ids must pass the check, and comicId is checked
    ''' first, so when both are missing the exception names comicId.
    ''' </summary>
    Public Shared Function GetComicVolById(ByVal comicId As String, _
                                                    ByVal volId As String) As ComicContent
        If (comicId.IsNullOrEmpty()) Then
            Throw New ArgumentNullException("comicId")
        End If

        If (volId.IsNullOrEmpty()) Then
            Throw New ArgumentNullException("volId")
        End If

        Return Provider.GetComicVolById(comicId, volId)
    End Function

    '*********************************************************************
    '
    ' ComicManager.GetComicChapters() Method
    '
    ' This method is used to get all comic chapters.
    '
    '*********************************************************************

    Public Shared Function GetComicChapters(ByVal comicId As String) As List(Of ComicContent)

        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        Return Provider.GetComicChapters(comicId)

    End Function

    '*********************************************************************
    '
    ' ComicManager.GetComicChapterById() Method
    '
    ' This method is used to get a comic chapter by unique ids.
    '
    '*********************************************************************

    Public Shared Function GetComicChapterById(ByVal comicId As String, _
                                                    ByVal chapterId As String) As ComicContent

        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        ' When both ids are missing, the exception names comicId, because it is checked first.
        If chapterId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("chapterId")
        End If

        Return Provider.GetComicChapterById(comicId, chapterId)

    End Function

    '*********************************************************************
    '
    ' ComicManager.GetPictureFromChapter() Method
    '
    ' This method is used to get a picture.
    '
    '*********************************************************************

    Public Shared Function GetPictureFromChapter(ByVal comicId As String, _
                                                    ByVal chapterId As String, _
                                                    ByVal pictureId As String) As Picture

        ' Ids are checked in parameter order, and the first one that fails is the one named in
        ' the exception.
        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        If chapterId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("chapterId")
        End If

        If pictureId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("pictureId")
        End If

        Return Provider.GetPictureFromChapter(comicId, chapterId, pictureId)

    End Function

    '*********************************************************************
    '
    ' ComicManager.GetPictureFromVol() Method
    '
    ' This method is used to get a picture.
    '
    '*********************************************************************

    Public Shared Function GetPictureFromVol(ByVal comicId As String, _
                                                    ByVal volId As String, _
                                                    ByVal pictureId As String) As Picture

        ' Ids are checked in parameter order, and the first one that fails is the one named in
        ' the exception.
        If comicId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("comicId")
        End If

        If volId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("volId")
        End If

        If pictureId.IsNullOrEmpty() Then
            Throw New ArgumentNullException("pictureId")
        End If

        Return Provider.GetPictureFromVol(comicId, volId, pictureId)

    End Function

#End Region
End Class
