''' <summary>
''' Tests veoh.video and veoh.search against the VeohService, one call at a time. Each test starts a
''' Begin call through reply, which waits on one shared TaskCompletionSource. The callback completes
''' it with the reply text, or failedWith completes it with the exception's type and message, so a
''' test checks one string whatever the outcome. onExceptionThrown is a shared event on each class,
''' so handlers are added and removed around every call. Dispose clears the proxy and custom request
''' kept in veoh's shared fields and puts StandIn.Proxy back as the default proxy after each test.
''' </summary>
Public Class VeohAPITests
    Implements IDisposable
    Private Const API_KEY As String = "test-key"
    ''' <summary>
    ''' Shared because failedWith is a shared handler and must complete the source of the call that
    ''' is running.
    ''' </summary>
    Private Shared pending As TaskCompletionSource(Of String)

    Public Sub New()
        StandIn.Start()
    End Sub

    ' A proxy or custom request given to one constructor stays in veoh's shared fields.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Building it stores Nothing as the shared custom request and proxy, so the next test
        ' starts without them.
        Dim clean As New veoh.search(API_KEY, CType(Nothing, VeohAPICustomRequest), CType(Nothing, WebProxy))
        ' Tests that point the default proxy at a closed port get the working one back here.
        WebRequest.DefaultWebProxy = StandIn.Proxy
    End Sub

    ''' <summary>
    ''' Starts a call and returns the reply text handed to its callback, or the type and message of
    ''' what reached onExceptionThrown.
    ''' </summary>
    Private Shared Function reply(ByVal start As Action(Of AsyncCallback)) As String
        ' A new source for each call, so a result left over from an earlier call cannot complete
        ' this one.
        pending = New TaskCompletionSource(Of String)
        AddHandler veoh.search.onExceptionThrown, AddressOf failedWith
        AddHandler veoh.video.onExceptionThrown, AddressOf failedWith
        Try
            ' The callback's AsyncState carries the reply text, converted to String.
            start(Sub(ar) pending.TrySetResult(ar.AsyncState))
            Return Wait(pending)
        Finally
            ' The pause comes before RemoveHandler, so late exception events still land on
            ' failedWith, where TrySetResult ignores them.
            LetTheApiWorkerEnd()
            RemoveHandler veoh.search.onExceptionThrown, AddressOf failedWith
            RemoveHandler veoh.video.onExceptionThrown, AddressOf failedWith
        End Try
    End Function

    Private Shared Sub failedWith(ByVal message As String, ByVal innerException As Exception)
        ' The type name comes first, so tests can match it with StartsWith.
        pending.TrySetResult(innerException.GetType().Name & ": " & innerException.Message)
    End Sub

    <Fact>
    Public Sub FindByPermalinkRepliesWithThatVideo()
        Dim video As New veoh.video(API_KEY)
        video.permalink = "v1004NightBoats"
        Dim text As String = reply(Sub(callback) video.BeginFindByPermalink(callback))
        Assert.Contains("<videoList offset=""0"" items=""1"" numItems=""1""><video videoId=""1004""", text)
    End Sub

    <Fact>
    Public Sub SearchVideoSendsTheQueryAndThePage()
        Dim search As New veoh.search(API_KEY)
        search.userQuery = "harbour"
        ' One result per page, starting at offset 1, gives the second of the two matches: items 1,
        ' numItems 2.
        search.maxResults = 1
        search.offset = 1
        Dim text As String = reply(Sub(callback) search.BeginVideo(callback))
        Assert.Contains("<videoList offset=""1"" items=""1"" numItems=""2""><video videoId=""1004""", text)
        ' The query is sent whole, "&" and all.
        Dim both As New veoh.search(API_KEY)
        both.userQuery = "bread & butter"
        Assert.Contains("numItems=""1""><video videoId=""1006""", reply(Sub(callback) both.BeginVideo(callback)))
    End Sub

    <Fact>
    Public Sub SearchFindsUsersWhenTheTypeSaysSo()
        Dim search As New veoh.search(API_KEY)
        ' A type of "user" makes BeginSearch reply with a userList instead of videos.
        search.type = "user"
        search.query = "rider"
        Dim text As String = reply(Sub(callback) search.BeginSearch(callback))
        Assert.Contains("<userList offset=""0"" items=""1"" numItems=""1""><user userId=""503""", text)
    End Sub

    <Fact>
    Public Sub SearchUserFiltersByCountry()
        Dim search As New veoh.search(API_KEY)
        search.country = "US"
        Dim text As String = reply(Sub(callback) search.BeginUser(callback))
        ' Country US keeps two users and leaves out chefanna.
        Assert.Contains("items=""2""", text)
        Assert.Contains("username=""juggler""", text)
        Assert.DoesNotContain("chefanna", text)
    End Sub

    <Fact>
    Public Sub SearchCollectionMatchesTitles()
        Dim search As New veoh.search(API_KEY)
        search.userQuery = "kitchen"
        Dim text As String = reply(Sub(callback) search.BeginCollection(callback))
        Assert.Contains("<collectionList offset=""0"" items=""1"" numItems=""1""><collection collectionId=""602""", text)
    End Sub

    <Fact>
    Public Sub OverlappingCallsReachTheirOwnCallbackAndFailuresTheirOwnClassOnce()
        Dim video As New veoh.video(API_KEY)
        video.permalink = "v1004NightBoats"
        Dim videoReply As New TaskCompletionSource(Of String)
        ' This call is left running while the search below is made; each reply must reach its own
        ' callback.
        video.BeginFindByPermalink(Sub(ar) videoReply.TrySetResult(ar.AsyncState))
        Dim search As New veoh.search(API_KEY)
        search.username = "juggler"
        Assert.Contains("userId=""504""", reply(Sub(callback) search.BeginUser(callback)))
        Assert.Contains("permalinkId=""v1004NightBoats""", Wait(videoReply))

        Dim reached As New Concurrent.ConcurrentQueue(Of String)
        Dim toSearch As veoh.search.onExceptionThrownEventHandler = Sub(message, ex) reached.Enqueue("search")
        Dim toVideo As veoh.video.onExceptionThrownEventHandler = Sub(message, ex) reached.Enqueue("video")
        AddHandler veoh.search.onExceptionThrown, toSearch
        AddHandler veoh.video.onExceptionThrown, toVideo
        ' Port 1 on loopback refuses connections, so the next call fails with WebException.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Assert.StartsWith("WebException", reply(Sub(callback) search.BeginUser(callback)))
        RemoveHandler veoh.search.onExceptionThrown, toSearch
        RemoveHandler veoh.video.onExceptionThrown, toVideo
        ' The failure reached only the search class's event, and only once.
        Assert.Equal({"search"}, reached.ToArray())
    End Sub

    <Fact>
    Public Sub ACallGoesThroughTheWebProxyItIsGiven()
        ' With the default proxy broken, a reply can only come through the proxy given to this
        ' constructor.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Dim search As New veoh.search(API_KEY, StandIn.Proxy)
        search.permalink = "c603Outdoors"
        Assert.Contains("title=""Outdoor adventures""", reply(Sub(callback) search.BeginCollection(callback)))
    End Sub

    <Fact>
    Public Sub ACustomRequestPostsItsBodyWithCookies()
        Dim custom As New VeohAPICustomRequest()
        custom.Method = "POST"
        custom.UserAgent = "VeohAPI tests"
        custom.ContentType = "application/x-www-form-urlencoded"
        custom.Referer = "http://www.veoh.com/?from=%API_REQUEST%"
        custom.Cookie = "session=abc; lang=en;"
        custom.PostParams = "request=%API_REQUEST%"
        ' The default proxy is broken again, so the reply proves the proxy and the custom POST
        ' settings are both used by this constructor.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Dim video As New veoh.video(API_KEY, custom, StandIn.Proxy)
        video.permalink = "v1001SunsetHb"
        Assert.Contains("permalinkId=""v1001SunsetHb""", reply(Sub(callback) video.BeginFindByPermalink(callback)))
    End Sub

    <Fact>
    Public Sub FailuresReachOnExceptionThrownAndTheServicesRefusalTheCallback()
        Dim custom As New VeohAPICustomRequest()
        custom.Method = "GET"
        ' A cookie with no "=" makes the call fail with IndexOutOfRangeException, reported through
        ' onExceptionThrown rather than the callback.
        custom.Cookie = "session"
        Dim video As New veoh.video(API_KEY, custom)
        video.permalink = "v1001SunsetHb"
        Assert.StartsWith("IndexOutOfRangeException", reply(Sub(callback) video.BeginFindByPermalink(callback)))

        ' Passing Nothing for both clears what the earlier constructor stored, so this call
        ' follows the default proxy, broken on the next line.
        Dim search As New veoh.search(API_KEY, CType(Nothing, VeohAPICustomRequest), CType(Nothing, WebProxy))
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:1")
        Assert.StartsWith("WebException", reply(Sub(callback) search.BeginVideo(callback)))

        WebRequest.DefaultWebProxy = StandIn.Proxy
        Dim noKey As New veoh.search("")
        ' A refused key is no exception: the service's errorMessage arrives as ordinary reply text
        ' through the callback.
        Assert.Contains("errorMessage=""Invalid API key""", reply(Sub(callback) noKey.BeginVideo(callback)))
    End Sub
End Class
