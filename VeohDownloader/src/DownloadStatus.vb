''' <summary>
''' Holds one progress snapshot of a file transfer as ready-to-show strings: total size, amount
''' completed, percent, elapsed and remaining time, and speed. DownloadHandler fills a new instance
''' for every progress callback, formatting sizes and speed with Helper, and raises it through
''' FileTransferStatusUpdated. Every property is a plain get and set over its own field, with no
''' validation.
''' </summary>
Public Class DownloadStatus
    Private _size As String
    Private _completed As String
    Private _percent As String
    Private _elapsed As String
    Private _remaining As String
    Private _speed As String

    Public Property Size() As String
        Get
            Return _size
        End Get
        Set(ByVal value As String)
            _size = value
        End Set
    End Property

    Public Property Completed() As String
        Get
            Return _completed
        End Get
        Set(ByVal value As String)
            _completed = value
        End Set
    End Property

    Public Property Percent() As String
        Get
            Return _percent
        End Get
        Set(ByVal value As String)
            _percent = value
        End Set
    End Property

    Public Property Elapsed() As String
        Get
            Return _elapsed
        End Get
        Set(ByVal value As String)
            _elapsed = value
        End Set
    End Property

    Public Property Remaining() As String
        Get
            Return _remaining
        End Get
        Set(ByVal value As String)
            _remaining = value
        End Set
    End Property

    Public Property Speed() As String
        Get
            Return _speed
        End Get
        Set(ByVal value As String)
            _speed = value
        End Set
    End Property
End Class
