''' <summary>
''' The program's FTP client.
''' </summary>
Public Class clsFTP
    Public RemoteHostFTPServer As String = ""
    Public RemoteUser As String = ""
    Public RemotePassword As String = ""
    Public RemotePath As String = ""
    Public RemotePort As Integer = 21
    Public MessageString As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal host As String, ByVal dir As String, ByVal user As String, ByVal password As String, ByVal port As Integer)
        RemoteHostFTPServer = host
        RemotePath = dir
        RemoteUser = user
        RemotePassword = password
        RemotePort = port
    End Sub

    Public Function Login() As Boolean
        Return False
    End Function

    Public Function ChangeDirectory(ByVal dir As String) As Boolean
        Return False
    End Function

    Public Sub SetBinaryMode(ByVal binary As Boolean)
    End Sub

    Public Sub UploadBytes(ByVal data() As Byte, ByVal filename As String)
    End Sub

    Public Sub DeleteFile(ByVal filename As String)
    End Sub

    Public Sub RenameFile(ByVal oldname As String, ByVal newname As String)
    End Sub

    Public Sub CloseConnection()
    End Sub
End Class
