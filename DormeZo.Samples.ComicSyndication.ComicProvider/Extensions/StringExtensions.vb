Imports System.Runtime.CompilerServices

Namespace Global.DormeZo.Samples.ComicSyndication.Extensions

    ''' <summary>
    ''' String checks that read as members of the string, and that may be called on Nothing.
    ''' </summary>
    Public Module StringExtensions

        <Extension()> _
        Public Function IsNullOrEmpty(ByVal value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        <Extension()> _
        Public Function IsNotNullOrEmpty(ByVal value As String) As Boolean
            Return Not String.IsNullOrEmpty(value)
        End Function

    End Module
End Namespace
