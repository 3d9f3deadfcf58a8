Partial Public Class DownloadHandler
    ''' <summary>
    ''' Runs the current file request on a thread pool thread; EndHttpWorker ends it.
    ''' </summary>
    Private Sub BeginHttpWorker()
        httpWorker = New workerDelegate(AddressOf httpFileRequest.httpRequest)
        httpWorker.BeginInvoke(AddressOf Me.EndHttpWorker, Nothing)
    End Sub
End Class
