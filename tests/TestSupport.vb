<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The comics folder that the tests' configuration names (comics, in the current folder): a
''' comic with an image, a description, a volume and a chapter, and a comic with none of these.
''' </summary>
Friend Module ComicsFolder
    Friend ReadOnly Root As String = Make()

    Private Function Make() As String
        Dim folder As String = Path.GetFullPath("comics")
        If Directory.Exists(folder) Then
            Directory.Delete(folder, True)
        End If
        For Each f As String In {"Comic A/image.png", "Comic A/description.txt", "Comic A/Vol1/page1.png", "Comic A/Chapter1/page1.jpg"}
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(folder, f)))
            File.WriteAllText(Path.Combine(folder, f), "the file " & f)
        Next
        Directory.CreateDirectory(Path.Combine(folder, "Comic B"))
        Return folder
    End Function
End Module

''' <summary>
''' Requests to the comic service at the address of the tests' configuration.
''' </summary>
Friend Module Http
    Friend Const BaseUrl As String = "http://localhost:8001/ComicService/"

    ''' <summary>
    ''' The status of a GET of a path below the service; Nothing when the connection is refused.
    ''' </summary>
    Friend Function StatusOf(ByVal path As String) As HttpStatusCode?
        Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & path), HttpWebRequest)
        request.KeepAlive = False
        Try
            Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
                Return response.StatusCode
            End Using
        Catch e As WebException When e.Response IsNot Nothing
            Return CType(e.Response, HttpWebResponse).StatusCode
        Catch e As WebException When e.Status = WebExceptionStatus.ConnectFailure
            Return Nothing
        End Try
    End Function
End Module
