' Sends a prepared HttpWebRequest synchronously and reads the whole response body into one string.
' It then passes that string to the supplied AsyncCallback by invoking a worker delegate
' asynchronously. Failures are reported through onExceptionThrown and cancellation through
' onStatusUpdate. CancelRequest can be set while the body is being read to stop reading at the
' next line.
Imports System.IO
Imports System.Net
Public Class VeohAPIHttpRequest
    Public Event onStatusUpdate(ByVal status As String)
    Public Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)

    Public Delegate Sub workerDelegate()
    Private apiRequest As HttpWebRequest
    Private asyncCallback As AsyncCallback
    Public httpWorker As workerDelegate
    ' The callback of the caller whose call made this request.
    Public callerCallback As AsyncCallback
    ''' <summary>
    ''' Checked before each line is read and again after the loop; it is only changed through
    ''' CancelRequest.
    ''' </summary>
    Private cCancellationPending As Boolean

    Public Property CancelRequest() As Boolean
        Get
            Return cCancellationPending
        End Get
        Set(ByVal value As Boolean)
            cCancellationPending = value
        End Set
    End Property

    Public Sub New(ByRef apiRequest As HttpWebRequest, ByRef asyncCallback As AsyncCallback)
        Me.apiRequest = apiRequest
        Me.asyncCallback = asyncCallback
    End Sub

    ''' <summary>
    ''' Blocks until the body is read; if the request or the read fails, it raises onExceptionThrown
    ''' with an empty message and returns without invoking the callback.
    ''' </summary>
    Public Sub httpRequest()
        httpWorker = AddressOf onHttpRequest

        Dim httpRespStream As StreamReader

        Dim httpResponse As HttpWebResponse

        Try
            httpResponse = apiRequest.GetResponse()
        Catch ex As Exception
            throwException("", ex)
            Exit Sub
        End Try

        Dim veohApiResult As String = ""

        Try
            httpRespStream = New StreamReader(httpResponse.GetResponseStream())

            ' ReadLine strips line terminators, so lines are joined with no separator: a body of
            ' "a\r\nb" yields "ab".
            Do While Not httpRespStream.EndOfStream
                If cCancellationPending Then
                    Exit Do
                End If

                veohApiResult &= httpRespStream.ReadLine
            Loop

            httpResponse.GetResponseStream.Close()
            httpResponse.GetResponseStream.Dispose()
            httpRespStream.Close()
            httpRespStream.Dispose()
        Catch ex As Exception
            httpResponse.Close()
            throwException("", ex)
            Exit Sub
        End Try

        ' A cancelled read still goes to the callback with whatever was read so far, which may be
        ' an empty string.
        If cCancellationPending Then
            updateStatus("API Call Cancelled.")
        End If

        ' veohApiResult is passed as the state object, so the callback gets it from
        ' IAsyncResult.AsyncState once the delegate finishes on a thread-pool thread.
        httpWorker.BeginInvoke(asyncCallback, veohApiResult)
    End Sub

    Private Sub onHttpRequest()

    End Sub

    Private Sub updateStatus(ByVal status As String)
        RaiseEvent onStatusUpdate(status)
    End Sub

    Private Sub throwException(ByVal message As String, ByVal innerException As Exception)
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub

End Class
