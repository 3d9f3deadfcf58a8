Partial Public Class AutoUpdate
    ''' <summary>
    ''' Runs the release list request on a thread pool thread; EndHttpWorker ends it.
    ''' </summary>
    Private Sub BeginHttpWorker()
        httpWorker = New workerDelegate(AddressOf httpHtmlRequest.httpRequest)
        httpWorker.BeginInvoke(AddressOf Me.EndHttpWorker, Nothing)
    End Sub
End Class
