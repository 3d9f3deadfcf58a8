' Downloads one file over HTTP to a local path, resuming a partial file when the user chooses.
' StartDownload asks fileExists for a resume offset and urlExists for the remote size.
' BeginHttpFileRequest then builds the GET request, adds a byte range when resuming, and hands it
' to an HttpFileRequest that receives the save path. Events from that request are re-raised as
' this class's own events, with raw transfer numbers turned into a DownloadStatus of display
' strings. A non-null httpFileRequest marks a download in progress: StartDownload does nothing
' until EndHttpFileRequest clears it.
Imports System.Net
Imports System.IO


Partial Public Class DownloadHandler
    Private httpFileRequest As HttpRequest.HttpFileRequest


    Private Delegate Sub httpFileRequestDelegate(ByVal nullResponse As Object)
    Private Delegate Sub workerDelegate()

    Private httpWorker As workerDelegate

    Public Event ExceptionThrown(ByVal message As String, ByVal innerException As Exception)
    Public Event StatusUpdated(ByVal status As String)
    Public Event FileTransferStatusUpdated(ByVal status As DownloadStatus)
    Public Event FileTransferDone(ByVal cancelled As Boolean)

#Region " File Management Functions "

    ''' <summary>
    ''' Returns the resume offset: 0 when the file is missing or will be overwritten, otherwise its
    ''' length, e.g. 1000 for a 1,000-byte file.
    ''' </summary>
    Private Function fileExists(ByVal filePath As String) As Long
        Dim fi As New IO.FileInfo(filePath)
        Dim bytesOffset As Long = 0

        If fi.Exists Then
            Dim response As MsgBoxResult = MsgBox("Overwrite existing file?" & vbCrLf & vbCrLf & "If no, will try to resume.", MsgBoxStyle.YesNo)
            If response = MsgBoxResult.No Then bytesOffset = fi.Length
        End If

        Return bytesOffset
    End Function

    ''' <summary>
    ''' Returns the remote size from the Content-Length header of a HEAD response. Any error, such
    ''' as an HTTP error status or a network failure, yields 0, and a size of 0 later prevents a
    ''' ranged request.
    ''' </summary>
    Private Function urlExists(ByVal url As String) As Long
        Dim hrq As HttpWebRequest
        Dim hrp As HttpWebResponse

        Try
            hrq = HttpWebRequest.Create(url)
            hrq.Method = "HEAD"
            hrp = hrq.GetResponse()
        Catch ex As Exception
            If Not ex.Message.Contains("(400) Bad Request") And Not ex.Message.Contains("(403) Forbidden") Then
            End If

            Return 0
        End Try

        hrp.Close()
        Return hrp.Headers.Item("Content-Length")
    End Function

#End Region

#Region "Http File Request Functions"

    Private Sub BeginHttpFileRequest(ByVal url As String, ByVal saveAs As String, ByVal bytesOffset As Long, ByVal length As Long)
        Dim range As Boolean

        Dim hrq As HttpWebRequest = Nothing
        hrq = HttpWebRequest.Create(url)
        hrq.UserAgent = "veoh-1.2.2 service (NT 5.1; IE 8.0.6001.18702; en-US Windows)"
        hrq.Method = "GET"
        hrq.Accept = "*/*"
        hrq.Headers.Add(HttpRequestHeader.Pragma, "no-cache")
        hrq.Headers.Add(HttpRequestHeader.CacheControl, "no-cache")

        ' Resumes only when the local file is smaller than the remote size. An offset of 1000 with
        ' a length of 5000 asks for bytes 1000 to 5000. An offset of 0, an offset at or past the
        ' remote size, or a remote size of 0 downloads from the start.
        If bytesOffset > 0 And bytesOffset < length Then
            ' The Long overload takes offsets beyond 2 GB.
            hrq.AddRange(bytesOffset, length)
            range = True
        End If

        httpFileRequest = New HttpRequest.HttpFileRequest(hrq, _
            AddressOf Me.EndHttpFileRequest, saveAs, Nothing, range)

        AddHandler httpFileRequest.onExceptionThrown, AddressOf Me.onExceptionThrown
        AddHandler httpFileRequest.onStatusUpdate, AddressOf Me.onStatusUpdate
        AddHandler httpFileRequest.onFileTransferStatusUpdate, AddressOf Me.onFileTransferStatusUpdate
        AddHandler httpFileRequest.onFileTransferDone, AddressOf Me.onFileTransferDone

        BeginHttpWorker()
        RaiseEvent StatusUpdated("Downloading...")
    End Sub

    Private Sub EndHttpFileRequest(ByVal ar As IAsyncResult)
        Try
            ' Clearing the field lets the next StartDownload begin a new request.
            httpFileRequest = Nothing
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "HTTP Worker"
    Private Sub EndHttpWorker(ByVal ar As IAsyncResult)
        Try
            httpWorker.EndInvoke(ar)

            httpWorker = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Private Sub onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
        RaiseEvent ExceptionThrown(message, innerException)
    End Sub

    Private Sub onStatusUpdate(ByVal status As String)
        RaiseEvent StatusUpdated(status)
    End Sub

    ''' <summary>
    ''' Converts the raw counters to display text. For example, bytesPercent 42 becomes "42%", and
    ''' bytesPerSecond 2048 becomes "2.00 KB/Sec" through Helper.formatSpeed.
    ''' </summary>
    Private Sub onFileTransferStatusUpdate(ByVal callbackData As Object, ByVal bytesPercent As Short, ByVal bytesPerSecond As Long, ByVal bytesTotal As Long, ByVal bytesTransferred As Long, ByVal timeElapsed As String, ByVal timeRemaining As String)
        Dim status As New DownloadStatus
        status.Size = Helper.formatSize(bytesTotal)
        status.Completed = Helper.formatSize(bytesTransferred)
        status.Percent = bytesPercent & "%"
        status.Elapsed = timeElapsed
        status.Remaining = timeRemaining
        status.Speed = Helper.formatSpeed(bytesPerSecond)
        RaiseEvent FileTransferStatusUpdated(status)
    End Sub

    ''' <summary>
    ''' Reports "Done" or "Cancelled" on StatusUpdated before raising FileTransferDone, so listeners
    ''' of both see the status first.
    ''' </summary>
    Private Sub onFileTransferDone(ByVal callbackData As Object, ByVal cancelled As Boolean)
        If cancelled = False Then
            RaiseEvent StatusUpdated("Done")
        Else
            RaiseEvent StatusUpdated("Cancelled")
        End If

        RaiseEvent FileTransferDone(cancelled)
    End Sub
#End Region

#Region "Functions"
    Public Sub StartDownload(ByVal url As String, ByVal saveAs As String)
        If httpFileRequest Is Nothing Then
            BeginHttpFileRequest(url, saveAs, Me.fileExists(saveAs), Me.urlExists(url))
        End If
    End Sub

    Public Sub StopDownload()
        If httpFileRequest IsNot Nothing Then
            ' Only sets a flag on the running request and does not wait for the transfer to stop.
            ' When no download is running, it does nothing.
            httpFileRequest.CancelRequest = True
        End If
    End Sub
#End Region
End Class
