''' <summary>
''' Starts one call of the VeohAPI library and prints the reply text:
''' VeohSearch.exe video|search|user|collection|permalink query
''' </summary>
Module VeohSearch
    Private Const API_KEY As String = "veoh-search-example"
    ''' <summary>
    ''' Main blocks on this event until the reply or a failure sets it, so the process does not exit
    ''' before the asynchronous call finishes.
    ''' </summary>
    Private ReadOnly done As New ManualResetEvent(False)

    Sub Main(ByVal args() As String)
        ' These events are shared, so the handlers are attached to the types rather than to an
        ' instance, and failures from either class reach onExceptionThrown.
        AddHandler veoh.search.onExceptionThrown, AddressOf onExceptionThrown
        AddHandler veoh.video.onExceptionThrown, AddressOf onExceptionThrown

        Dim apiSearch As New veoh.search(API_KEY)
        ' Any argument count other than two selects "", which prints the usage line, so args(1) is
        ' read only when it exists.
        Select Case If(args.Length = 2, args(0), "")
            Case "video"
                apiSearch.userQuery = args(1)
                apiSearch.BeginVideo(AddressOf onReply)
            Case "search"
                apiSearch.query = args(1)
                apiSearch.BeginSearch(AddressOf onReply)
            Case "user"
                apiSearch.userQuery = args(1)
                apiSearch.BeginUser(AddressOf onReply)
            Case "collection"
                apiSearch.userQuery = args(1)
                apiSearch.BeginCollection(AddressOf onReply)
            Case "permalink"
                Dim apiVideo As New veoh.video(API_KEY)
                apiVideo.permalink = args(1)
                apiVideo.BeginFindByPermalink(AddressOf onReply)
            Case Else
                Console.WriteLine("VeohSearch.exe video|search|user|collection|permalink query")
                Return
        End Select
        done.WaitOne()
    End Sub

    ''' <summary>
    ''' AsyncState carries the reply text, which is printed as it arrives.
    ''' </summary>
    Private Sub onReply(ByVal ar As IAsyncResult)
        Console.WriteLine(ar.AsyncState)
        done.Set()
    End Sub

    ''' <summary>
    ''' Only the inner exception's message is printed; setting done lets Main return.
    ''' </summary>
    Private Sub onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
        Console.WriteLine(innerException.Message)
        done.Set()
    End Sub
End Module
