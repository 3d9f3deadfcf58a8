' The veoh classes keep their request state and events in shared fields: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in for the Veoh web service once, in this process on a free port, and sends
''' every request through it, as the program's http_proxy does.
''' </summary>
Friend Module StandIn
    Public Const BytesPerSecond As Integer = 131072
    Public Proxy As WebProxy
    Private service As VeohService.VeohService

    Public Sub Start()
        If service IsNot Nothing Then Return
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        service = New VeohService.VeohService(port, BytesPerSecond)
        service.Start()
        Proxy = New WebProxy("http://127.0.0.1:" & port)
        WebRequest.DefaultWebProxy = Proxy
    End Sub

    ''' <summary>
    ''' The stand-in's body of a video: its permalinkId's text repeated up to its size.
    ''' </summary>
    Public Function VideoBytes(ByVal permalinkId As String, ByVal size As Integer) As Byte()
        Return Enumerable.Range(0, size).Select(Function(i) CByte(AscW(permalinkId(i Mod permalinkId.Length)))).ToArray()
    End Function

    ''' <summary>
    ''' Lets a call's worker end, and any event that it still raises arrive, before a test goes on.
    ''' </summary>
    Public Sub LetTheApiWorkerEnd()
        Thread.Sleep(250)
    End Sub

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    Public Function Wait(Of T)(ByVal result As TaskCompletionSource(Of T)) As T
        Assert.True(result.Task.Wait(30000), "nothing came back in 30 seconds")
        Return result.Task.Result
    End Function
End Module
