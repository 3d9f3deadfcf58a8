' Builds Veoh REST API requests from option properties and sends them asynchronously, reporting
' progress and errors through shared events. Each Begin method in search or video reads its own
' subset of the set options and builds a query string. It then passes that string and its own End
' method to NewApiCall. NewApiCall wires the events, builds a direct or custom HttpWebRequest, and
' stores it with both callbacks in the shared httpRequest field. On completion, the End method
' takes the request back out of the IAsyncResult and runs the caller's callback. The key, proxy,
' custom request and pending callback are shared fields of veoh, so any constructor or Begin call
' of either class changes them for every instance.
Imports System.Net
Imports System.IO
Imports VeohAPI.veoh.search
Imports VeohAPI.veoh.video
Partial Public Class veoh
#Region "Properties"
    ''' <summary>
    ''' Written by every constructor of search and video. Every Begin method appends it to its query
    ''' string.
    ''' </summary>
    Private Shared apiKey As String
    ''' <summary>
    ''' When set, the request is sent through this proxy whether or not a custom request is also
    ''' set.
    ''' </summary>
    Private Shared requestProxy As WebProxy
    ''' <summary>
    ''' When set, this supplies the user agent, method, referer, cookies and body, and optionally a
    ''' wrapping URL. In those values the text "%API_REQUEST%" is replaced by the percent-encoded
    ''' API URL.
    ''' </summary>
    Private Shared customRequest As VeohAPICustomRequest
    ''' <summary>
    ''' The caller's callback from the latest Begin call. NewApiCall copies it into the new request,
    ''' so a later Begin overwriting this field does not reroute an earlier request.
    ''' </summary>
    Private Shared asyncCallback As AsyncCallback
    ''' <summary>
    ''' WithEvents lets updateStatus and throwException below handle its events through Handles
    ''' clauses. Assigning a new instance moves that wiring to the new instance.
    ''' </summary>
    Private Shared WithEvents httpRequest As VeohAPIHttpRequest
    Private Shared httpWorker As workerDelegate
#Region "Delegates"
    ''' <summary>
    ''' Parameterless worker type. EndHttpWorker expects one of these as the AsyncState of the
    ''' IAsyncResult it receives.
    ''' </summary>
    Private Delegate Sub workerDelegate()
#End Region
#Region "Events"
    ''' <summary>
    ''' Private relay events. NewApiCall attaches the updateStatus and throwException of search or
    ''' video to them, so these reach users only through the nested classes' public events.
    ''' </summary>
    Private Shared Event onStatusUpdate(ByVal status As String)
    Private Shared Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
#End Region
#End Region
#Region "Subroutines / Functions"
    Private Shared Sub NewApiCall(ByVal apiCall As String, ByVal apiParameters As String, ByVal asyncCallback As AsyncCallback)
        ' The text before the first dot picks which nested class's shared events receive status
        ' and exceptions. For "search.user" that is search. Any other prefix adds no handler, and
        ' events raised by veoh then go nowhere. The handlers of an earlier call are removed first,
        ' so each event is raised once, to the class of the latest call.
        RemoveHandler onStatusUpdate, AddressOf veoh.search.updateStatus
        RemoveHandler onExceptionThrown, AddressOf veoh.search.throwException
        RemoveHandler onStatusUpdate, AddressOf veoh.video.updateStatus
        RemoveHandler onExceptionThrown, AddressOf veoh.video.throwException
        Select Case apiCall.Split(".")(0)
            Case "search"
                AddHandler onStatusUpdate, AddressOf veoh.search.updateStatus
                AddHandler onExceptionThrown, AddressOf veoh.search.throwException
            Case "video"
                AddHandler onStatusUpdate, AddressOf veoh.video.updateStatus
                AddHandler onExceptionThrown, AddressOf veoh.video.throwException
        End Select

        Dim httpRequest As HttpWebRequest = Nothing
        Try
            ' VB evaluates Not, then And, then Or, so this whole test reduces to customRequest Is
            ' Nothing. Together with the test further down, it means exactly one of the two blocks
            ' builds the request.
            If requestProxy Is Nothing And customRequest Is Nothing Or Not requestProxy Is Nothing And customRequest Is Nothing Then
                ' Each parameter string starts with "&", so it can follow the method name
                ' directly. For example, "search.user" with "&userId=5" gives
                ' ...execute.xml?method=veoh.search.user&userId=5 followed by the apiKey pair. The
                ' Begin methods URL-encode each text value, so "&", "+" or "#" stays inside it.
                httpRequest = WebRequest.Create("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters)
                ' This fixed user agent is used only when no custom request is set. The custom
                ' path takes its agent from customRequest instead.
                httpRequest.UserAgent = "veohplugin-1.1.2 service (NT 5.1; IE 7.0; en-US Windows)"
                httpRequest.Method = "GET"
                ' Inside this block customRequest is already Nothing, so this reduces to
                ' requestProxy IsNot Nothing. With no proxy set, the request keeps the default
                ' proxy of WebRequest.
                If Not requestProxy Is Nothing And customRequest Is Nothing Then
                    httpRequest.Proxy = requestProxy
                End If
            End If
            ' This is the complement of the earlier test: it reduces to customRequest IsNot
            ' Nothing, whatever requestProxy holds.
            If requestProxy Is Nothing And Not customRequest Is Nothing Or Not requestProxy Is Nothing And Not customRequest Is Nothing Then
                ' In VB a string equals Nothing when it is Nothing or "". So an empty RequestUrl
                ' falls back to the plain API URL while the custom headers, cookies and body still
                ' apply.
                If Not customRequest.RequestUrl = Nothing Then
                    ' EscapeDataString percent-encodes the whole API URL, including its ":", "/",
                    ' "?", "&" and "=". The URL then fits as one value inside the template. For
                    ' example, "...?u=%API_REQUEST%" carries it as u's value.
                    httpRequest = WebRequest.Create(customRequest.RequestUrl.Replace("%API_REQUEST%", System.Uri.EscapeDataString("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters)))
                Else
                    httpRequest = WebRequest.Create("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters)
                End If
                ' From here on, customRequest's UserAgent, Method, Referer and Cookie are all
                ' used. A Nothing Referer or Cookie makes Replace or Split throw, and the Catch
                ' below reports that through throwException.
                httpRequest.UserAgent = customRequest.UserAgent
                httpRequest.Method = customRequest.Method
                httpRequest.Referer = customRequest.Referer.Replace("%API_REQUEST%", System.Uri.EscapeDataString("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters))
                ' The Cookie text is a ";"-separated list. For example, "a=1; b=x=y;" splits into
                ' "a=1", " b=x=y" and an empty piece, which become cookies a=1 and b=x=y.
                Dim headerCookies As String() = customRequest.Cookie.Split(";")
                For Each headerCookie In headerCookies
                    If Not headerCookie = "" Then
                        ' The container is created only once a non-empty piece exists. A blank
                        ' Cookie string leaves CookieContainer as Nothing.
                        If httpRequest.CookieContainer Is Nothing Then
                            httpRequest.CookieContainer = New CookieContainer
                        End If
                        ' The name is the trimmed text before the first "=". The value is all the
                        ' text after it. A piece with no "=" throws
                        ' IndexOutOfRangeException. Cookies are scoped to RequestUri, which is the
                        ' custom URL when one was given.
                        httpRequest.CookieContainer.Add(httpRequest.RequestUri, New Cookie(headerCookie.Split("=")(0).Trim, headerCookie.Split(New Char() {"="c}, 2)(1)))
                    End If
                Next
                ' Here customRequest is known to be set, so this reduces to requestProxy IsNot
                ' Nothing.
                If Not requestProxy Is Nothing And Not customRequest Is Nothing Then
                    httpRequest.Proxy = requestProxy
                End If
                ' Any method other than exactly "GET", such as "POST", sends PostParams as the
                ' body, with the same placeholder replaced.
                If Not customRequest.Method = "GET" Then
                    ' Without this, the request would first wait for a 100-Continue reply from the
                    ' server before sending the body.
                    httpRequest.ServicePoint.Expect100Continue = False
                    ' ContentLength has to be set before GetRequestStream is called. It is
                    ' computed from the same replaced text written below, so the two expressions
                    ' must change together. It counts the UTF-8 bytes that the writer sends.
                    httpRequest.ContentLength = Text.Encoding.UTF8.GetByteCount(customRequest.PostParams.Replace("%API_REQUEST%", System.Uri.EscapeDataString("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters)))
                    httpRequest.ContentType = customRequest.ContentType
                    ' Closing the writer closes the request stream. That must happen before the
                    ' response is read, and the byte count written must equal ContentLength.
                    Dim writer As New StreamWriter(httpRequest.GetRequestStream)
                    writer.Write(customRequest.PostParams.Replace("%API_REQUEST%", System.Uri.EscapeDataString("http://www.veoh.com/rest/v2/execute.xml?method=veoh." + apiCall + apiParameters)))
                    writer.Close()
                End If
            End If
            ' This assigns the shared WithEvents field, which the local variable of the same name
            ' hides. Its events reach updateStatus and throwException through their Handles
            ' clauses. Only one request is held at a time, so a new call replaces the previous one
            ' and its event wiring. The caller's callback travels with the request, where the End
            ' method of this call finds it.
            veoh.httpRequest = New VeohAPIHttpRequest(httpRequest, asyncCallback)
            ' Both names are needed: the asyncCallback parameter is the End method passed in by
            ' the Begin call. The shared veoh.asyncCallback is the caller's own callback, which
            ' the Begin call stored just before.
            veoh.httpRequest.callerCallback = veoh.asyncCallback
            BeginHttpWorker()
        Catch ex As Exception
            ' The handlers were attached before this Try, so a failure while building the request
            ' is raised to the search or video class that made this call.
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Expects ar.AsyncState to be the workerDelegate that was begun. EndInvoke rethrows any
    ''' exception the worker threw. That exception, or a failed cast, is raised as onExceptionThrown
    ''' rather than escaping.
    ''' </summary>
    Private Shared Sub EndHttpWorker(ByVal ar As IAsyncResult)
        Try
            CType(ar.AsyncState, workerDelegate).EndInvoke(ar)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Status passes from VeohAPIHttpRequest to this handler, then to the private onStatusUpdate.
    ''' From there it goes to search.updateStatus or video.updateStatus, and finally to that class's
    ''' public event.
    ''' </summary>
    Private Shared Sub updateStatus(ByVal status As String) Handles httpRequest.onStatusUpdate
        RaiseEvent onStatusUpdate(status)
    End Sub
    ''' <summary>
    ''' Nothing is thrown here: the exception is passed along as event data. If no nested class
    ''' handler is attached, it is dropped.
    ''' </summary>
    Private Shared Sub throwException(ByVal message As String, ByVal innerException As Exception) Handles httpRequest.onExceptionThrown
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub
#End Region
#Region "search"
''' <summary>
''' As a nested class it reaches veoh's private shared fields and NewApiCall. Unset options are
''' marked by -1 for numbers, Nothing or "" for strings, and False for Booleans. Each Begin method
''' sends only the set options among those its API method uses.
''' </summary>
Public Class search
#Region "Properties"
#Region "Events"
    ''' <summary>
    ''' These events are shared, so calls from every search instance raise them. A subscriber cannot
    ''' tell which instance started the call.
    ''' </summary>
    Public Shared Event onStatusUpdate(ByVal status As String)
    Public Shared Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
#End Region
#Region "General Input Params Getter / Setter"
    ''' <summary>
    ''' BeginCollection sends this only when it is non-empty. BeginSearch always sends it.
    ''' </summary>
    Private vType As String
    Public Property type() As String
        Get
            Return vType
        End Get
        Set(ByVal value As String)
            vType = value
        End Set
    End Property
#End Region
#Region "Common Input Params Getter / Setter"
    ''' <summary>
    ''' -1 means not sent. Any other value, 0 included, is sent as is; for example, 0 gives
    ''' "&amp;maxResults=0".
    ''' </summary>
    Private cMaxResults As Integer = -1
    Private cOffset As Integer = -1
    ''' <summary>
    ''' Among the search calls, only BeginSearch sends this, placed after the apiKey pair.
    ''' </summary>
    Private cUserToken As String

    Public Property maxResults() As Integer
        Get
            Return cMaxResults
        End Get
        Set(ByVal value As Integer)
            cMaxResults = value
        End Set
    End Property
    Public Property offset() As Integer
        Get
            Return cOffset
        End Get
        Set(ByVal value As Integer)
            cOffset = value
        End Set
    End Property
    Public Property userToken() As String
        Get
            Return cUserToken
        End Get
        Set(ByVal value As String)
            cUserToken = value
        End Set
    End Property
#End Region
#Region "Collection Input Params Getter / Setter"
    Private cContentRatingId As Integer = -1
    Private cSort As String
    Private cRange As String
    Private cUserQuery As String
    Private cCollectionId As Integer = -1
    Private cPermalink As String
    Private cMaxContentRating As Integer = -1
    Private cCategory As String
    Private cMetadata As String
    Private cExcludeMetadata As String
    Private cPublisherName As String
    ''' <summary>
    ''' The Begin checks pass only True, sent as "&amp;featured=True". False is never sent.
    ''' </summary>
    Private cFeatured As Boolean
    ''' <summary>
    ''' -1 means not sent. The check is an exact Double comparison, so only -1.0 itself is skipped.
    ''' </summary>
    Private cMinAverageRating As Double = -1
    Private cMaxAverageRating As Double = -1
    ''' <summary>
    ''' Same rule as featured: only True is sent, as "&amp;safe=True".
    ''' </summary>
    Private cSafe As Boolean
    Private cTitleLetter As String

    Public Property contentRatingId() As Integer
        Get
            Return cContentRatingId
        End Get
        Set(ByVal value As Integer)
            cContentRatingId = value
        End Set
    End Property
    Public Property sort() As String
        Get
            Return cSort
        End Get
        Set(ByVal value As String)
            cSort = value
        End Set
    End Property
    Public Property range() As String
        Get
            Return cRange
        End Get
        Set(ByVal value As String)
            cRange = value
        End Set
    End Property
    Public Property userQuery() As String
        Get
            Return cUserQuery
        End Get
        Set(ByVal value As String)
            cUserQuery = value
        End Set
    End Property
    Public Property collectionId() As Integer
        Get
            Return cCollectionId
        End Get
        Set(ByVal value As Integer)
            cCollectionId = value
        End Set
    End Property
    Public Property permalink() As String
        Get
            Return cPermalink
        End Get
        Set(ByVal value As String)
            cPermalink = value
        End Set
    End Property
    Public Property maxContentRating() As Integer
        Get
            Return cMaxContentRating
        End Get
        Set(ByVal value As Integer)
            cMaxContentRating = value
        End Set
    End Property
    Public Property category() As String
        Get
            Return cCategory
        End Get
        Set(ByVal value As String)
            cCategory = value
        End Set
    End Property
    Public Property metadata() As String
        Get
            Return cMetadata
        End Get
        Set(ByVal value As String)
            cMetadata = value
        End Set
    End Property
    Public Property excludeMetadata() As String
        Get
            Return cExcludeMetadata
        End Get
        Set(ByVal value As String)
            cExcludeMetadata = value
        End Set
    End Property
    Public Property publisherName() As String
        Get
            Return cPublisherName
        End Get
        Set(ByVal value As String)
            cPublisherName = value
        End Set
    End Property
    Public Property featured() As Boolean
        Get
            Return cFeatured
        End Get
        Set(ByVal value As Boolean)
            cFeatured = value
        End Set
    End Property
    Public Property minAverageRating() As Double
        Get
            Return cMinAverageRating
        End Get
        Set(ByVal value As Double)
            cMinAverageRating = value
        End Set
    End Property
    Public Property maxAverageRating() As Double
        Get
            Return cMaxAverageRating
        End Get
        Set(ByVal value As Double)
            cMaxAverageRating = value
        End Set
    End Property
    Public Property safe() As Boolean
        Get
            Return cSafe
        End Get
        Set(ByVal value As Boolean)
            cSafe = value
        End Set
    End Property
    Public Property titleLetter() As String
        Get
            Return cTitleLetter
        End Get
        Set(ByVal value As String)
            cTitleLetter = value
        End Set
    End Property
#End Region
#Region "Search Input Params Getter / Setter"
    Private cQuery As String
    Private cAdvSearch As String
    Private cTag As String
    Private cCollectionPermalink As String
    Private cAowPublisherName As String
    ''' <summary>
    ''' -1 means not sent. Only BeginSearch reads this.
    ''' </summary>
    Private cAowGuideVideoId As Integer = -1
    Private cContentSource As String
    Private cIngestSource As String
    ''' <summary>
    ''' Only True is sent, and only by BeginSearch.
    ''' </summary>
    Private cDotComPlayable As Boolean
    Private cTvPlayable As Boolean

    Public Property query() As String
        Get
            Return cQuery
        End Get
        Set(ByVal value As String)
            cQuery = value
        End Set
    End Property
    Public Property advSearch() As String
        Get
            Return cAdvSearch
        End Get
        Set(ByVal value As String)
            cAdvSearch = value
        End Set
    End Property
    Public Property tag() As String
        Get
            Return cTag
        End Get
        Set(ByVal value As String)
            cTag = value
        End Set
    End Property
    Public Property collectionPermalink() As String
        Get
            Return cCollectionPermalink
        End Get
        Set(ByVal value As String)
            cCollectionPermalink = value
        End Set
    End Property
    Public Property aowPublisherName() As String
        Get
            Return cAowPublisherName
        End Get
        Set(ByVal value As String)
            cAowPublisherName = value
        End Set
    End Property
    Public Property aowGuideVideoId() As Integer
        Get
            Return cAowGuideVideoId
        End Get
        Set(ByVal value As Integer)
            cAowGuideVideoId = value
        End Set
    End Property
    Public Property contentSource() As String
        Get
            Return cContentSource
        End Get
        Set(ByVal value As String)
            cContentSource = value
        End Set
    End Property
    Public Property ingestSource() As String
        Get
            Return cIngestSource
        End Get
        Set(ByVal value As String)
            cIngestSource = value
        End Set
    End Property
    Public Property dotComPlayable() As Boolean
        Get
            Return cDotComPlayable
        End Get
        Set(ByVal value As Boolean)
            cDotComPlayable = value
        End Set
    End Property
    Public Property tvPlayable() As Boolean
        Get
            Return cTvPlayable
        End Get
        Set(ByVal value As Boolean)
            cTvPlayable = value
        End Set
    End Property

#End Region
#Region "User Input params Getter / Setter"
    ''' <summary>
    ''' -1 means not sent. Only BeginUser reads the user fields.
    ''' </summary>
    Private cUserId As Integer = -1
    Private cUsername As String
    Private cCountry As String

    Public Property userId() As Integer
        Get
            Return cUserId
        End Get
        Set(ByVal value As Integer)
            cUserId = value
        End Set
    End Property
    Public Property username() As String
        Get
            Return cUsername
        End Get
        Set(ByVal value As String)
            cUsername = value
        End Set
    End Property
    Public Property country() As String
        Get
            Return cCountry
        End Get
        Set(ByVal value As String)
            cCountry = value
        End Set
    End Property
#End Region
#Region "Video Input Params Getter / Setter"
    Private cVideoId As Integer = -1
    Private cLanguage As String
    Private cSubtitle As String
    Private cExcludeCollectionPermalink As String
    ''' <summary>
    ''' -1 means not sent. BeginVideo sends minLength and maxLength on their own, without checking
    ''' one against the other.
    ''' </summary>
    Private cMinLength As Integer = -1
    Private cMaxLength As Integer = -1
    Private cEditorTag As String
    Private cExcludeEditorTag As String
    Private cDeviceCompatibility As String
    Public Property videoId() As Integer
        Get
            Return cVideoId
        End Get
        Set(ByVal value As Integer)
            cVideoId = value
        End Set
    End Property
    Public Property language() As String
        Get
            Return cLanguage
        End Get
        Set(ByVal value As String)
            cLanguage = value
        End Set
    End Property
    Public Property subtitle() As String
        Get
            Return cSubtitle
        End Get
        Set(ByVal value As String)
            cSubtitle = value
        End Set
    End Property
    Public Property excludeCollectionPermalink() As String
        Get
            Return cExcludeCollectionPermalink
        End Get
        Set(ByVal value As String)
            cExcludeCollectionPermalink = value
        End Set
    End Property
    Public Property minLength() As Integer
        Get
            Return cMinLength
        End Get
        Set(ByVal value As Integer)
            cMinLength = value
        End Set
    End Property
    Public Property maxLength() As Integer
        Get
            Return cMaxLength
        End Get
        Set(ByVal value As Integer)
            cMaxLength = value
        End Set
    End Property
    Public Property editorTag() As String
        Get
            Return cEditorTag
        End Get
        Set(ByVal value As String)
            cEditorTag = value
        End Set
    End Property
    Public Property excludeEditorTag() As String
        Get
            Return cExcludeEditorTag
        End Get
        Set(ByVal value As String)
            cExcludeEditorTag = value
        End Set
    End Property
    Public Property deviceCompatibility() As String
        Get
            Return cDeviceCompatibility
        End Get
        Set(ByVal value As String)
            cDeviceCompatibility = value
        End Set
    End Property
#End Region
#End Region
#Region "Subroutines / Functions"
    ''' <summary>
    ''' Each constructor writes only the shared fields it takes. A proxy or custom request set
    ''' through an earlier search or video constructor stays in effect.
    ''' </summary>
    Public Sub New(ByVal apiKey As String)
        veoh.apiKey = apiKey
    End Sub
    ''' <summary>
    ''' Routes later calls through the proxy. Any custom request set earlier stays set.
    ''' </summary>
    Public Sub New(ByVal apiKey As String, ByVal requestProxy As WebProxy)
        veoh.apiKey = apiKey
        veoh.requestProxy = requestProxy
    End Sub
    ''' <summary>
    ''' Sets the custom request, so later calls take the custom path in NewApiCall.
    ''' </summary>
    Public Sub New(ByVal apiKey As String, ByVal customRequest As VeohAPICustomRequest)
        veoh.apiKey = apiKey
        veoh.customRequest = customRequest
    End Sub
    ''' <summary>
    ''' With both set, the custom headers, cookies and body apply, and the request also goes through
    ''' the proxy.
    ''' </summary>
    Public Sub New(ByVal apiKey As String, ByVal customRequest As VeohAPICustomRequest, ByVal requestProxy As WebProxy)
        veoh.apiKey = apiKey
        veoh.requestProxy = requestProxy
        veoh.customRequest = customRequest
    End Sub

    ''' <summary>
    ''' The callback is stored in a shared field, handed to this call's request by NewApiCall, and
    ''' called by EndCollection, even when a later Begin call has started meanwhile.
    ''' </summary>
    Public Sub BeginCollection(ByRef asyncCallback As AsyncCallback)
        veoh.asyncCallback = asyncCallback

        ' Every pair starts with "&" so that the text can follow the method name. Text values are
        ' URL-encoded; numbers are appended directly.
        Dim apiParameters As New System.Text.StringBuilder
        Try
            ' Both tests are the same in VB, because a string equals Nothing exactly when it is
            ' Nothing or "". So type is sent only when non-empty.
            If Not type = "" Or Not type = Nothing Then
                apiParameters.Append("&type=" + WebUtility.UrlEncode(type))
            End If
            If Not sort = "" Or Not sort = Nothing Then
                apiParameters.Append("&sort=" + WebUtility.UrlEncode(sort))
            End If
            If Not range = "" Or Not range = Nothing Then
                apiParameters.Append("&range=" + WebUtility.UrlEncode(range))
            End If
            If Not userQuery = "" Or Not userQuery = Nothing Then
                apiParameters.Append("&userQuery=" + WebUtility.UrlEncode(userQuery))
            End If
            If Not collectionId = -1 Then
                apiParameters.Append("&collectionId=" & collectionId)
            End If
            If Not permalink = "" Or Not permalink = Nothing Then
                apiParameters.Append("&permalink=" + WebUtility.UrlEncode(permalink))
            End If
            If Not maxContentRating = -1 Then
                apiParameters.Append("&maxContentRating=" & maxContentRating)
            End If
            If Not category = "" Or Not category = Nothing Then
                apiParameters.Append("&category=" + WebUtility.UrlEncode(category))
            End If
            If Not metadata = "" Or Not metadata = Nothing Then
                apiParameters.Append("&metadata=" + WebUtility.UrlEncode(metadata))
            End If
            If Not excludeMetadata = "" Or Not excludeMetadata = Nothing Then
                apiParameters.Append("&excludeMetadata=" + WebUtility.UrlEncode(excludeMetadata))
            End If
            If Not publisherName = "" Or Not publisherName = Nothing Then
                apiParameters.Append("&publisherName=" + WebUtility.UrlEncode(publisherName))
            End If
            If Not featured = Nothing Or featured Then
                apiParameters.Append("&featured=" & featured)
            End If
            If Not minAverageRating = -1 Then
                ' The invariant culture keeps "." as the decimal mark: 3.5 is always sent as
                ' "&minAverageRating=3.5", even where the local culture would write "3,5".
                apiParameters.Append("&minAverageRating=" & minAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not maxAverageRating = -1 Then
                apiParameters.Append("&maxAverageRating=" & maxAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not safe = Nothing Or safe Then
                apiParameters.Append("&safe=" & safe)
            End If
            If Not maxResults = -1 Then
                apiParameters.Append("&maxResults=" & maxResults)
            End If
            If Not titleLetter = "" Or Not titleLetter = Nothing Then
                apiParameters.Append("&titleLetter=" + WebUtility.UrlEncode(titleLetter))
            End If
            If Not offset = -1 Then
                apiParameters.Append("&offset=" & offset)
            End If
            ' The key is always appended after the options. The server therefore sees it whether
            ' or not any option was set.
            apiParameters.Append("&apiKey=" + WebUtility.UrlEncode(veoh.apiKey))
        Catch ex As Exception
            ' A failure while building the parameters is reported on this class's event, and no
            ' request is made.
            throwException("", ex)
            Exit Sub
        End Try
        Try
            ' The "search." prefix makes NewApiCall route events to this class. EndCollection is
            ' the completion callback stored with the request.
            NewApiCall("search.collection", apiParameters.ToString, AddressOf EndCollection)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' ar's worker belongs to the request of this call, which holds this call's callback. The
    ''' caller's callback is started on the thread pool with the same IAsyncResult. Any failure
    ''' here, including a missing callback, is raised as onExceptionThrown rather than thrown.
    ''' </summary>
    Public Shared Sub EndCollection(ByVal ar As IAsyncResult)
        Try
            ' This cast works only for an IAsyncResult made by a delegate BeginInvoke. Target is
            ' the object whose method the worker delegate wraps, and it must be a
            ' VeohAPIHttpRequest.
            Dim request As VeohAPIHttpRequest = CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate.Target
            ' If the worker failed, EndInvoke rethrows. The caller's callback is then skipped, and
            ' only onExceptionThrown fires.
            request.httpWorker.EndInvoke(ar)
            ' The caller's callback runs asynchronously. Any exception it throws does not reach
            ' this Catch.
            request.callerCallback.BeginInvoke(ar, Nothing, Nothing)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the query for the API's full search. It uses the most text filters of any Begin
    ''' method, plus userToken.
    ''' </summary>
    Public Sub BeginSearch(ByRef asyncCallback As AsyncCallback)
        veoh.asyncCallback = asyncCallback

        Dim apiParameters As New System.Text.StringBuilder
        Try
            ' Unlike the other options, type has no emptiness check. An unset type still yields
            ' "&type=" with no value.
            apiParameters.Append("&type=" + WebUtility.UrlEncode(type))
            If Not query = "" Or Not query = Nothing Then
                apiParameters.Append("&query=" + WebUtility.UrlEncode(query))
            End If
            If Not advSearch = "" Or Not advSearch = Nothing Then
                apiParameters.Append("&advSearch=" + WebUtility.UrlEncode(advSearch))
            End If
            If Not sort = "" Or Not sort = Nothing Then
                apiParameters.Append("&sort=" + WebUtility.UrlEncode(sort))
            End If
            If Not range = "" Or Not range = Nothing Then
                apiParameters.Append("&range=" + WebUtility.UrlEncode(range))
            End If
            If Not category = "" Or Not category = Nothing Then
                apiParameters.Append("&category=" + WebUtility.UrlEncode(category))
            End If
            If Not tag = "" Or Not tag = Nothing Then
                apiParameters.Append("&tag=" + WebUtility.UrlEncode(tag))
            End If
            If Not publisherName = "" Or Not publisherName = Nothing Then
                apiParameters.Append("&publisherName=" + WebUtility.UrlEncode(publisherName))
            End If
            If Not collectionPermalink = "" Or Not collectionPermalink = Nothing Then
                apiParameters.Append("&collectionPermalink=" + WebUtility.UrlEncode(collectionPermalink))
            End If
            If Not permalink = "" Or Not permalink = Nothing Then
                apiParameters.Append("&permalink=" + WebUtility.UrlEncode(permalink))
            End If
            If Not featured = Nothing Or featured Then
                apiParameters.Append("&featured=" & featured)
            End If
            If Not contentRatingId = -1 Then
                apiParameters.Append("&contentRatingId=" & contentRatingId)
            End If
            If Not aowPublisherName = "" Or Not aowPublisherName = Nothing Then
                apiParameters.Append("&aowPublisherName=" + WebUtility.UrlEncode(aowPublisherName))
            End If
            If Not aowGuideVideoId = -1 Then
                apiParameters.Append("&aowGuideVideoId=" & aowGuideVideoId)
            End If
            If Not contentSource = "" Or Not contentSource = Nothing Then
                apiParameters.Append("&contentSource=" + WebUtility.UrlEncode(contentSource))
            End If
            If Not ingestSource = "" Or Not ingestSource = Nothing Then
                apiParameters.Append("&ingestSource=" + WebUtility.UrlEncode(ingestSource))
            End If
            If Not dotComPlayable = Nothing Or dotComPlayable Then
                apiParameters.Append("&dotComPlayable=" & dotComPlayable)
            End If
            If Not tvPlayable = Nothing Or tvPlayable Then
                apiParameters.Append("&tvPlayable=" & tvPlayable)
            End If
            If Not maxResults = -1 Then
                apiParameters.Append("&maxResults=" & maxResults)
            End If
            If Not offset = -1 Then
                apiParameters.Append("&offset=" & offset)
            End If
            apiParameters.Append("&apiKey=" + WebUtility.UrlEncode(veoh.apiKey))
            ' userToken goes after the apiKey pair and is sent only when non-empty.
            If Not userToken = "" Or Not userToken = Nothing Then
                apiParameters.Append("&userToken=" + WebUtility.UrlEncode(userToken))
            End If
        Catch ex As Exception
            throwException("", ex)
            Exit Sub
        End Try
        Try
            NewApiCall("search.search", apiParameters.ToString, AddressOf EndSearch)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same completion path as EndCollection. An IAsyncResult not made by a delegate BeginInvoke
    ''' fails the cast and is raised as onExceptionThrown.
    ''' </summary>
    Public Shared Sub EndSearch(ByVal ar As IAsyncResult)
        Try
            Dim request As VeohAPIHttpRequest = CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate.Target
            request.httpWorker.EndInvoke(ar)
            request.callerCallback.BeginInvoke(ar, Nothing, Nothing)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends only the user-related options (userQuery, userId, username, country), along with the
    ''' sort, rating and paging options.
    ''' </summary>
    Public Sub BeginUser(ByRef asyncCallback As AsyncCallback)
        veoh.asyncCallback = asyncCallback

        Dim apiParameters As New System.Text.StringBuilder
        Try
            If Not userQuery = "" Or Not userQuery = Nothing Then
                apiParameters.Append("&userQuery=" + WebUtility.UrlEncode(userQuery))
            End If
            If Not sort = "" Or Not sort = Nothing Then
                apiParameters.Append("&sort=" + WebUtility.UrlEncode(sort))
            End If
            If Not range = "" Or Not range = Nothing Then
                apiParameters.Append("&range=" + WebUtility.UrlEncode(range))
            End If
            If Not userId = -1 Then
                apiParameters.Append("&userId=" & userId)
            End If
            If Not username = "" Or Not username = Nothing Then
                apiParameters.Append("&username=" + WebUtility.UrlEncode(username))
            End If
            If Not country = "" Or Not country = Nothing Then
                apiParameters.Append("&country=" + WebUtility.UrlEncode(country))
            End If
            If Not minAverageRating = -1 Then
                apiParameters.Append("&minAverageRating=" & minAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not maxAverageRating = -1 Then
                apiParameters.Append("&maxAverageRating=" & maxAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not maxResults = -1 Then
                apiParameters.Append("&maxResults=" & maxResults)
            End If
            If Not offset = -1 Then
                apiParameters.Append("&offset=" & offset)
            End If
            apiParameters.Append("&apiKey=" + WebUtility.UrlEncode(veoh.apiKey))
        Catch ex As Exception
            throwException("", ex)
            Exit Sub
        End Try
        Try
            NewApiCall("search.user", apiParameters.ToString, AddressOf EndUser)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finishes the worker named by ar's delegate target, then starts the callback stored on that
    ''' request. Failures go to this class's event.
    ''' </summary>
    Public Shared Sub EndUser(ByVal ar As IAsyncResult)
        Try
            Dim request As VeohAPIHttpRequest = CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate.Target
            request.httpWorker.EndInvoke(ar)
            request.callerCallback.BeginInvoke(ar, Nothing, Nothing)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Sends the video filters, including length bounds, subtitle, language and device
    ''' compatibility, but never userToken.
    ''' </summary>
    Public Sub BeginVideo(ByRef asyncCallback As AsyncCallback)
        veoh.asyncCallback = asyncCallback

        Dim apiParameters As New System.Text.StringBuilder
        Try
            If Not sort = "" Or Not sort = Nothing Then
                apiParameters.Append("&sort=" + WebUtility.UrlEncode(sort))
            End If
            If Not range = "" Or Not range = Nothing Then
                apiParameters.Append("&range=" + WebUtility.UrlEncode(range))
            End If
            If Not userQuery = "" Or Not userQuery = Nothing Then
                apiParameters.Append("&userQuery=" + WebUtility.UrlEncode(userQuery))
            End If
            If Not videoId = -1 Then
                apiParameters.Append("&videoId=" & videoId)
            End If
            If Not permalink = "" Or Not permalink = Nothing Then
                apiParameters.Append("&permalink=" + WebUtility.UrlEncode(permalink))
            End If
            If Not maxContentRating = -1 Then
                apiParameters.Append("&maxContentRating=" & maxContentRating)
            End If
            If Not category = "" Or Not category = Nothing Then
                apiParameters.Append("&category=" + WebUtility.UrlEncode(category))
            End If
            If Not language = "" Or Not language = Nothing Then
                apiParameters.Append("&language=" + WebUtility.UrlEncode(language))
            End If
            If Not subtitle = "" Or Not subtitle = Nothing Then
                apiParameters.Append("&subtitle=" + WebUtility.UrlEncode(subtitle))
            End If
            If Not metadata = "" Or Not metadata = Nothing Then
                apiParameters.Append("&metadata=" + WebUtility.UrlEncode(metadata))
            End If
            If Not excludeMetadata = "" Or Not excludeMetadata = Nothing Then
                apiParameters.Append("&excludeMetadata=" + WebUtility.UrlEncode(excludeMetadata))
            End If
            If Not publisherName = "" Or Not publisherName = Nothing Then
                apiParameters.Append("&publisherName=" + WebUtility.UrlEncode(publisherName))
            End If
            If Not featured = Nothing Or featured Then
                apiParameters.Append("&featured=" & featured)
            End If
            If Not minAverageRating = -1 Then
                apiParameters.Append("&minAverageRating=" & minAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not maxAverageRating = -1 Then
                apiParameters.Append("&maxAverageRating=" & maxAverageRating.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            If Not contentSource = "" Or Not contentSource = Nothing Then
                apiParameters.Append("&contentSource=" + WebUtility.UrlEncode(contentSource))
            End If
            If Not collectionPermalink = "" Or Not collectionPermalink = Nothing Then
                apiParameters.Append("&collectionPermalink=" + WebUtility.UrlEncode(collectionPermalink))
            End If
            If Not excludeCollectionPermalink = "" Or Not excludeCollectionPermalink = Nothing Then
                apiParameters.Append("&excludeCollectionPermalink=" + WebUtility.UrlEncode(excludeCollectionPermalink))
            End If
            If Not tag = "" Or Not tag = Nothing Then
                apiParameters.Append("&tag=" + WebUtility.UrlEncode(tag))
            End If
            If Not minLength = -1 Then
                apiParameters.Append("&minLength=" & minLength)
            End If
            If Not maxLength = -1 Then
                apiParameters.Append("&maxLength=" & maxLength)
            End If
            If Not safe = Nothing Or safe Then
                apiParameters.Append("&safe=" & safe)
            End If
            If Not editorTag = "" Or Not editorTag = Nothing Then
                apiParameters.Append("&editorTag=" + WebUtility.UrlEncode(editorTag))
            End If
            If Not deviceCompatibility = "" Or Not deviceCompatibility = Nothing Then
                apiParameters.Append("&deviceCompatibility=" + WebUtility.UrlEncode(deviceCompatibility))
            End If
            If Not maxResults = -1 Then
                apiParameters.Append("&maxResults=" & maxResults)
            End If
            If Not offset = -1 Then
                apiParameters.Append("&offset=" & offset)
            End If
            apiParameters.Append("&apiKey=" + WebUtility.UrlEncode(veoh.apiKey))
        Catch ex As Exception
            throwException("", ex)
            Exit Sub
        End Try
        Try
            NewApiCall("search.video", apiParameters.ToString, AddressOf EndVideo)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' As in the other End methods, a worker exception stops the caller's callback from running.
    ''' </summary>
    Public Shared Sub EndVideo(ByVal ar As IAsyncResult)
        Try
            Dim request As VeohAPIHttpRequest = CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate.Target
            request.httpWorker.EndInvoke(ar)
            request.callerCallback.BeginInvoke(ar, Nothing, Nothing)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Must stay reachable from veoh, which attaches it with AddressOf when a call's name starts
    ''' with "search.".
    ''' </summary>
    Public Shared Sub updateStatus(ByVal status As String)
        RaiseEvent onStatusUpdate(status)
    End Sub
    ''' <summary>
    ''' Raises the public shared event that carries every search failure, whether from parameter
    ''' building, NewApiCall or an End method.
    ''' </summary>
    Public Shared Sub throwException(ByVal message As String, ByVal innerException As Exception)
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub
#End Region
End Class
#End Region
#Region "video"
''' <summary>
''' Follows the same pattern as search, with one API method, and writes the same shared veoh fields.
''' </summary>
Public Class video
#Region "Properties"
#Region "Events"
    ''' <summary>
    ''' These are raised only while the latest NewApiCall began with "video.". Otherwise veoh's
    ''' relay events are wired to search.
    ''' </summary>
    Public Shared Event onStatusUpdate(ByVal status As String)
    Public Shared Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
#End Region
#Region "Video Input Params Getter / Setter"
    Private cPermalink As String
    Public Property permalink() As String
        Get
            Return cPermalink
        End Get
        Set(ByVal value As String)
            cPermalink = value
        End Set
    End Property
#End Region
#Region "Service Input Params Getter / Setter"
    Private cUserToken As String
    ''' <summary>
    ''' This property is private, so only code inside video can set the token that
    ''' BeginFindByPermalink sends.
    ''' </summary>
    Private Property userToken() As String
        Get
            Return cUserToken
        End Get
        Set(ByVal value As String)
            cUserToken = value
        End Set
    End Property
#End Region
#End Region
#Region "Subroutines / Functions"
    ''' <summary>
    ''' These constructors write the same shared fields as search's constructors. Creating a video
    ''' changes the key, proxy or custom request used by search calls too.
    ''' </summary>
    Public Sub New(ByVal apiKey As String)
        veoh.apiKey = apiKey
    End Sub
    Public Sub New(ByVal apiKey As String, ByVal requestProxy As WebProxy)
        veoh.apiKey = apiKey
        veoh.requestProxy = requestProxy
    End Sub
    Public Sub New(ByVal apiKey As String, ByVal customRequest As VeohAPICustomRequest)
        veoh.apiKey = apiKey
        veoh.customRequest = customRequest
    End Sub
    Public Sub New(ByVal apiKey As String, ByVal customRequest As VeohAPICustomRequest, ByVal requestProxy As WebProxy)
        veoh.apiKey = apiKey
        veoh.requestProxy = requestProxy
        veoh.customRequest = customRequest
    End Sub
    Public Sub BeginFindByPermalink(ByRef asyncCallback As AsyncCallback)
        veoh.asyncCallback = asyncCallback

        Dim apiParameters As New System.Text.StringBuilder
        Try
            ' With an empty permalink the pair is left out, and the query then carries only the
            ' key and any token.
            If Not permalink = "" Or Not permalink = Nothing Then
                apiParameters.Append("&permalink=" + WebUtility.UrlEncode(permalink))
            End If
            apiParameters.Append("&apiKey=" + WebUtility.UrlEncode(veoh.apiKey))
            If Not userToken = "" Or Not userToken = Nothing Then
                apiParameters.Append("&userToken=" + WebUtility.UrlEncode(userToken))
            End If
        Catch ex As Exception
            throwException("", ex)
            Exit Sub
        End Try
        Try
            ' The "video." prefix routes events to this class, and EndFindByPermalink becomes the
            ' completion callback.
            NewApiCall("video.findByPermalink", apiParameters.ToString, AddressOf EndFindByPermalink)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finishes the worker held by the request behind ar, then starts that request's stored caller
    ''' callback. Failures go to video's event.
    ''' </summary>
    Public Shared Sub EndFindByPermalink(ByVal ar As IAsyncResult)
        Try
            Dim request As VeohAPIHttpRequest = CType(ar, Runtime.Remoting.Messaging.AsyncResult).AsyncDelegate.Target
            request.httpWorker.EndInvoke(ar)
            request.callerCallback.BeginInvoke(ar, Nothing, Nothing)
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Attached by veoh with AddressOf when a call's name starts with "video.". It forwards status
    ''' to this class's public event.
    ''' </summary>
    Public Shared Sub updateStatus(ByVal status As String)
        RaiseEvent onStatusUpdate(status)
    End Sub
    ''' <summary>
    ''' Delivers failures of video calls as event data. Nothing is thrown to the caller.
    ''' </summary>
    Public Shared Sub throwException(ByVal message As String, ByVal innerException As Exception)
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub
#End Region
End Class
#End Region
End Class
