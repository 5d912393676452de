''' <summary>
''' Stand-in for the SOAP search service (SOAP 1.1, rpc/encoded, urn:GoogleSearch) that
''' GoogleSearchService calls, which cannot be had here. An HTTP server on 127.0.0.1 that computes
''' the answers of doGoogleSearch, doGetCachedPage and doSpellingSuggestion from the HTML pages held
''' in stubs/pages; the page in file NAME.html has the URL http://NAME/. Any key but an empty one is
''' taken. Start: mono stubs/bin/SearchStub.exe [port], the port 8090 by default.
''' </summary>
Module SearchStub

    Class Page
        Public URL As String
        Public Title As String
        Public Text As String
        Public Words As String()
        Public Bytes As Byte()
    End Class

    Private pages As New List(Of Page)

    Sub Main(ByVal args As String())
        Dim port As String = If(args.Length > 0, args(0), "8090")
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "pages"), "*.html").OrderBy(Function(f) f)
            Dim html As String = IO.File.ReadAllText(file)
            Dim page As New Page()
            page.URL = "http://" & Path.GetFileNameWithoutExtension(file) & "/"
            page.Title = WebUtility.HtmlDecode(Regex.Match(html, "<title>(.*?)</title>", RegexOptions.Singleline).Groups(1).Value).Trim()
            page.Text = Regex.Replace(WebUtility.HtmlDecode(Regex.Replace(html, "<[^>]*>", " ")), "\s+", " ").Trim()
            page.Words = WordsOf(page.Text)
            page.Bytes = IO.File.ReadAllBytes(file)
            pages.Add(page)
        Next
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("Search stand-in on http://127.0.0.1:" & port & "/ with " & pages.Count & " pages")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim result As XElement
            Try
                result = Answer(XDocument.Load(context.Request.InputStream).Root.<soap:Body>.Elements().First())
            Catch ex As Exception
                context.Response.StatusCode = 500
                result = <soap:Fault><faultcode>soap:Client</faultcode><faultstring><%= ex.Message %></faultstring><detail/></soap:Fault>
            End Try
            Dim envelope As XElement = <soap:Envelope xmlns:soapenc="http://schemas.xmlsoap.org/soap/encoding/" xmlns:xsi="http://www.w3.org/2001/XMLSchema-instance" xmlns:xsd="http://www.w3.org/2001/XMLSchema" xmlns:tns="urn:GoogleSearch">
                                           <soap:Body soap:encodingStyle="http://schemas.xmlsoap.org/soap/encoding/"><%= result %></soap:Body>
                                       </soap:Envelope>
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(envelope.ToString())
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Function WordsOf(ByVal text As String) As String()
        Return Regex.Matches(text.ToLowerInvariant(), "\w+").Cast(Of Match)().Select(Function(m) m.Value).ToArray()
    End Function

    Function Arg(ByVal request As XElement, ByVal name As String) As String
        Return request.Element(name)?.Value
    End Function

    Function Reply(ByVal request As XElement, ByVal type As String, ByVal value As String) As XElement
        Return <<%= GetXmlNamespace(tns) + (request.Name.LocalName & "Response") %>><return xsi:type=<%= type %>><%= value %></return></>
    End Function

    Function Answer(ByVal request As XElement) As XElement
        ' Any non-empty key is accepted here, unlike the real search service, which rejects keys
        ' it has not issued.
        If String.IsNullOrEmpty(Arg(request, "key")) Then Throw New ArgumentException("No key was given")
        Select Case request.Name.LocalName
            Case "doGoogleSearch"
                Return Search(request)
            Case "doGetCachedPage"
                Dim page As Page = pages.FirstOrDefault(Function(p) p.URL = Arg(request, "url"))
                Return Reply(request, "xsd:base64Binary", Convert.ToBase64String(If(page Is Nothing, New Byte() {}, page.Bytes)))
            Case "doSpellingSuggestion"
                Dim vocabulary As List(Of String) = pages.SelectMany(Function(p) p.Words).Distinct().ToList()
                Dim changed As Boolean = False
                Dim suggestion As String = Regex.Replace(Arg(request, "phrase"), "\w+",
                    Function(m)
                        If vocabulary.Contains(m.Value.ToLowerInvariant()) Then Return m.Value
                        changed = True
                        Return vocabulary.OrderBy(Function(w) Distance(m.Value.ToLowerInvariant(), w)).First()
                    End Function)
                Return Reply(request, "xsd:string", If(changed, suggestion, ""))
        End Select
        Throw New ArgumentException("No such method: " & request.Name.LocalName)
    End Function

    ' The pages that hold every word of q, most hits first, from start, at most maxResults.
    Function Search(ByVal request As XElement) As XElement
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Dim q As String = Arg(request, "q")
        Dim terms As String() = WordsOf(q)
        Dim start As Integer = CInt(Arg(request, "start"))
        ' The count is exact here, while the real service reports an estimate.
        Dim hits As List(Of Page) = pages.Where(Function(p) terms.Length > 0 AndAlso terms.All(Function(t) p.Words.Contains(t))) _
            .OrderByDescending(Function(p) p.Words.Count(Function(w) terms.Contains(w))).ToList()
        Dim shown As List(Of Page) = hits.Skip(start).Take(CInt(Arg(request, "maxResults"))).ToList()
        Return <tns:doGoogleSearchResponse>
                   <return xsi:type="tns:GoogleSearchResult">
                       <estimatedTotalResultsCount xsi:type="xsd:int"><%= hits.Count %></estimatedTotalResultsCount>
                       <resultElements xsi:type="soapenc:Array" soapenc:arrayType=<%= "tns:ResultElement[" & shown.Count & "]" %>>
                           <%= From p In shown Select
                               <item xsi:type="tns:ResultElement">
                                   <title xsi:type="xsd:string"><%= p.Title %></title>
                                   <URL xsi:type="xsd:string"><%= p.URL %></URL>
                                   <snippet xsi:type="xsd:string"><%= Snippet(p.Text, terms) %></snippet>
                               </item> %>
                       </resultElements>
                       <searchQuery xsi:type="xsd:string"><%= q %></searchQuery>
                       <startIndex xsi:type="xsd:int"><%= start + 1 %></startIndex>
                       <endIndex xsi:type="xsd:int"><%= start + shown.Count %></endIndex>
                       <directoryCategories xsi:type="soapenc:Array" soapenc:arrayType="tns:DirectoryCategory[0]"/>
                       <searchTime xsi:type="xsd:double"><%= watch.Elapsed.TotalSeconds %></searchTime>
                   </return>
               </tns:doGoogleSearchResponse>
    End Function

    ' The text around the first hit of any of the terms.
    Function Snippet(ByVal text As String, ByVal terms As String()) As String
        Dim from As Integer = Math.Max(0, Regex.Match(text, "\b(" & String.Join("|", terms) & ")\b", RegexOptions.IgnoreCase).Index - 40)
        Return text.Substring(from, Math.Min(120, text.Length - from)).Trim()
    End Function

    ' Edit distance: the fewest inserted, deleted or replaced letters that turn a into b.
    Function Distance(ByVal a As String, ByVal b As String) As Integer
        Dim d(a.Length, b.Length) As Integer
        For i As Integer = 0 To a.Length : d(i, 0) = i : Next
        For j As Integer = 0 To b.Length : d(0, j) = j : Next
        For i As Integer = 1 To a.Length
            For j As Integer = 1 To b.Length
                d(i, j) = Math.Min(Math.Min(d(i - 1, j), d(i, j - 1)) + 1, d(i - 1, j - 1) + If(a(i - 1) = b(j - 1), 0, 1))
            Next
        Next
        Return d(a.Length, b.Length)
    End Function

End Module
