' Wraps an RPC-style SOAP web service in the urn:GoogleSearch namespace as a client proxy built on
' SoapHttpClientProtocol. Each of the three operations has a blocking call and a Begin/End pair
' for asynchronous use, and all of them go through Invoke or BeginInvoke with the operation name
' and an argument array. The reply's first element is cast to the declared return type.
' GoogleSearchResult, ResultElement and DirectoryCategory are the encoded data types the
' serializer fills from a search reply.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' SoapInclude registers ResultElement for encoded serialization, since it is reached only through
''' the resultElements array of the search result.
''' </summary>
<WebServiceBinding(Name:="GoogleSearchBinding", [Namespace]:="urn:GoogleSearch"), _
 DesignerCategory("code"), _
 DebuggerStepThrough(), _
 SoapInclude(GetType(ResultElement))> _
Public Class GoogleSearchService
    Inherits SoapHttpClientProtocol

    Public Sub New()
        ' The endpoint is set in the constructor, so callers can still change Url before the
        ' first call; the appSettings value GoogleBoxVB.GoogleSearchService, where there is one,
        ' takes the place of the default address.
        Me.Url = If(System.Configuration.ConfigurationManager.AppSettings("GoogleBoxVB.GoogleSearchService"), "http://api.google.com/search/beta2")
    End Sub

    <SoapRpcMethod("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")> _
    Public Function doGetCachedPage(ByVal key As String, ByVal url As String) As <SoapElement("return", DataType:="base64Binary")> Byte()
        ' Invoke sends the arguments in array order, so that order has to match the operation's
        ' parameters; results(0) holds the "return" element.
        Dim results() As Object = Me.Invoke("doGetCachedPage", New Object() {key, url})
        ' The base64Binary return is decoded to raw bytes before this cast.
        Return CType(results(0), Byte())
    End Function

    ''' <summary>
    ''' The IAsyncResult returned here is the one that must be passed to EnddoGetCachedPage to
    ''' collect the page.
    ''' </summary>
    Public Function BegindoGetCachedPage(ByVal key As String, ByVal url As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("doGetCachedPage", New Object() {key, url}, callback, asyncState)
    End Function

    Public Function EnddoGetCachedPage(ByVal asyncResult As System.IAsyncResult) As Byte()
        ' EndInvoke waits for the call if it has not finished yet, and raises any SOAP fault here
        ' rather than in the Begin call.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), Byte())
    End Function

    <SoapRpcMethod("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")> _
    Public Function doSpellingSuggestion(ByVal key As String, ByVal phrase As String) As <SoapElement("return")> String
        Dim results() As Object = Me.Invoke("doSpellingSuggestion", New Object() {key, phrase})
        Return CStr(results(0))
    End Function

    Public Function BegindoSpellingSuggestion(ByVal key As String, ByVal phrase As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("doSpellingSuggestion", New Object() {key, phrase}, callback, asyncState)
    End Function

    Public Function EnddoSpellingSuggestion(ByVal asyncResult As System.IAsyncResult) As String
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CStr(results(0))
    End Function

    <SoapRpcMethod("urn:GoogleSearchAction", RequestNamespace:="urn:GoogleSearch", ResponseNamespace:="urn:GoogleSearch")> _
    Public Function doGoogleSearch(ByVal key As String, ByVal q As String, ByVal start As Integer, ByVal maxResults As Integer, ByVal filter As Boolean, ByVal restrict As String, ByVal safeSearch As Boolean, ByVal lr As String, ByVal ie As String, ByVal oe As String) As <SoapElement("return")> GoogleSearchResult
        ' All ten arguments are positional; GoogleBox passes start 0, its MaxResults of 1 to 10,
        ' and empty strings for restrict, lr, ie and oe.
        Dim results() As Object = Me.Invoke("doGoogleSearch", New Object() {key, q, start, maxResults, filter, restrict, safeSearch, lr, ie, oe})
        Return CType(results(0), GoogleSearchResult)
    End Function

    Public Function BegindoGoogleSearch(ByVal key As String, ByVal q As String, ByVal start As Integer, ByVal maxResults As Integer, ByVal filter As Boolean, ByVal restrict As String, ByVal safeSearch As Boolean, ByVal lr As String, ByVal ie As String, ByVal oe As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        ' The callback and asyncState are handed through unchanged and come back on the
        ' IAsyncResult given to EnddoGoogleSearch.
        Return Me.BeginInvoke("doGoogleSearch", New Object() {key, q, start, maxResults, filter, restrict, safeSearch, lr, ie, oe}, callback, asyncState)
    End Function

    Public Function EnddoGoogleSearch(ByVal asyncResult As System.IAsyncResult) As GoogleSearchResult
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0), GoogleSearchResult)
    End Function
End Class

''' <summary>
''' SoapType maps this class to the encoded GoogleSearchResult type, and each public field is read
''' from the element of the same name.
''' </summary>
<SoapType("GoogleSearchResult", "urn:GoogleSearch")> _
Public Class GoogleSearchResult
    Public documentFiltering As Boolean
    Public searchComments As String
    Public estimatedTotalResultsCount As Integer
    Public estimateIsExact As Boolean
    ''' <summary>
    ''' GoogleBox loops from 0 to GetUpperBound(0), so an empty array gives an upper bound of -1 and
    ''' no output rows.
    ''' </summary>
    Public resultElements() As ResultElement
    Public searchQuery As String
    Public startIndex As Integer
    Public endIndex As Integer
    Public searchTips As String
    Public directoryCategories() As DirectoryCategory
    Public searchTime As Double
End Class

<SoapType("ResultElement", "urn:GoogleSearch")> _
Public Class ResultElement
    Public summary As String
    Public URL As String
    Public snippet As String
    ''' <summary>
    ''' GoogleBox shows the URL in place of the title when this field is empty, and HTML-encodes
    ''' title, URL and snippet before formatting them.
    ''' </summary>
    Public title As String
    Public cachedSize As String
    Public relatedInformationPresent As Boolean
    Public hostName As String
    Public directoryCategory As DirectoryCategory
    Public directoryTitle As String
End Class

<SoapType("DirectoryCategory", "urn:GoogleSearch")> _
Public Class DirectoryCategory
    Public fullViewableName As String
    Public specialEncoding As String
End Class
