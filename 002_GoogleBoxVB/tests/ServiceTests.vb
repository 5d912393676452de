<Collection("stand-in")>
Public Class ServiceTests

    Private Function Service() As GoogleSearchService
        Dim s As New GoogleSearchService()
        s.Url = StandIn.Url
        Return s
    End Function

    <Fact>
    Public Sub SearchGivesThePagesThatHoldEveryWord()
        Dim result As GoogleSearchResult = Service().doGoogleSearch("key", "web server", 0, 10, False, "", False, "", "", "")
        Assert.Equal(1, result.resultElements.Length)
        ' The stub decodes entities in the page title, so the ampersand and angle brackets come
        ' back as plain characters.
        Assert.Equal("nginx & FastCGI <web server>", result.resultElements(0).title)
        Assert.Equal("http://nginx.example.org/", result.resultElements(0).URL)
        Assert.Contains("nginx is a web server.", result.resultElements(0).snippet)
        Assert.Equal("web server", result.searchQuery)

        ' Both the page words and the query words are lower-cased, so "Camera EXIF" matches
        ' regardless of case.
        Assert.Equal("http://exif.example.org/", Service().doGoogleSearch("key", "Camera EXIF", 0, 10, False, "", False, "", "", "").resultElements.Single().URL)

        ' Two pages hold "mono": start 1 skips one and maxResults 1 keeps the nginx page, so
        ' startIndex = 1+1 = 2 and endIndex = 1+1 = 2. estimatedTotalResultsCount counts every hit
        ' before paging.
        Dim mono As GoogleSearchResult = Service().doGoogleSearch("key", "mono", 1, 1, False, "", False, "", "", "")
        Assert.Equal(2, mono.estimatedTotalResultsCount)
        Assert.Equal("http://nginx.example.org/", mono.resultElements.Single().URL)
        Assert.Equal(2, mono.startIndex)
        Assert.Equal(2, mono.endIndex)

        ' When no page matches, the result is an empty array, not Nothing.
        Assert.Empty(Service().doGoogleSearch("key", "zebra", 0, 10, False, "", False, "", "", "").resultElements)
        ' An empty key makes the stub answer with a SOAP fault and status 500, which the proxy
        ' raises as SoapException.
        Assert.Throws(Of SoapException)(Function() Service().doGoogleSearch("", "mono", 0, 10, False, "", False, "", "", ""))
    End Sub

    <Fact>
    Public Sub BeginAndEndFormsGiveTheSameAnswers()
        Dim s As GoogleSearchService = Service()
        ' All three calls are started before any End call, so they overlap, and each End call gets
        ' back its own IAsyncResult.
        Dim search As IAsyncResult = s.BegindoGoogleSearch("key", "mono", 0, 10, False, "", False, "", "", "", Nothing, Nothing)
        Dim page As IAsyncResult = s.BegindoGetCachedPage("key", "http://mono.example.org/", Nothing, Nothing)
        Dim spelling As IAsyncResult = s.BegindoSpellingSuggestion("key", "mono sevrer", Nothing, Nothing)
        Assert.Equal("http://mono.example.org/", s.EnddoGoogleSearch(search).resultElements(0).URL)
        Assert.Equal(File.ReadAllBytes(Path.Combine(StandIn.Root, "stubs", "pages", "mono.example.org.html")), s.EnddoGetCachedPage(page))
        Assert.Equal("mono server", s.EnddoSpellingSuggestion(spelling))
    End Sub

    <Fact>
    Public Sub CachedPageGivesTheBytesOfAResultsURL()
        Dim url As String = Service().doGoogleSearch("key", "picture", 0, 10, False, "", False, "", "", "").resultElements.Single().URL
        Assert.Equal(File.ReadAllBytes(Path.Combine(StandIn.Root, "stubs", "pages", "exif.example.org.html")), Service().doGetCachedPage("key", url))
        ' An unknown URL comes back as zero-length base64, which gives an empty byte array.
        Assert.Empty(Service().doGetCachedPage("key", "http://unknown.example.org/"))
    End Sub

    <Fact>
    Public Sub SpellingSuggestionReplacesTheWordsThatNoPageHolds()
        ' "sevrer" is in no page, so it is replaced by the nearest vocabulary word by edit
        ' distance: "server" differs in two letters.
        Assert.Equal("web server", Service().doSpellingSuggestion("key", "web sevrer"))
        ' When every word is found, an empty string is returned rather than the phrase.
        Assert.Equal("", Service().doSpellingSuggestion("key", "web server"))
    End Sub

End Class
