Partial Public Class veoh
    ''' <summary>
    ''' Runs the current request on a thread pool thread; EndHttpWorker ends it through the worker
    ''' it is given, which a later call does not replace.
    ''' </summary>
    Private Shared Sub BeginHttpWorker()
        veoh.httpWorker = New workerDelegate(AddressOf veoh.httpRequest.httpRequest)
        veoh.httpWorker.BeginInvoke(AddressOf EndHttpWorker, veoh.httpWorker)
    End Sub
End Class
