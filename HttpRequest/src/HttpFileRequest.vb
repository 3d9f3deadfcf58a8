Imports System.Net
Imports System.IO
Imports System.Threading

''' <summary>
''' Downloads one HttpWebRequest into a local file on the calling thread. It raises progress events
''' along the way, then hands asyncCallback the callback data as its state.
''' </summary>
Public Class HttpFileRequest
    Private theRequest As HttpWebRequest
    Private asyncCallback As AsyncCallback
    Private localFilePath As String
    Private cCallbackData As Object
    Private append As Boolean
    ''' <summary>
    ''' Wraps the empty onHttpRequest; it exists only so BeginInvoke can run asyncCallback on a
    ''' thread pool thread.
    ''' </summary>
    Public httpWorker As workerDelegate

    'define the http worker delegate
    Public Delegate Sub workerDelegate()

    'define the events
    Public Event onStatusUpdate(ByVal status As String)
    ''' <summary>
    ''' Raised only after both streams are closed. It is never raised when an exception ends the
    ''' transfer.
    ''' </summary>
    Public Event onFileTransferDone( _
        ByVal callbackData As Object, _
        ByVal cancelled As Boolean)
    ''' <summary>
    ''' Raised at most once per 4096 byte read, once a timing window of at least one second has
    ''' passed, plus one final update.
    ''' </summary>
    Public Event onFileTransferStatusUpdate( _
        ByVal callbackData As Object, _
        ByVal bytesPercent As Int16, _
        ByVal bytesPerSecond As Long, _
        ByVal bytesTotal As Long, _
        ByVal bytesTransferred As Long, _
        ByVal timeElapsed As String, _
        ByVal timeRemaining As String)
    ''' <summary>
    ''' The message is always empty here; the failure is in innerException.
    ''' </summary>
    Public Event onExceptionThrown(ByVal message As String, ByVal innerException As Exception)

    ''' <summary>
    ''' Checked once before each 4096 byte read, so cancelling takes effect after the current read
    ''' returns. Bytes already written stay in the file.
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

    Property CallbackData() As Object
        Get
            Return cCallbackData
        End Get
        Set(ByVal value As Object)
            cCallbackData = value
        End Set
    End Property

    ''' <summary>
    ''' callbackData is passed to every progress and done event and becomes the state of
    ''' asyncCallback. append True continues an existing file instead of replacing it.
    ''' </summary>
    Public Sub New(ByRef theRequest As HttpWebRequest, _
        ByRef asyncCallback As AsyncCallback, _
        ByVal localFilePath As String, _
        ByVal callbackData As Object, _
        Optional ByVal append As Boolean = False)
        'set the http request object
        Me.theRequest = theRequest
        'set the async callback delegate
        Me.asyncCallback = asyncCallback
        'set the file path
        Me.localFilePath = localFilePath
        'set the callback data
        Me.cCallbackData = callbackData
        'set the connection type
        Me.append = append
    End Sub

    ''' <summary>
    ''' On failure only onExceptionThrown is raised. Neither onFileTransferDone nor asyncCallback
    ''' runs.
    ''' </summary>
    Public Sub httpRequest()
        'set the page worker
        Me.httpWorker = New workerDelegate(AddressOf Me.onHttpRequest)

        'make the request
        Dim theResponse As HttpWebResponse
        Try
            'get the response
            theResponse = theRequest.GetResponse
        Catch ex As Exception
            'throw exception
            Me.throwException("", ex)
            ' No file is opened yet, so a failed request leaves the local file untouched.
            Return
        End Try

        'create the file stream
        Dim theFileStream As FileStream = Nothing
        Try
            'create the byte counters
            Dim numberOfBytesTransferred, byteTransferRate As Long
            ' fileAppend holds the bytes already on disk before this request and stays 0 when a
            ' new file is created.
            Dim fileLength, fileAppend As Long

            'check for append type
            If append = False Then
                ' FileMode.Create truncates any existing file at this path.
                theFileStream = New FileStream(Me.localFilePath, FileMode.Create)
            Else
                theFileStream = New FileStream(Me.localFilePath, FileMode.Append)

                'start the number of bytes already
                'transferred at the length of the file
                ' - this prevents the percent from
                'starting at zero every time the
                'situation occurs
                numberOfBytesTransferred = theFileStream.Length

                'set the append bytes
                fileAppend = theFileStream.Length
            End If

            'setup the buffer to read in bytes
            Dim bytesReceived As Integer
            Dim dataBuffer As Byte()
            'create the stopwatch object
            Dim transferRateTimer As New Stopwatch
            'create the time elapsed tracker
            Dim totalTimeElapsed As Long
            'create the last file append seperate of the total file length
            Dim lastFileAppend As Long
            ' The ratio is scaled to 99 so updates inside the loop stay below 100; only the final
            ' update reports 100. Example: 2048 of 4096 bytes gives 49.5, stored as 50.
            Dim percent As Short 'percent bytes transferred out of total

            'transfer the file
            While True
                'check for user canceling request
                If cCancellationPending = True Then Exit While

                'start the timer 
                If transferRateTimer.IsRunning = False Then _
                    transferRateTimer.Start()

                'create new buffer
                ReDim dataBuffer(4095)

                'get the total number of bytes read
                bytesReceived = theResponse.GetResponseStream.Read(dataBuffer, 0, 4096)

                'check the total number of bytes read
                If bytesReceived = 0 Then
                    'end of the stream, stop the timer
                    If transferRateTimer.IsRunning = False Then Exit While
                    transferRateTimer.Stop()
                    'exit the loop, everything's been read
                    Exit While
                Else
                    'write the buffer to the file stream
                    theFileStream.Write(dataBuffer, 0, bytesReceived)
                    'get the total number of bytes transferred
                    numberOfBytesTransferred += bytesReceived
                    'get the total number of bytes since the
                    'last update
                    lastFileAppend += bytesReceived
                End If

                'handle transfer from 0 or append
                If append = False Then
                    'get the length of the http message
                    fileLength = theResponse.ContentLength
                Else
                    'add length of message to the
                    'appended file length
                    fileLength = fileAppend + _
                        theResponse.ContentLength
                End If
                ' A response without a Content-Length reports -1, so the total is never taken as
                ' less than what has arrived.
                If fileLength < numberOfBytesTransferred Then fileLength = numberOfBytesTransferred

                'calculate the percent completed
                percent = numberOfBytesTransferred / _
                    fileLength * 99

                'check that one second has elapsed
                'before updating the byte rate
                If transferRateTimer.ElapsedMilliseconds / 1000 >= 1 Then
                    'update the total time elapsed
                    totalTimeElapsed += transferRateTimer.ElapsedMilliseconds / 1000
                    'get the number of bytes transferred in one second
                    byteTransferRate = lastFileAppend
                    'reset the last file append
                    lastFileAppend = 0
                    'stop and reset the stopwatch
                    transferRateTimer.Stop()
                    ' Restarting the window makes byteTransferRate the bytes read in the last
                    ' window. Whole seconds are added to the elapsed total, so a 1.4 second window
                    ' adds 1.
                    transferRateTimer.Reset()
                    'send the status updates
                    RaiseEvent onFileTransferStatusUpdate( _
                        cCallbackData, _
                        percent, _
                        byteTransferRate, _
                        fileLength, _
                        numberOfBytesTransferred, _
                        Me.timeElapsed(totalTimeElapsed), _
                        Me.timeRemaining(byteTransferRate, fileLength, numberOfBytesTransferred))
                End If
            End While

            'do last percent update
            If cCancellationPending = False Then
                ' Sent even if no one second window completed, with transferred set to the total
                ' and no time remaining.
                RaiseEvent onFileTransferStatusUpdate( _
                    cCallbackData, _
                    100, _
                    byteTransferRate, _
                    fileLength, _
                    fileLength, _
                    Me.timeElapsed(totalTimeElapsed), _
                    "00:00:00")
            End If

            'close the response stream
            theResponse.GetResponseStream.Close()
            theResponse.GetResponseStream.Dispose()
            'close the file stream
            theFileStream.Close()
            theFileStream.Dispose()
        Catch ex As Exception
            ' Both streams are closed first, keeping the bytes written so far.
            If theFileStream IsNot Nothing Then theFileStream.Close()
            theResponse.Close()
            'throw exception 
            Me.throwException("", ex)
            ' Leaves without raising onFileTransferDone or starting the callback.
            Return
        End Try

        'fire status update event
        If cCancellationPending = True Then
            ' The status text is raised before the done event, and the cancelled flag there
            ' mirrors CancelRequest.
            RaiseEvent onStatusUpdate("Http File Request Cancelled.")
            RaiseEvent onFileTransferDone(cCallbackData, True)
        Else
            RaiseEvent onStatusUpdate("Http File Request Completed.")
            RaiseEvent onFileTransferDone(cCallbackData, False)
        End If

        'send callback
        Me.httpWorker.BeginInvoke(Me.asyncCallback, Me.cCallbackData)
    End Sub

    ''' <summary>
    ''' Empty on purpose; the work is done before BeginInvoke, which only delivers asyncCallback.
    ''' </summary>
    Private Sub onHttpRequest()
    End Sub

    Private Sub throwException(ByVal message As String, ByVal innerException As Exception)
        'raise exception event
        RaiseEvent onExceptionThrown(message, innerException)
    End Sub

    ''' <summary>
    ''' Turns whole seconds into an hh:mm:ss string.
    ''' </summary>
    Private Function timeElapsed(ByVal totalElapsedSeconds As Long) As String
        'get hms seconds since
        Dim elapsedSeconds, elapsedMinutes, elapsedHours As Integer
        'protect against overflow on the calculations
        Try
            'get the total elapsed seconds
            elapsedSeconds = CInt(totalElapsedSeconds)
            'get the total elapsed minutes
            elapsedMinutes = elapsedSeconds \ 60
            'get the total elapsed hours
            elapsedHours = elapsedMinutes \ 60
            'calculate hours - only use hours under 24 hours
            elapsedHours = elapsedHours Mod 24
            'calculate minutes - only use minutes less than 60 minutes
            elapsedMinutes = elapsedMinutes Mod 60
            'calculate seconds - only use seconds less than 60 seconds
            elapsedSeconds = elapsedSeconds Mod 60
            'return hms, 24hr elapsed time
            Return Format(elapsedHours, "00") & ":" & _
                Format(elapsedMinutes, "00") & ":" & _
                Format(elapsedSeconds, "00")
        Catch ex As ArithmeticException
            'do not update time elapsed - leave function
            Return "00:00:00"
        End Try
    End Function

    ''' <summary>
    ''' Estimates hh:mm:ss from the bytes left and the last measured rate. Example: 10000 bytes left
    ''' at 999 bytes per second gives 10000 / 1000 = 10 seconds.
    ''' </summary>
    Private Function timeRemaining( _
        ByVal bytesPerSecond As Long, _
        ByVal bytesTotal As Long, _
        ByVal bytesTransferred As Long) As String
        'get hms seconds remaining
        Dim secondsRemaining, minutesRemaining, hoursRemaining As Integer
        'protect against overflow on the calculations
        Try
            'set seconds remaining
            secondsRemaining = CInt((bytesTotal - bytesTransferred) / _
                (bytesPerSecond + 1))
            ' A rate of zero is handled by the +1 in the divisor, and values too large for CInt
            ' fall to the ArithmeticException catch.
            'set minutes remaining
            minutesRemaining = secondsRemaining \ 60
            'set hours remaining
            hoursRemaining = minutesRemaining \ 60
            'calculate hours - only use hours under 24 hours
            hoursRemaining = hoursRemaining Mod 24
            'calculate minutes - only use minutes less than 60 minutes
            minutesRemaining = minutesRemaining Mod 60
            'calculate seconds - only use seconds less than 60 seconds
            secondsRemaining = secondsRemaining Mod 60
            'return hms, 24hr remaining time
            Return Format(hoursRemaining, "00") & ":" & _
                Format(minutesRemaining, "00") & ":" & _
                Format(secondsRemaining, "00")
        Catch ex As ArithmeticException
            'do not update the time remaining - leave function
            Return "00:00:00"
        End Try
    End Function
End Class
