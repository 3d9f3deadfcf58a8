''' <summary>
''' Runs the downloader's main pieces end to end against the VeohService that StandIn.Start launches
''' and routes every request to. Each test hooks a TaskCompletionSource to a handler event, such as
''' FoundByPermalinkId, FileTransferDone or ExceptionThrown, and blocks on it with Wait, so events
''' raised on worker threads become values to assert on. Expected file contents come from
''' VideoBytes, which rebuilds the body served for a permalink and size. Private members of Main,
''' DownloadHandler and AutoUpdate are reached by reflection, so constants and inner paths are
''' tested without the form.
''' </summary>
Public Class DownloaderTests
    Private Const BIKE_URL As String = "http://content.veoh.com/flv/v1003BikeTrail.flv"

    Public Sub New()
        ' StandIn.Start returns at once after its first call, so every test class can call it here
        ' and all of them share one service and proxy.
        StandIn.Start()
    End Sub

    Private Shared Function mainConstant(ByVal name As String) As String
        ' GetValue(Nothing) works only for a shared field, and the Object it returns is converted
        ' to String; a wrong name makes GetField return Nothing and this line throw
        ' NullReferenceException.
        Return GetType(Main).GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function

    <Fact>
    Public Sub DownloadsTheVideoFoundByItsPermalink()
        Dim found As New TaskCompletionSource(Of VeohVideo)
        Dim veohHandler As New VeohHandler()
        ' TrySetResult rather than SetResult, so a second raise of the event does not throw on the
        ' worker thread.
        AddHandler veohHandler.FoundByPermalinkId, Sub(v) found.TrySetResult(v)
        veohHandler.FindByPermalinkId("v1002BreadQa")
        Dim video As VeohVideo = Wait(found)
        Assert.Equal("Cooking How to bake bread Part 1.flv", video.FileName)

        Dim saveAs As String = Path.Combine(NewFolder(), video.FileName)
        Dim done As New TaskCompletionSource(Of Boolean)
        Dim handler As New DownloadHandler()
        ' The Boolean carried by FileTransferDone is the cancelled flag, so False means the
        ' transfer ran to its end.
        AddHandler handler.FileTransferDone, Sub(cancelled) done.TrySetResult(cancelled)
        handler.StartDownload(video.DownloadUrl, saveAs)
        Assert.False(Wait(done))
        ' Comparing whole arrays checks the length, 120000, and that every byte sits at its place
        ' in the repeated permalink text.
        Assert.Equal(VideoBytes("v1002BreadQa", 120000), File.ReadAllBytes(saveAs))
    End Sub

    <Fact>
    Public Sub AnUnknownPermalinkReachesExceptionThrownWithTheServicesMessage()
        Dim failed As New TaskCompletionSource(Of Exception)
        Dim veohHandler As New VeohHandler()
        AddHandler veohHandler.ExceptionThrown, Sub(message, ex) failed.TrySetResult(ex)
        veohHandler.FindByPermalinkId("vUnknown")
        Assert.Equal("Video not found", Wait(failed).Message)
        ' The failed call's worker may still be raising events; the pause keeps them from reaching
        ' the next test's handlers.
        LetTheApiWorkerEnd()
    End Sub

    <Fact>
    Public Sub StopEndsTheDownloadAndKeepsThePartWritten()
        Dim saveAs As String = Path.Combine(NewFolder(), "bike.flv")
        Dim done As New TaskCompletionSource(Of Boolean)
        Dim handler As New DownloadHandler()
        ' StopDownload runs inside the first status update, so the transfer ends after at least
        ' one update.
        AddHandler handler.FileTransferStatusUpdated, Sub(status) handler.StopDownload()
        AddHandler handler.FileTransferDone, Sub(cancelled) done.TrySetResult(cancelled)
        handler.StartDownload(BIKE_URL, saveAs)
        Assert.True(Wait(done))
        Dim part() As Byte = File.ReadAllBytes(saveAs)
        ' At least one byte was kept, and fewer than the full 3145728; at 131072 bytes per second
        ' the whole video would take 24 seconds.
        Assert.InRange(part.Length, 1, 3145727)
        ' The kept part must equal the video's first bytes, in order.
        Assert.Equal(VideoBytes("v1003BikeTrail", part.Length), part)
    End Sub

    <Fact>
    Public Sub ResumeAppendsOnlyTheMissingBytes()
        Dim video() As Byte = VideoBytes("v1005Juggle", 20000)
        Dim saveAs As String = Path.Combine(NewFolder(), "juggle.flv")
        ' The first 1000 bytes stand on disk as an earlier, unfinished download.
        File.WriteAllBytes(saveAs, video.Take(1000).ToArray())
        Dim done As New TaskCompletionSource(Of Boolean)
        Dim handler As New DownloadHandler()
        AddHandler handler.FileTransferDone, Sub(cancelled) done.TrySetResult(cancelled)
        ' StartDownload's path when "Overwrite existing file?" is answered No: the part's length.
        GetType(DownloadHandler).GetMethod("BeginHttpFileRequest", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(handler, New Object() {"http://content.veoh.com/flv/v1005Juggle.flv", saveAs, 1000L, 20000L})
        Assert.False(Wait(done))
        ' Only bytes 1000 to 19999 were appended; fetching the whole video again and appending it
        ' would leave 21000 bytes.
        Assert.Equal(video, File.ReadAllBytes(saveAs))
    End Sub

    ''' <summary>
    ''' Runs a real check against releaseList and gathers every status in order up to "Ready", the
    ''' last one sent; the queue is concurrent because statuses arrive on a worker thread.
    ''' </summary>
    Private Shared Function checkForUpdates(ByVal releaseList As String) As String()
        Dim statuses As New Concurrent.ConcurrentQueue(Of String)
        Dim ready As New TaskCompletionSource(Of Boolean)
        Dim autoUpdate As New AutoUpdate(mainConstant("VERSION"), releaseList)
        AddHandler autoUpdate.autoUpdateStatus, Sub(status)
                                                     statuses.Enqueue(status)
                                                     If status = "Ready" Then ready.TrySetResult(True)
                                                 End Sub
        autoUpdate.BeginAutoUpdateCheck()
        Wait(ready)
        Return statuses.ToArray()
    End Function

    <Fact>
    Public Sub UpdateCheckFindsNoNewerRelease()
        Assert.Equal({"Checking for updates...", "No new updates.", "Ready"}, checkForUpdates(mainConstant("UPDATE_URL")))
        ' Versions compare as numbers, part by part: 1.9 is older than 1.10.
        Dim statuses As New List(Of String)
        Dim autoUpdate As New AutoUpdate("1.10", "")
        AddHandler autoUpdate.autoUpdateStatus, Sub(status) statuses.Add(status)
        ' Calling the private textResponse directly runs it on this thread with the XML given, so
        ' a plain List suffices and no "Checking for updates..." status appears.
        GetType(AutoUpdate).GetMethod("textResponse", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(autoUpdate,
            {"<?xml version=""1.0""?><releases><release version=""1.9"" url=""http://homepage.example/""/></releases>"})
        Assert.Equal({"No new updates.", "Ready"}, statuses)
    End Sub

    <Fact>
    Public Sub UpdateCheckWithoutAReleaseListSaysItIsUnavailable()
        Assert.Equal({"Checking for updates...", "Update resource unavailable.", "Ready"},
                     checkForUpdates("http://homepage.example/veoh-downloader/missing.xml"))
    End Sub

    <Fact>
    Public Sub SizesAndSpeedsMoveToTheNextUnitOnlyAbove1024()
        ' Fixed to en-US so "," groups thousands and "." marks decimals, as the expected strings
        ' assume.
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        ' 1024 stays in Bytes while 1025 moves to KB as 1025 / 1024, shown as 1.00; likewise
        ' 1048576 stays 1,024.00 KB, 1572864 / 1048576 gives 1.50 MB, and 2147483648 stays in MB
        ' as 2,048.00.
        Assert.Equal("1,024.00 Bytes", Helper.formatSize(1024))
        Assert.Equal("1.00 KB", Helper.formatSize(1025))
        Assert.Equal("1,024.00 KB", Helper.formatSize(1048576))
        Assert.Equal("1.50 MB", Helper.formatSize(1572864))
        Assert.Equal("2,048.00 MB", Helper.formatSize(2147483648L))
        ' Speeds use the same steps with "/Sec" added: 1536 / 1024 = 1.50 KB, 2097152 / 1048576 =
        ' 2.00 MB.
        Assert.Equal("1,024.00 Bytes/Sec", Helper.formatSpeed(1024))
        Assert.Equal("1.50 KB/Sec", Helper.formatSpeed(1536))
        Assert.Equal("2.00 MB/Sec", Helper.formatSpeed(2097152))
    End Sub

    <Fact>
    Public Sub FileNamesLoseTheCharactersThatFileSystemsRefuse()
        ' The doubled quote is one " in VB; each of the nine characters \/:*?"<>| is dropped.
        Assert.Equal("ab.flv", Helper.removeInvalidFileNameChars("a\/:*?""<>|b.flv"))
    End Sub
End Class
