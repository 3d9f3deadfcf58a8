Imports System.Net
Imports System.IO

''' <summary>
''' Reads an HttpWebRequest response as text on the calling thread, then passes the text to
''' asyncCallback through BeginInvoke.
''' </summary>
Public Class HttpHtmlRequest
    Private theRequest As HttpWebRequest
    Private asyncCallback As AsyncCallback
    Private returnRequest, returnResponse As Boolean
    Public httpWorker As workerDelegate

    'define the http worker delegate
    Public Delegate Sub workerDelegate()

    'define the events
    Public Event onStatusUpdate(ByVal status As String)
    Public Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)

    ''' <summary>
    ''' Checked between lines only; a cancelled read still delivers the text gathered so far.
    ''' </summary>
    Private cCancellationPending As Boolean
    Property CancelRequest() As Boolean
        Get
            Return cCancellationPending
        End Get
        Set(ByVal value As Boolean)
            cCancellationPending = value
        End Set
    End Property

    ''' <summary>
    ''' The two flags choose whether the request and/or the response travel with the text in the
    ''' callback state.
    ''' </summary>
    Public Sub New(ByRef theRequest As HttpWebRequest, _
        ByRef asyncCallback As AsyncCallback, _
        Optional ByVal returnRequest As Boolean = False, _
        Optional ByVal returnResponse As Boolean = False)
        'set the http request
        Me.theRequest = theRequest
        'set the async callback
        Me.asyncCallback = asyncCallback
        'set the http return request value
        Me.returnRequest = returnRequest
        'set the http return response value
        Me.returnResponse = returnResponse
    End Sub

    ''' <summary>
    ''' ReadLine drops line breaks, so the text reaches the callback as one string without them.
    ''' </summary>
    Public Sub httpRequest()
        'set the page worker
        Me.httpWorker = New workerDelegate(AddressOf Me.onHttpRequest)

        'make the request
        Dim theResponse As HttpWebResponse

        'get http response
        Try
            'get the response
            theResponse = theRequest.GetResponse
        Catch ex As Exception
            'throw exception 
            Me.throwException("", ex)
            Return
        End Try

        'read the response stream
        Dim htmlString As String
        ' Starts empty so a cancel before the first line still passes a string.
        htmlString = ""
        Try
            'create the stream reader
            Dim theStreamReader As New StreamReader(theResponse.GetResponseStream)
            'read to the end of the stream
            While theStreamReader.EndOfStream = False
                'check for user canceling request
                If cCancellationPending = True Then Exit While
                'read the line - updates automatically
                htmlString &= theStreamReader.ReadLine
            End While
            'close the response stream, stream reader
            theResponse.GetResponseStream.Close()
            theResponse.GetResponseStream.Dispose()
            theStreamReader.Close()
            theStreamReader.Dispose()
        Catch ex As Exception
            ' Closing the response also closes the stream the reader reads.
            theResponse.Close()
            'throw exception 
            Me.throwException("", ex)
            ' On failure neither the status event nor asyncCallback runs.
            Return
        End Try

        'fire status update event
        If cCancellationPending = True Then
            ' A cancelled request still reaches the callback below.
            RaiseEvent onStatusUpdate("Http Html Request Cancelled.")
        Else
            RaiseEvent onStatusUpdate("Http Html Request Completed.")
        End If

        'create a callback value
        Dim callbackValue As Object = htmlString
        'create the object array - check for limited return types
        If returnRequest = True And returnResponse = False Then
            ' The state is the plain string when neither flag is set. Otherwise it is {text,
            ' request}, {text, response} or {text, request, response}.
            Dim objectReturn(1) As Object
            objectReturn(0) = htmlString
            objectReturn(1) = theRequest
            callbackValue = objectReturn
        ElseIf returnRequest = False And returnResponse = True Then
            Dim objectReturn(1) As Object
            objectReturn(0) = htmlString
            objectReturn(1) = theResponse
            callbackValue = objectReturn
        ElseIf returnRequest = True And returnResponse = True Then
            Dim objectReturn(2) As Object
            objectReturn(0) = htmlString
            objectReturn(1) = theRequest
            objectReturn(2) = theResponse
            callbackValue = objectReturn
        End If

        'send callback
        Me.httpWorker.BeginInvoke(Me.asyncCallback, callbackValue)
    End Sub

    ''' <summary>
    ''' Empty; it only gives BeginInvoke a target.
    ''' </summary>
    Private Sub onHttpRequest()
    End Sub

    Private Sub throwException(ByVal message As String, ByVal innerException As Exception)
        'raise exception event
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub
End Class
