''' <summary>
''' Pages served by Mono's ASP.NET host behind nginx (the command in the README's test section starts
''' them): /Default.aspx from src/, and the pages in tests/pages at /tests/, which use the project's
''' GoogleBox.ascx and Global.asax against the stand-in that these tests start on port 8091.
''' </summary>
<Collection("stand-in")>
Public Class WebTests

    Private ReadOnly standIn As StandIn

    Public Sub New(ByVal standIn As StandIn)
        Me.standIn = standIn
    End Sub

    ''' <summary>
    ''' ASP.NET error pages come with an error status, which makes WebClient throw; their body is
    ''' still returned so the tests can read the exception text. A failed connection has no Response
    ''' and is thrown on.
    ''' </summary>
    Private Shared Function Load(ByVal page As String) As String
        Try
            Using client As New WebClient()
                Return client.DownloadString("http://127.0.0.1:8080/" & page)
            End Using
        Catch e As WebException When e.Response IsNot Nothing
            Return New StreamReader(e.Response.GetResponseStream()).ReadToEnd()
        End Try
    End Function

    <Fact>
    Public Sub ListsNumberedEncodedResults()
        Assert.Contains("1.&nbsp;<a href=""http://mono.example.org/"">Mono: the open source .NET runtime</a><br>", Load("Default.aspx"))

        Dim page As String = Load("tests/Results.aspx")
        ' Titles are HTML-encoded in the links, and a page without a title is listed under its
        ' URL.
        Assert.Contains("<span id=""all_resultList"">1.&nbsp;<a href=""http://mono.example.org/"">Mono: the open source .NET runtime</a><br>" &
                        "2.&nbsp;<a href=""http://nginx.example.org/"">nginx &amp; FastCGI &lt;web server&gt;</a><br>" &
                        "3.&nbsp;<a href=""http://untitled.example.org/"">http://untitled.example.org/</a><br></span>", page)
        Assert.Matches("<span id=""first_resultList"">1: [^<]*web pages[^<]*</span>", page)
    End Sub

    <Fact>
    Public Sub CachesForCacheMinutesButNotWithZero()
        Dim cached As String = Load("tests/Cached.aspx")
        Assert.Contains("1.&nbsp;", cached)
        Assert.Contains("1.&nbsp;", Load("tests/Uncached.aspx"))
        ' With the service down, Cached.aspx must still give the exact earlier output, while
        ' Uncached.aspx must fail.
        standIn.StopService()
        Try
            Assert.Equal(cached, Load("tests/Cached.aspx"))
            Assert.Contains("Search results unavailable", Load("tests/Uncached.aspx"))
        Finally
            ' Restarting in Finally keeps the service up for later tests in the collection, even
            ' when an assertion fails.
            standIn.StartService()
        End Try
    End Sub

    <Fact>
    Public Sub ShowsErrorMessageWhenTheServiceIsDownAndDoesNotCacheIt()
        standIn.StopService()
        Try
            Assert.Contains("<span id=""box_resultList"">The search is down</span>", Load("tests/Down.aspx"))
        Finally
            standIn.StartService()
        End Try
        ' Results after the restart show that the error message was not cached.
        Assert.Contains("1.&nbsp;", Load("tests/Down.aspx"))
    End Sub

    <Fact>
    Public Sub RaisesArgumentExceptionForNoKeyAndBadSettings()
        Assert.Contains("[System.ArgumentException]: Please provide the Google license key", Load("tests/NoKey.aspx"))
        Assert.Contains("[System.ArgumentException]: The maximum number or results must be greater than 0", Load("tests/MaxResults11.aspx"))
        Assert.Contains("[System.ArgumentException]: The length of time to cache the results can", Load("tests/NegativeCacheMinutes.aspx"))
    End Sub

End Class
