''' <summary>
''' Tests the two classes inside HttpRequest directly, without the handlers that use them.
''' HttpHtmlRequest is checked for what it hands its callback in AsyncState: the text alone, or an
''' array of the text with the request, the response or both. HttpFileRequest is checked for
''' appending to a partial file while raising progress events, for a reply with no Content-Length,
''' for a reset connection, for a 404, and by reflection for its time formatting. answerOnce serves
''' replies the VeohService cannot give from a one-shot TCP listener on loopback, with the request's
''' proxy turned off so it reaches that listener.
''' </summary>
Public Class HttpRequestTests
    Private Const RELEASE_LIST As String = "http://homepage.example/veoh-downloader/veoh-downloader_autoupdate2.xml"

    Public Sub New()
        StandIn.Start()
    End Sub

    ''' <summary>
    ''' Starts one request for RELEASE_LIST with the two flags and returns the AsyncState its
    ''' callback gets: a String when both flags are False, otherwise an Object array that the caller
    ''' indexes.
    ''' </summary>
    Private Shared Function htmlState(ByVal returnRequest As Boolean, ByVal returnResponse As Boolean) As Object
        Dim state As New TaskCompletionSource(Of Object)
        Dim html As New HttpRequest.HttpHtmlRequest(WebRequest.Create(RELEASE_LIST), Sub(ar) state.TrySetResult(ar.AsyncState), returnRequest, returnResponse)
        html.httpRequest()
        Return Wait(state)
    End Function

    <Fact>
    Public Sub HtmlRequestHandsOnTheTextAloneOrWithTheRequestAndResponse()
        Dim text As String = htmlState(False, False)
        Assert.Equal("<?xml version=""1.0"" encoding=""UTF-8""?><releases><release version=""050"" url=""http://homepage.example/veoh-downloader/""/></releases>", text)
        ' With returnRequest alone the array is the text then the HttpWebRequest, recognised by
        ' its URI.
        Dim withRequest() As Object = htmlState(True, False)
        Assert.Equal({text, RELEASE_LIST}, {withRequest(0), CType(withRequest(1), HttpWebRequest).RequestUri.AbsoluteUri})
        ' With returnResponse alone the second item is the HttpWebResponse; its "text/xml" content
        ' type comes from the service's reply.
        Dim withResponse() As Object = htmlState(False, True)
        Assert.Equal({text, "text/xml"}, {withResponse(0), CType(withResponse(1), HttpWebResponse).ContentType})
        ' With both flags the order is text, request, response.
        Dim withBoth() As Object = htmlState(True, True)
        Assert.Equal(3, withBoth.Length)
        Assert.IsAssignableFrom(Of HttpWebRequest)(withBoth(1))
        Assert.IsAssignableFrom(Of HttpWebResponse)(withBoth(2))
    End Sub

    <Fact>
    Public Sub FileRequestReportsProgressWhileItAppendsTheRest()
        ' 3145728 bytes; leaving 200000 missing at StandIn.BytesPerSecond, 131072, makes the
        ' transfer last about 1.5 seconds, long enough for one timed update before the last.
        Dim video() As Byte = VideoBytes("v1003BikeTrail", 3145728)
        ' part = 3145728 - 200000 = 2945728 bytes already on disk.
        Dim part As Integer = video.Length - 200000
        Dim saveAs As String = Path.Combine(NewFolder(), "bike.flv")
        File.WriteAllBytes(saveAs, video.Take(part).ToArray())
        Dim request As HttpWebRequest = WebRequest.Create("http://content.veoh.com/flv/v1003BikeTrail.flv")
        ' The range asks only for bytes from 2945728 to the end.
        request.AddRange(part)

        Dim updates As New List(Of Object())
        Dim done As New TaskCompletionSource(Of Object)
        Dim fileRequest As New HttpRequest.HttpFileRequest(request, Sub(ar) done.TrySetResult(ar.AsyncState), saveAs, "bike", True)
        AddHandler fileRequest.onFileTransferStatusUpdate,
            Sub(data, percent, perSecond, total, transferred, elapsed, remaining) updates.Add({percent, perSecond, total, transferred, elapsed})
        fileRequest.httpRequest()
        ' The callback's AsyncState is the "bike" value given to the constructor.
        Assert.Equal("bike", Wait(done))
        Assert.Equal(video, File.ReadAllBytes(saveAs))

        ' One update after each second, counting the bytes already on disk, then a last one at 100.
        Assert.InRange(updates.Count, 2, 3)
        Dim first() As Object = updates(0)
        ' Counting what is on disk, 2945728 / 3145728 is about 93 percent before any new byte, and
        ' one second adds about 131072 more, near 97 percent, still under 100.
        Assert.InRange(Of Short)(first(0), 90, 99)
        Assert.InRange(Of Long)(first(1), 1, 200000)
        ' The total is the whole video's length, not the 200000 requested, so it counts the part
        ' already on disk.
        Assert.Equal(CLng(video.Length), first(2))
        ' After exactly one second the bytes per second equal the bytes received, so transferred
        ' is part plus that speed.
        Assert.Equal(part + CLng(first(1)), first(3))
        Assert.Equal("00:00:01", first(4))
        Dim last() As Object = updates.Last()
        ' The percent is a Short, hence 100S; total and transferred both reach the full length.
        Assert.Equal(New Object() {100S, CLng(video.Length), CLng(video.Length)}, New Object() {last(0), last(2), last(3)})
    End Sub

    ''' <summary>
    ''' Answers one request with the head and body given, as a server on this machine that the
    ''' stand-in is not. reset ends the connection with a TCP reset.
    ''' </summary>
    Private Shared Function answerOnce(ByVal head As String, ByVal body() As Byte, ByVal reset As Boolean) As HttpWebRequest
        ' Port 0 lets the system pick a free port, read back from LocalEndpoint below.
        Dim server As New Sockets.TcpListener(IPAddress.Loopback, 0)
        server.Start()
        server.BeginAcceptSocket(Sub(ar)
                                     Dim connection As Sockets.Socket = server.EndAcceptSocket(ar)
                                     ' Reads up to 4096 bytes of the request and discards them;
                                     ' the reply does not depend on what was asked.
                                     connection.Receive(New Byte(4095) {})
                                     ' The head, the blank line that ends it and the body go out
                                     ' in one send.
                                     connection.Send(Text.Encoding.ASCII.GetBytes(head & vbCrLf & vbCrLf).Concat(body).ToArray())
                                     If reset Then
                                         ' Once the client has read the head, so that the reset cuts the body.
                                         Thread.Sleep(500)
                                         ' Linger on with a zero timeout makes Close send a TCP
                                         ' reset instead of a normal close.
                                         connection.LingerState = New Sockets.LingerOption(True, 0)
                                     End If
                                     connection.Close()
                                     ' The listener takes one connection only; a second request to
                                     ' this port would fail.
                                     server.Stop()
                                 End Sub, Nothing)
        Dim request As HttpWebRequest = WebRequest.Create("http://127.0.0.1:" & CType(server.LocalEndpoint, IPEndPoint).Port & "/")
        ' Without this the request would follow the DefaultWebProxy set by StandIn.Start instead
        ' of reaching the loopback listener.
        request.Proxy = Nothing
        Return request
    End Function

    <Fact>
    Public Sub FileRequestWithoutAContentLengthCountsTheBytesItGets()
        Dim body() As Byte = VideoBytes("v1001SunsetHb", 40000)
        Dim saveAs As String = Path.Combine(NewFolder(), "sunset.flv")
        Dim done As New TaskCompletionSource(Of Object)
        Dim last() As Object = Nothing
        ' No Content-Length and "Connection: close": the body ends only when the server closes.
        Dim fileRequest As New HttpRequest.HttpFileRequest(answerOnce("HTTP/1.1 200 OK" & vbCrLf & "Connection: close", body, False),
                                                           Sub(ar) done.TrySetResult(ar.AsyncState), saveAs, "sunset")
        ' A failure also completes done, so the test fails on the comparison below instead of
        ' waiting 30 seconds.
        AddHandler fileRequest.onExceptionThrown, Sub(message, ex) done.TrySetResult(ex)
        AddHandler fileRequest.onFileTransferStatusUpdate,
            Sub(data, percent, perSecond, total, transferred, elapsed, remaining) last = {percent, total, transferred}
        fileRequest.httpRequest()
        Assert.Equal(Of Object)("sunset", Wait(done))
        Assert.Equal(body, File.ReadAllBytes(saveAs))
        ' With no length given, the total is the 40000 bytes counted as they arrive, and the last
        ' update reads 100 percent.
        Assert.Equal(New Object() {100S, 40000L, 40000L}, last)
    End Sub

    <Fact>
    Public Sub AConnectionResetRaisesTheErrorAndLetsGoOfTheFile()
        Dim saveAs As String = Path.Combine(NewFolder(), "sunset.flv")
        Dim failure As Exception = Nothing
        ' The head promises 40000 bytes, but only 10000 go out before the reset; no callback or
        ' data is given, since only the exception event is watched.
        Dim fileRequest As New HttpRequest.HttpFileRequest(answerOnce("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 40000",
                                                           VideoBytes("v1001SunsetHb", 10000), True), Nothing, saveAs, Nothing)
        AddHandler fileRequest.onExceptionThrown, Sub(message, ex) failure = ex
        fileRequest.httpRequest()
        ' failure is read as soon as httpRequest returns, with no wait, so the test expects the
        ' error to be raised before that call returns.
        Assert.NotNull(failure)
        ' The part received is in the file, and the file is closed.
        Using part As FileStream = File.Open(saveAs, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            Assert.Equal(10000L, part.Length)
        End Using
    End Sub

    <Fact>
    Public Sub AFailedFileRequestRaisesOnlyOnExceptionThrown()
        Dim saveAs As String = Path.Combine(NewFolder(), "missing.flv")
        Dim fileRequest As New HttpRequest.HttpFileRequest(WebRequest.Create("http://content.veoh.com/flv/vMissing.flv"), Nothing, saveAs, Nothing)
        Dim failure As Exception = Nothing
        Dim finished As Boolean
        AddHandler fileRequest.onExceptionThrown, Sub(message, ex) failure = ex
        AddHandler fileRequest.onFileTransferDone, Sub(data, cancelled) finished = True
        fileRequest.httpRequest()
        ' The service answers an unknown video with 404, and the exception's message carries that
        ' status.
        Assert.Contains("404", failure.Message)
        Assert.False(finished)
        ' No file is created for a request that failed, and onFileTransferDone is not raised.
        Assert.False(File.Exists(saveAs))
    End Sub

    <Fact>
    Public Sub TimesAreHoursMinutesAndSecondsWithinADay()
        ' A request of Nothing and an empty path are enough, as only the private time methods are
        ' called.
        Dim fileRequest As New HttpRequest.HttpFileRequest(Nothing, Nothing, "", Nothing)
        Dim time = Function(name As String, args() As Object) GetType(HttpRequest.HttpFileRequest) _
            .GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fileRequest, args)
        ' 3725 seconds are 1 hour, 2 minutes and 5 seconds; 90000 seconds, 25 hours, show as
        ' 01:00:00, the hour left over once a whole day of 86400 seconds is taken away.
        Assert.Equal("00:00:40", time("timeElapsed", {40L}))
        Assert.Equal("00:01:30", time("timeElapsed", {90L}))
        Assert.Equal("01:02:05", time("timeElapsed", {3725L}))
        Assert.Equal("01:00:00", time("timeElapsed", {90000L}))
        ' 8,999 bytes left at 99 bytes per second: 8999 / (99 + 1), about 90 seconds.
        Assert.Equal("00:01:30", time("timeRemaining", {99L, 9000L, 1L}))
    End Sub
End Class
