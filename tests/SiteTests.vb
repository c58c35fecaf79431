' Tests of the site as ./start starts it at http://127.0.0.1:8080/.
Public Class SiteTests
    ''' <summary>
    ''' Climbs four levels from the test output folder into src, where the running site writes its
    ''' log.
    ''' </summary>
    Private Shared ReadOnly SiteLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "src", "Errorlog", "Errorlog.txt")

    Private Shared Function GetResponse(ByVal path As String) As Net.HttpWebResponse
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create("http://127.0.0.1:8080" & path)
        ' With redirects off, the test sees the 302 and its Location rather than the page it
        ' points to.
        request.AllowAutoRedirect = False
        Try
            Return request.GetResponse()
        Catch ex As Net.WebException
            ' Error statuses raise WebException, but its Response still carries the status and
            ' body, so callers can inspect them.
            Return ex.Response
        End Try
    End Function

    ' The unescaped Location of the 302 that the site answers.
    Private Shared Function RedirectOf(ByVal path As String) As String
        Using response = GetResponse(path)
            Assert.Equal(302, CInt(response.StatusCode))
            ' The message text can then be compared with plain spaces.
            Return Uri.UnescapeDataString(response.Headers("Location"))
        End Using
    End Function

    Private Shared Function ReadBody(ByVal path As String) As String
        Using response = GetResponse(path), reader As New IO.StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StartUpLogsServerUIDAndMissingLicence()
        ' A request to the root must answer 302, and the log is read only after it.
        RedirectOf("/")
        Dim log As String = IO.File.ReadAllText(SiteLog)
        ' Expects the ServerUID logged as an upper-case GUID in braces.
        Assert.Matches("ServerUID :\{[0-9A-F]{8}(-[0-9A-F]{4}){3}-[0-9A-F]{12}\}", log)
        Assert.Contains("Unable to find License File. [{", log)
    End Sub

    <Fact>
    Public Sub MissingPageRedirectsToErrorpageWithItsMessage()
        Dim location As String = RedirectOf("/nothere.aspx")
        Assert.Equal("/Errorpage.aspx?Message=The page you requested is invalid.", location)
        ' The unescaped Location holds raw spaces, so they are escaped again before it is
        ' requested.
        Assert.Contains("<body>The page you requested is invalid.</body>", ReadBody(location.Replace(" ", "%20")))
        Assert.Contains("Application_Error :System.Web.HttpException (0x80004005): The file '/nothere.aspx' does not exist.", IO.File.ReadAllText(SiteLog))
    End Sub

    <Fact>
    Public Sub RefusedRequestGetsTheGenericMessage()
        ' A refused request gets the general apology instead of a specific message.
        Assert.StartsWith("/Errorpage.aspx?Message=An error has occurred and we are sorry", RedirectOf("/Web.config"))
    End Sub
End Class
