Imports System.Web.UI.WebControls

Imports System.Text

Public MustInherit Class GoogleBox
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents resultList As System.Web.UI.WebControls.Label

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        ' The control ID and request path are part of the key, so two boxes on one page, or one
        ' box on two pages, keep separate entries. This runs at Init, so any CacheKey set before
        ' Init is overwritten.
        _cacheKey = "googlebox-" + Me.ID + "-" + Page.Request.Path
    End Sub

#End Region

    Private _key As String
    Private _query As String
    Private _maxResults As Integer = 10
    ''' <summary>
    ''' The format arguments are {0} the 1-based position, {1} the title, {2} the URL and {3} the
    ''' snippet. The default does not use the snippet.
    ''' </summary>
    Private _formatString As String = "{0}.&nbsp;<a href=""{2}"">{1}</a><br>"
    Private _cacheMinutes As Integer = 10
    Private _cacheKey As String
    Private _errorMessage As String = "Search results unavailable"

    Public Property Key() As String
        Get
            Return _key
        End Get
        Set(ByVal Value As String)
            _key = Value
        End Set
    End Property

    Public Property Query() As String
        Get
            Return _query
        End Get
        Set(ByVal Value As String)
            _query = Value
        End Set
    End Property

    Public Property MaxResults() As Integer
        Get
            Return _maxResults
        End Get
        Set(ByVal Value As Integer)
            ' The range 1 to 10 is checked only here. The default of 10 is already inside it.
            If Value < 1 Or Value > 10 Then
                Throw New ArgumentException("The maximum number or results must be greater than 0 and less than or equal 10", "MaxResults")
            End If
            _maxResults = Value
        End Set
    End Property

    Public Property FormatString() As String
        Get
            Return _formatString
        End Get
        Set(ByVal Value As String)
            _formatString = Value
        End Set
    End Property

    Public Property CacheMinutes() As Integer
        Get
            Return _cacheMinutes
        End Get
        Set(ByVal Value As Integer)
            ' A value of 0 turns caching off, and then every load queries the service.
            If Value < 0 Then
                Throw New ArgumentException("The length of time to cache the results can't be negative. Use 0 for no caching", "CacheMinutes")
            End If
            _cacheMinutes = Value
        End Set
    End Property

    Public Property CacheKey() As String
        Get
            Return _cacheKey
        End Get
        Set(ByVal Value As String)
            _cacheKey = Value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal Value As String)
            _errorMessage = Value
        End Set
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'we're dealing with a freshly baked result list
        'grab results from cache, in one read, so an entry that expires meanwhile is not lost
        Dim result As String = If(_cacheMinutes = 0, Nothing, Cache.Item(CacheKey))

        'if grabbing results from cache is disabled or the cache item is empty
        If IsNothing(result) Then
            'if there's no license key, throw an error
            If _key = "" Then
                ' This is outside the Try, so a missing key raises an error instead of showing
                ' ErrorMessage.
                Throw New ArgumentException("Please provide the Google license key", "Key")
            End If
            Try
                'query Google
                result = doQuery()
                'cache the result if necessary
                If _cacheMinutes > 0 Then
                    ' The expiry is absolute and TimeSpan.Zero means no sliding, so with 10
                    ' minutes the entry expires 10 minutes after insert however often it is read.
                    ' Low priority means it is evicted early under memory pressure.
                    Cache.Insert(_cacheKey, result, Nothing, DateTime.Now.AddMinutes(_cacheMinutes), TimeSpan.Zero, System.Web.Caching.CacheItemPriority.Low, Nothing)
                End If
            Catch
                ' Any failure shows the error text and is not cached, so the next load tries the
                ' service again.
                result = _errorMessage
            End Try
        End If
        'output the result
        resultList.Text = result
    End Sub

    Private Function doQuery() As String
        'loop counter
        Dim i As Integer
        'returned result(s)
        Dim result As GoogleBoxVB.GoogleSearchResult
        'title of the result element
        Dim title As String
        'number of returned result elements
        Dim resultCounter As Integer
        'accumulator for the result list
        Dim resultList As New StringBuilder()
        'Google web API web reference
        Dim googleObj As New GoogleBoxVB.GoogleSearchService()

        'query Google
        result = googleObj.doGoogleSearch(_key, _query, 0, _maxResults, False, "", False, "", "", "")

        'rock the result element(s)
        resultCounter = result.resultElements.GetUpperBound(0)
        ' GetUpperBound gives the last index, so the loop bound is inclusive: 10 elements give i =
        ' 0 to 9. An empty array gives -1 and no rows. A Nothing array throws, and Page_Load shows
        ' ErrorMessage.
        For i = 0 To resultCounter
            If result.resultElements(i).title <> "" Then
                ' A blank title falls back to the URL so the link still has visible text.
                title = result.resultElements(i).title
            Else
                title = result.resultElements(i).URL
            End If
            ' Every value is HTML-encoded because the label renders Text as markup. A FormatString
            ' that uses {4} or higher throws here, and Page_Load then shows ErrorMessage.
            resultList.Append(String.Format(_formatString, i + 1, Server.HtmlEncode(title), Server.HtmlEncode(result.resultElements(i).URL), Server.HtmlEncode(result.resultElements(i).snippet)))
        Next
        Return resultList.ToString()
    End Function


End Class
