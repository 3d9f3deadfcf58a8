''' <summary>
''' Holds the text fields of one HTTP request: URL, method, user agent, content type, referer,
''' cookie and POST parameters, each defaulting to an empty string.
''' </summary>
Public Class VeohAPICustomRequest
    Public RequestUrl As String = ""
    Public Method As String = ""
    Public UserAgent As String = ""
    Public ContentType As String = ""
    Public Referer As String = ""
    Public Cookie As String = ""
    Public PostParams As String = ""
End Class
