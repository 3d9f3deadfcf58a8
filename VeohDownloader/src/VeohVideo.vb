''' <summary>
''' One video found by its permalink: where its file is and the name it is saved under.
''' </summary>
Public Class VeohVideo
    Private _downloadUrl As String
    Private _fileName As String

    Public Property DownloadUrl() As String
        Get
            Return _downloadUrl
        End Get
        Set(ByVal value As String)
            _downloadUrl = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property
End Class
