' Checks a remote release list for a newer version of the program and offers to open its download
' link. BeginAutoUpdateCheck builds a GET request for the unescaped requestXml address, wraps it
' in an HttpHtmlRequest whose completion callback is EndAutoUpdateCheck, and starts it through
' BeginHttpWorker. Success and failure both end in textResponse, which either parses the reply or
' reports it unavailable. In both cases it reports status through autoUpdateStatus and returns to
' "Ready" after a two-second pause.
Imports System.Net
Imports System.Xml

Partial Public Class AutoUpdate
    ''' <summary>
    ''' Version of the running program, compared against the first release in the downloaded list.
    ''' </summary>
    Private version As String
    ''' <summary>
    ''' Address of the release list, stored escaped and passed through Uri.UnescapeDataString before
    ''' the request is made.
    ''' </summary>
    Private requestXml As String

    ''' <summary>
    ''' Request in flight; EndAutoUpdateCheck clears it once the response arrives.
    ''' </summary>
    Dim httpHtmlRequest As HttpRequest.HttpHtmlRequest

    Public Delegate Sub workerDelegate()
    Public httpWorker As workerDelegate

    Public Delegate Sub autoUpdateStatusEventHandler(ByVal status As String)
    Public Event autoUpdateStatus As autoUpdateStatusEventHandler

    Sub New(ByVal version As String, ByVal requestXml As String)
        Me.version = version
        Me.requestXml = requestXml
    End Sub

#Region " Veoh API "

    Public Sub BeginAutoUpdateCheck()
        Dim hrq As HttpWebRequest = WebRequest.Create(Uri.UnescapeDataString(requestXml))
        hrq.Method = "GET"
        hrq.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.0)"
        hrq.Accept = "*/*"

        httpHtmlRequest = New HttpRequest.HttpHtmlRequest(hrq, AddressOf Me.EndAutoUpdateCheck, False, False)
        AddHandler httpHtmlRequest.onExceptionThrown, AddressOf Me.onExceptionThrown
        AddHandler httpHtmlRequest.onStatusUpdate, AddressOf Me.onStatusUpdate

        RaiseEvent autoUpdateStatus("Checking for updates...")
        BeginHttpWorker()
    End Sub

    Private Sub EndAutoUpdateCheck(ByVal ar As IAsyncResult)
        Try
            httpHtmlRequest = Nothing

            ' AsyncState carries the response text. An error while handling it, such as a list that
            ' is not the expected XML, takes the "unavailable" path as well.
            Me.textResponse(ar.AsyncState)
        Catch ex As Exception
            Me.textResponse(Nothing)
        End Try
    End Sub

    Private Sub EndHttpWorker(ByVal ar As IAsyncResult)
        Try
            httpWorker.EndInvoke(ar)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any failure reported by the request is handled like a missing response, so the user sees the
    ''' unavailable message; the message and exception themselves are not shown.
    ''' </summary>
    Private Sub onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
        textResponse(Nothing)
    End Sub

    ''' <summary>
    ''' Intermediate status from the request is not forwarded, so listeners only see the messages
    ''' raised in this class.
    ''' </summary>
    Private Sub onStatusUpdate(ByVal status As String)
    End Sub

    Private Sub textResponse(ByVal textResponse As String)
        If textResponse Is Nothing Then
            RaiseEvent autoUpdateStatus("Update resource unavailable.")
            ' Sleep blocks whichever thread runs this for two seconds, so the message stays
            ' visible before "Ready" replaces it.
            System.Threading.Thread.Sleep(2000)
            RaiseEvent autoUpdateStatus("Ready")
        Else
            Dim xml As New XmlDocument()
            xml.LoadXml(textResponse)
            ' ChildNodes(1) is the document's second top-level node, for example the root element
            ' after an XML declaration. Only the first child of that node is read, as the latest
            ' release.
            Dim releases As XmlNodeList = xml.ChildNodes(1).ChildNodes

            Dim latestVer As String = releases(0).Attributes.GetNamedItem("version").Value
            Dim downloadUrl As String = releases(0).Attributes.GetNamedItem("url").Value

            ' Versions compare part by part as numbers, so "1.10" is newer than "1.9". Each gets a
            ' last part of 0, so a lone number such as "050" is a version too.
            If New Version(latestVer & ".0") > New Version(Me.version & ".0") Then
                Dim response As MsgBoxResult = MsgBox("A new version of Veoh Downloader is avaliable. Would you like to download it?", MsgBoxStyle.YesNo, "New Version Avaliable")
                If response = MsgBoxResult.Yes Then
                    Dim downloadUri As Uri = Nothing
                    ' Only an absolute http or https address is opened with Process.Start; any
                    ' other value is ignored without a message.
                    If Uri.TryCreate(downloadUrl, UriKind.Absolute, downloadUri) AndAlso _
                        (downloadUri.Scheme = Uri.UriSchemeHttp OrElse downloadUri.Scheme = Uri.UriSchemeHttps) Then
                        Process.Start(downloadUri.AbsoluteUri)
                    End If
                End If
            Else
                RaiseEvent autoUpdateStatus("No new updates.")
            End If

            System.Threading.Thread.Sleep(2000)
            RaiseEvent autoUpdateStatus("Ready")
        End If
    End Sub

#End Region
End Class
