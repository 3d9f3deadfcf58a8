' A stand-in for the Veoh web service, which is gone: the REST API at
' http://www.veoh.com/rest/v2/execute.xml, the video files that it points to, and the update site's
' release list. The program reaches it as its HTTP proxy (http_proxy), so it answers each request by
' the host and path of the request's whole address: the API from catalog.xml, the video files with
' generated bodies, and any other address from the files under www/<host>/<path>.
Public Class VeohService
    Private ReadOnly listener As New HttpListener
    Private ReadOnly folder As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly catalog As New XmlDocument
    Private ReadOnly bytesPerSecond As Integer

    Public Sub New(ByVal port As Integer, ByVal bytesPerSecond As Integer)
        Me.bytesPerSecond = bytesPerSecond
        catalog.Load(Path.Combine(folder, "catalog.xml"))
        ' Mono's HttpListener matches a request for another host only against a wildcard prefix,
        ' and it binds such a prefix to every address of the machine.
        listener.Prefixes.Add("http://*:" & port & "/")
    End Sub

    Public Sub Start()
        listener.Start()
        listener.BeginGetContext(AddressOf onContext, Nothing)
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub onContext(ByVal ar As IAsyncResult)
        Dim context As HttpListenerContext
        Try
            context = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf onContext, Nothing)
        Catch ex As Exception
            ' Stop closed the listener.
            Return
        End Try
        Try
            ' A body, sent with a method other than GET, is read and ignored.
            context.Request.InputStream.CopyTo(Stream.Null)
            Dim url As Uri = context.Request.Url
            Dim wwwFile As String = Path.Combine(folder, "www", url.Host) & url.AbsolutePath
            If url.Host = "www.veoh.com" And url.AbsolutePath = "/rest/v2/execute.xml" Then
                send(context.Response, Encoding.UTF8.GetBytes(apiReply(context.Request.QueryString)))
            ElseIf url.Host = "content.veoh.com" And url.AbsolutePath.StartsWith("/flv/") Then
                sendVideo(context, Path.GetFileNameWithoutExtension(url.AbsolutePath))
            ElseIf File.Exists(wwwFile) Then
                send(context.Response, File.ReadAllBytes(wwwFile))
            Else
                context.Response.StatusCode = 404
            End If
            context.Response.Close()
        Catch ex As Exception
            ' The client went away in the middle of the reply.
            context.Response.Abort()
        End Try
    End Sub

    Private Shared Sub send(ByVal response As HttpListenerResponse, ByVal body() As Byte)
        ' The API's replies and the release list are the only text served, both XML.
        response.ContentType = "text/xml"
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub

#Region " The API "

    Private Function apiReply(ByVal q As NameValueCollection) As String
        If String.IsNullOrEmpty(q("apiKey")) Then Return failReply(100, "Invalid API key")
        Select Case q("method")
            Case "veoh.video.findByPermalink"
                Dim found As List(Of XmlElement) = findAll("video", Function(v) v.GetAttribute("permalinkId") = q("permalink"))
                If found.Count = 0 Then Return failReply(300, "Video not found")
                Return listReply("video", found, q)
            Case "veoh.search.video"
                Return listReply("video", findAll("video", Function(v) hasWords(v, q("userQuery"), "title", "tags") _
                    And (q("tag") Is Nothing OrElse v.GetAttribute("tags").Split(" "c).Contains(q("tag"))) _
                    And isEqual(v, "permalinkId", q("permalink")) And isEqual(v, "username", q("publisherName"))), q)
            Case "veoh.search.search"
                Dim kind As String = If(q("type") = "user" Or q("type") = "collection", q("type"), "video")
                Return listReply(kind, findAll(kind, Function(i) hasWords(i, q("query"), If(kind = "user", "username", "title"), "tags")), q)
            Case "veoh.search.user"
                Return listReply("user", findAll("user", Function(u) hasWords(u, q("userQuery"), "username") _
                    And isEqual(u, "username", q("username")) And isEqual(u, "userId", q("userId")) _
                    And isEqual(u, "country", q("country"))), q)
            Case "veoh.search.collection"
                Return listReply("collection", findAll("collection", Function(c) hasWords(c, q("userQuery"), "title") _
                    And isEqual(c, "permalink", q("permalink")) And isEqual(c, "collectionId", q("collectionId"))), q)
        End Select
        Return failReply(200, "Unknown method")
    End Function

    Private Function findAll(ByVal kind As String, ByVal matches As Func(Of XmlElement, Boolean)) As List(Of XmlElement)
        Return catalog.DocumentElement.SelectNodes(kind).Cast(Of XmlElement)().Where(matches).ToList()
    End Function

    ''' <summary>
    ''' True when every word of the query stands, whatever its case, in one of the attributes; a
    ''' query left out matches all.
    ''' </summary>
    Private Shared Function hasWords(ByVal item As XmlElement, ByVal query As String, ByVal ParamArray attributes() As String) As Boolean
        If query Is Nothing Then Return True
        Dim text As String = String.Join(" ", attributes.Select(Function(a) item.GetAttribute(a))).ToLowerInvariant()
        Return query.ToLowerInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).All(Function(w) text.Contains(w))
    End Function

    Private Shared Function isEqual(ByVal item As XmlElement, ByVal attribute As String, ByVal value As String) As Boolean
        Return value Is Nothing OrElse item.GetAttribute(attribute) = value
    End Function

    Private Shared Function listReply(ByVal kind As String, ByVal found As List(Of XmlElement), ByVal q As NameValueCollection) As String
        Dim offset As Integer = 0, maxResults As Integer = 20
        Integer.TryParse(q("offset"), offset)
        If Not Integer.TryParse(q("maxResults"), maxResults) Then maxResults = 20
        Dim page As List(Of XmlElement) = found.Skip(offset).Take(maxResults).ToList()
        Dim reply As New StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?><rsp stat=""ok"">")
        reply.AppendFormat("<{0}List offset=""{1}"" items=""{2}"" numItems=""{3}"">", kind, offset, page.Count, found.Count)
        For Each item As XmlElement In page
            reply.Append(item.OuterXml)
        Next
        Return reply.Append("</" & kind & "List></rsp>").ToString()
    End Function

    Private Shared Function failReply(ByVal errorCode As Integer, ByVal errorMessage As String) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><rsp stat=""fail""><errorList><error errorCode=""" & _
            errorCode & """ errorMessage=""" & errorMessage & """/></errorList></rsp>"
    End Function

#End Region

#Region " The video files "

    ''' <summary>
    ''' A video's body is its size in bytes of its permalinkId's text, repeated, sent at
    ''' bytesPerSecond. "Range: bytes=A-" or "bytes=A-B" sends only that part.
    ''' </summary>
    Private Sub sendVideo(ByVal context As HttpListenerContext, ByVal permalinkId As String)
        Dim video As XmlElement = findAll("video", Function(v) v.GetAttribute("permalinkId") = permalinkId).FirstOrDefault()
        If video Is Nothing Then
            context.Response.StatusCode = 404
            Return
        End If
        Dim size As Long = CLng(video.GetAttribute("size"))
        Dim first As Long = 0, last As Long = size - 1
        Dim range As String = context.Request.Headers("Range")
        If range IsNot Nothing AndAlso range.StartsWith("bytes=") Then
            Dim bounds() As String = range.Substring(6).Split("-"c)
            first = CLng(bounds(0))
            If bounds(1) <> "" Then last = Math.Min(CLng(bounds(1)), size - 1)
            context.Response.StatusCode = 206
            context.Response.AddHeader("Content-Range", "bytes " & first & "-" & last & "/" & size)
        End If
        context.Response.ContentLength64 = last - first + 1
        If context.Request.HttpMethod = "HEAD" Then Return

        Dim pattern() As Byte = Encoding.ASCII.GetBytes(permalinkId)
        Dim buffer(4095) As Byte
        Dim timer As Stopwatch = Stopwatch.StartNew()
        Dim position As Long = first
        While position <= last
            Dim count As Integer = CInt(Math.Min(buffer.Length, last - position + 1))
            For i As Integer = 0 To count - 1
                buffer(i) = pattern(CInt((position + i) Mod pattern.Length))
            Next
            context.Response.OutputStream.Write(buffer, 0, count)
            position += count
            ' Waits until the bytes sent so far are due at bytesPerSecond.
            Dim wait As Long = (position - first) * 1000 \ bytesPerSecond - timer.ElapsedMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
        End While
    End Sub

#End Region
End Class

Module Program
    ''' <summary>
    ''' VeohService.exe [port [bytesPerSecond]]: 8901 and 262144 when left out.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8901)
        Dim service As New VeohService(port, If(args.Length > 1, CInt(args(1)), 262144))
        service.Start()
        Console.WriteLine("Veoh stand-in listening on port " & port & ". Ctrl+C stops it.")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
