Partial Public Class veoh
    ''' <summary>
    ''' Runs the current request on a thread pool thread; EndHttpWorker ends it.
    ''' </summary>
    Private Shared Sub BeginHttpWorker()
        veoh.httpWorker = New workerDelegate(AddressOf veoh.httpRequest.httpRequest)
        veoh.httpWorker.BeginInvoke(AddressOf EndHttpWorker, Nothing)
    End Sub
End Class
