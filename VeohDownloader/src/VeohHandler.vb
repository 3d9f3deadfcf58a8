''' <summary>
''' Looks a video up by its permalink through the Veoh API and raises FoundByPermalinkId with
''' what DownloadHandler needs. Failures, including a "fail" reply, reach ExceptionThrown.
''' </summary>
Public Class VeohHandler
    ' A placeholder; the service only asks that the key is not empty.
    Private Const API_KEY As String = "veoh-downloader"

    Public Event ExceptionThrown(ByVal message As String, ByVal innerException As Exception)
    Public Event StatusUpdated(ByVal status As String)
    Public Event FoundByPermalinkId(ByVal veohVideo As VeohVideo)

    Public Sub FindByPermalinkId(ByVal permalinkId As String)
        ' The API's events are shared, so they are only handled while this lookup runs.
        AddHandler VeohAPI.veoh.video.onStatusUpdate, AddressOf Me.onStatusUpdate
        AddHandler VeohAPI.veoh.video.onExceptionThrown, AddressOf Me.onExceptionThrown

        Dim video As New VeohAPI.veoh.video(API_KEY)
        video.permalink = permalinkId
        video.BeginFindByPermalink(AddressOf Me.EndFindByPermalinkId)
    End Sub

    ''' <summary>
    ''' AsyncState carries the reply text: rsp stat="ok" with videoList/video, or stat="fail" with
    ''' errorList/error.
    ''' </summary>
    Private Sub EndFindByPermalinkId(ByVal ar As IAsyncResult)
        removeHandlers()
        Try
            Dim xml As New XmlDocument()
            xml.LoadXml(ar.AsyncState)
            If xml.DocumentElement.GetAttribute("stat") <> "ok" Then
                Throw New Exception(xml.SelectSingleNode("/rsp/errorList/error/@errorMessage").Value)
            End If

            Dim video As XmlElement = xml.SelectSingleNode("/rsp/videoList/video")
            Dim veohVideo As New VeohVideo
            veohVideo.DownloadUrl = video.GetAttribute("downloadUrl")
            veohVideo.FileName = Helper.removeInvalidFileNameChars(video.GetAttribute("title")) & video.GetAttribute("extension")
            RaiseEvent FoundByPermalinkId(veohVideo)
        Catch ex As Exception
            RaiseEvent ExceptionThrown("", ex)
        End Try
    End Sub

    Private Sub removeHandlers()
        RemoveHandler VeohAPI.veoh.video.onStatusUpdate, AddressOf Me.onStatusUpdate
        RemoveHandler VeohAPI.veoh.video.onExceptionThrown, AddressOf Me.onExceptionThrown
    End Sub

    Private Sub onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
        removeHandlers()
        RaiseEvent ExceptionThrown(message, innerException)
    End Sub

    Private Sub onStatusUpdate(ByVal status As String)
        RaiseEvent StatusUpdated(status)
    End Sub
End Class
