Imports System.Configuration

Namespace Global.DormeZo.Samples.ComicSyndication.Configuration

    ''' <summary>
    ''' The comicService section: the name of the default provider, and the providers, each an
    ''' add element whose name and type build it and whose other attributes reach its Initialize.
    ''' </summary>
    Public Class ComicServiceSection
        Inherits ConfigurationSection

        <ConfigurationProperty("DefaultProvider")> _
        Public ReadOnly Property DefaultProvider() As DefaultProviderElement
            Get
                Return CType(Me("DefaultProvider"), DefaultProviderElement)
            End Get
        End Property

        <ConfigurationProperty("Providers")> _
        Public ReadOnly Property Providers() As ProviderSettingsCollection
            Get
                Return CType(Me("Providers"), ProviderSettingsCollection)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The DefaultProvider element, whose value attribute names the default provider.
    ''' </summary>
    Public Class DefaultProviderElement
        Inherits ConfigurationElement

        <ConfigurationProperty("value")> _
        Public ReadOnly Property Value() As String
            Get
                Return CStr(Me("value"))
            End Get
        End Property
    End Class

    Public Module ConfigManager

        ''' <summary>
        ''' Reads the comicService section of the application's configuration file.
        ''' </summary>
        Public Function GetSettings() As ComicServiceSection
            Return CType(ConfigurationManager.GetSection("comicService"), ComicServiceSection)
        End Function

    End Module
End Namespace
