' Takes a video page URL, pulls out the identifier after "watch/", and asks a VeohHandler to look
' it up. The found video's download URL and file name then go to a DownloadHandler, which saves
' the file into the chosen folder. Events from both handlers may arrive off the form thread, so
' each on* method passes its event through Invoke and a matching private delegate before any
' control is touched. Two things together track a run: the download button's caption, and whether
' handler is Nothing.
Imports System
Imports System.Threading
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Class Main

    Const VERSION As String = "050"
    Const UPDATE_URL As String = "http://homepage.example/veoh-downloader/veoh-downloader_autoupdate2.xml"
    Dim autoUpdate As AutoUpdate

    ''' <summary>
    ''' handler stays Nothing until permalinkIdFound creates it, and cmdDownload_Click relies on
    ''' that to tell a running lookup from a running download.
    ''' </summary>
    Dim veohHandler As VeohHandler
    Dim veohVideo As VeohVideo

    Dim handler As DownloadHandler
    ''' <summary>
    ''' These delegates match the handler event signatures, so Invoke can pass the same arguments on
    ''' to the UI-side methods.
    ''' </summary>
    Private Delegate Sub findByPermalinkId(ByVal veohVideo As VeohVideo)
    Private Delegate Sub exceptionThrown(ByVal message As String, ByVal innerException As Exception)
    Private Delegate Sub fileTransferStatusUpdate(ByVal status As DownloadStatus)
    Private Delegate Sub fileTransferDone(ByVal cancelled As Boolean)
    Private Delegate Sub statusUpdate(ByVal status As String)

    ''' <summary>
    ''' Only the inner exception's text reaches the status bar.
    ''' The lookup or download has ended, so the button reads "Download" again.
    ''' </summary>
    Private Sub throwException(ByVal message As String, ByVal innerException As Exception)
        statusStripUpdate(innerException.Message)
        cmdDownload.Text = "Download"
    End Sub

    Private Sub statusStripUpdate(ByVal status As String)
        tsdlstatus.Text = status
    End Sub

    Private Sub permalinkIdFound(ByVal veohVideo As VeohVideo)
        Me.veohVideo = veohVideo
        ' Creating handler here switches the run from lookup to download, so a Stop pressed from
        ' now on calls StopDownload.
        handler = New DownloadHandler()
        AddHandler handler.ExceptionThrown, AddressOf onExceptionThrown
        AddHandler handler.StatusUpdated, AddressOf onStatusUpdate
        AddHandler handler.FileTransferStatusUpdated, AddressOf onFileTransferStatusUpdate
        AddHandler handler.FileTransferDone, AddressOf onFileTransferDone
        ' The path joins folder and file name with a backslash: folder C:\Out and file a.flv give
        ' C:\Out\a.flv.
        handler.StartDownload(veohVideo.DownloadUrl, txtDestFolder.Text + "\" + veohVideo.FileName)
    End Sub

    Private Sub updateFileTransferStatus(ByVal status As DownloadStatus)
        Try
            ' If building this text throws, throwException gets an empty message and shows only
            ' ex.Message.
            statusStripUpdate("Downloading - [Size: " + status.Size + "-Done: " + status.Completed + "-Percent: " + status.Percent + "-Speed: " + status.Speed + "]")
        Catch ex As Exception
            throwException("", ex)
        End Try
    End Sub

    ''' <summary>
    ''' cancelled is not read, so finished and stopped runs both reset the caption, which lets the
    ''' next click start a new run.
    ''' </summary>
    Private Sub doneFileTransfer(ByVal cancelled As Boolean)
        Try
            statusStripUpdate("Ready")
            cmdDownload.Text = "Download"
        Catch ex As Exception

        End Try

    End Sub

    Public Sub cleanUp()


    End Sub

    Private Sub onExceptionThrown(ByVal message As String, ByVal innerException As Exception)
        ' Invoke waits until the form-thread method returns, so the handler's thread pauses for
        ' each UI update.
        Invoke(New exceptionThrown(AddressOf throwException), New Object() {message, innerException})
    End Sub

    Private Sub onStatusUpdate(ByVal status As String)
        Invoke(New statusUpdate(AddressOf statusStripUpdate), New Object() {status})
    End Sub

    Private Sub onFindByPermalinkId(ByVal veohVideo As VeohVideo)
        Invoke(New findByPermalinkId(AddressOf permalinkIdFound), New Object() {veohVideo})
    End Sub

    Private Sub onFileTransferStatusUpdate(ByVal status As DownloadStatus)
        Invoke(New fileTransferStatusUpdate(AddressOf updateFileTransferStatus), New Object() {status})
    End Sub

    Private Sub onFileTransferDone(ByVal cancelled As Boolean)
        Invoke(New fileTransferDone(AddressOf doneFileTransfer), New Object() {cancelled})
    End Sub

    Private Sub Main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Each culture is set in its own Try, so one failure skips neither the other culture
            ' nor the rest of the load.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Catch ex As Exception

        End Try
        Try
            System.Threading.Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Catch ex As Exception

        End Try
        txtDestFolder.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        statusStripUpdate("Ready")
        autoUpdate = New AutoUpdate(VERSION, UPDATE_URL)
        AddHandler autoUpdate.autoUpdateStatus, AddressOf statusStripUpdate
        autoUpdate.BeginAutoUpdateCheck()
    End Sub

    Private Sub cmdDestFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDestFolder.Click
        Dim objFolder As New FolderBrowserDialog
        With objFolder
            .Description = "Save to..."
            .RootFolder = Environment.SpecialFolder.Desktop
            .ShowNewFolderButton = True
            .ShowDialog()
        End With
        ' An empty SelectedPath leaves the previous folder in the text box.
        If objFolder.SelectedPath.Length > 0 Then
            Me.txtDestFolder.Text = objFolder.SelectedPath
        End If
        objFolder.Dispose()
    End Sub

    Private Sub cmdDownload_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDownload.Click

        ' The button caption doubles as the download state: "Stop" means a lookup or download is
        ' running, and doneFileTransfer sets it back to "Download". Until the lookup has found the
        ' video there is no handler, and Stop lets the lookup go: its events reach nothing.
        If cmdDownload.Text = "Stop" Then
            If handler Is Nothing Then
                RemoveHandler veohHandler.ExceptionThrown, AddressOf onExceptionThrown
                RemoveHandler veohHandler.StatusUpdated, AddressOf onStatusUpdate
                RemoveHandler veohHandler.FoundByPermalinkId, AddressOf onFindByPermalinkId
                doneFileTransfer(True)
            Else
                handler.StopDownload()
            End If
            Return
        End If

        ' And evaluates both sides, and the folder check applies only when a URL is typed. An
        ' empty URL goes on to fail the regex below and shows "Invalid URL.".
        If txtVeohUrl.Text.Length > 0 And Not Helper.checkSaveDir(txtDestFolder.Text) Then Return

        cmdDownload.Enabled = False
        cmdDownload.Text = "Starting..."

        Dim rx As New Regex("http://.*..*watch/(.*)")
        Dim m As Match = rx.Match(txtVeohUrl.Text.Trim())

        If m.Success Then
            ' Clearing handler makes a Stop during the new lookup take the lookup branch, instead
            ' of stopping the previous download.
            handler = Nothing
            veohHandler = New VeohHandler()
            AddHandler veohHandler.ExceptionThrown, AddressOf onExceptionThrown
            AddHandler veohHandler.StatusUpdated, AddressOf onStatusUpdate
            AddHandler veohHandler.FoundByPermalinkId, AddressOf onFindByPermalinkId
            veohHandler.FindByPermalinkId(m.Groups(1).Value)
            ' The caption becomes "Stop" only after FindByPermalinkId returns. The button is
            ' re-enabled below, so the run can then be stopped.
            cmdDownload.Text = "Stop"
        Else
            MsgBox("Invalid URL.")
            cmdDownload.Text = "Download"

        End If


        cmdDownload.Enabled = True
    End Sub

    Private Sub lblHomePage_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lbllHomePage.LinkClicked
        System.Diagnostics.Process.Start("http://homepage.example/")
    End Sub
End Class
