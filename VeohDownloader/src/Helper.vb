''' <summary>
''' Shared helpers for checking input and formatting transfer figures. checkSaveDir accepts any path
''' of nonzero length; for an empty one it shows a message box and returns False.
''' removeInvalidFileNameChars deletes the nine characters Windows forbids in file names. formatSize
''' and formatSpeed divide by 1024 at most twice and move to the next unit only when the value is
''' strictly above 1024. So 1536 gives "1.50 KB", 1024 stays in bytes, and there is no unit above
''' MB. environmentPath appends an application subfolder to the user's application data folder.
''' </summary>
Public Class Helper
    Public Shared Function checkSaveDir(ByVal path As String) As Boolean
        If path.Length Then Return True
        MsgBox("No save path specified.")
        Return False
    End Function

    Public Shared Function removeInvalidFileNameChars(ByVal filename As String) As String
        Dim badChars() As String = New String() {"\", "/", ":", "*", "?", """", "<", ">", "|"}
        For Each badChar As String In badChars
            filename = filename.Replace(badChar, "")
        Next
        Return filename
    End Function

    Public Shared Function formatSize(ByVal bytes As Long) As String
        Dim s As String

        Dim length As Double = bytes
        s = length.ToString("n2") & " Bytes"

        If length > 1024 Then
            length = length / 1024
            s = length.ToString("n2") & " KB"

            If length > 1024 Then
                length = length / 1024
                s = length.ToString("n2") & " MB"
            End If
        End If

        Return s
    End Function

    Public Shared Function formatSpeed(ByVal bytesPerSecond As Long) As String
        Dim s As String

        Dim speed As Double = bytesPerSecond
        s = speed.ToString("n2") & " Bytes/Sec"

        If speed > 1024 Then
            speed = speed / 1024
            s = speed.ToString("n2") & " KB/Sec"

            If speed > 1024 Then
                speed = speed / 1024
                s = speed.ToString("n2") & " MB/Sec"
            End If
        End If

        Return s
    End Function

    Public Shared Function environmentPath() As String
        Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData) & "\Veoh Downloader\"
    End Function

End Class
