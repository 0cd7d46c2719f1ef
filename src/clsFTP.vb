Imports System.Net.Sockets
Imports System.IO
Imports System.Text

''' <summary>
''' The program's FTP client: one control connection, passive data connections. Every step logs in
''' first when no login was made yet. MessageString holds the server's last reply (or the error).
''' </summary>
Public Class clsFTP
    Public RemoteHostFTPServer As String = ""
    Public RemoteUser As String = ""
    Public RemotePassword As String = ""
    Public RemotePath As String = ""
    Public RemotePort As Integer = 21
    Public MessageString As String = ""

    Private control As TcpClient
    Private reader As StreamReader
    Private stream As NetworkStream
    Private loggedin As Boolean = False

    Public Sub New()
    End Sub

    Public Sub New(ByVal host As String, ByVal dir As String, ByVal user As String, ByVal password As String, ByVal port As Integer)
        RemoteHostFTPServer = host
        RemotePath = dir
        RemoteUser = user
        RemotePassword = password
        RemotePort = port
    End Sub

    ''' <summary>
    ''' Connects and sends USER and PASS. False (with the reason in MessageString) when the server
    ''' can't be reached or refuses the login.
    ''' </summary>
    Public Function Login() As Boolean
        CloseConnection()
        Try
            control = New TcpClient()
            control.ReceiveTimeout = 20000
            control.SendTimeout = 20000
            control.Connect(RemoteHostFTPServer, RemotePort)
            stream = control.GetStream()
            reader = New StreamReader(stream, Encoding.UTF8)
            If ReadReply() <> 220 Then Return Fail()
            Dim code As Integer = Command("USER " & RemoteUser)
            If code = 331 Then code = Command("PASS " & RemotePassword)
            If code <> 230 Then Return Fail()
            loggedin = True
            Return True
        Catch ex As Exception
            MessageString = ex.Message
            Return Fail()
        End Try
    End Function

    ''' <summary>
    ''' False when the server refuses the directory; an empty name stays in the login directory.
    ''' Throws when the login fails.
    ''' </summary>
    Public Function ChangeDirectory(ByVal dir As String) As Boolean
        EnsureLogin()
        If dir Is Nothing OrElse dir = "" Then Return True
        Return Command("CWD " & dir) = 250
    End Function

    Public Sub SetBinaryMode(ByVal binary As Boolean)
        EnsureLogin()
        If Command("TYPE " & If(binary, "I", "A")) <> 200 Then Throw New IOException(MessageString)
    End Sub

    ''' <summary>Stores data under filename in the current directory over a passive connection.</summary>
    Public Sub UploadBytes(ByVal data() As Byte, ByVal filename As String)
        EnsureLogin()
        If Command("PASV") <> 227 Then Throw New IOException(MessageString)
        ' 227 Entering Passive Mode (h1,h2,h3,h4,p1,p2)
        Dim nums() As String = MessageString.Substring(MessageString.IndexOf("(") + 1).Split(")"c)(0).Split(","c)
        Dim dataport As Integer = CInt(nums(4)) * 256 + CInt(nums(5))
        Using dataconn As New TcpClient()
            dataconn.Connect(String.Join(".", nums, 0, 4), dataport)
            Dim code As Integer = Command("STOR " & filename)
            If code <> 150 And code <> 125 Then Throw New IOException(MessageString)
            Using ds As NetworkStream = dataconn.GetStream()
                ds.Write(data, 0, data.Length)
            End Using
        End Using
        If ReadReply() <> 226 Then Throw New IOException(MessageString)
    End Sub

    ''' <summary>Deletes filename; a missing file is no error.</summary>
    Public Sub DeleteFile(ByVal filename As String)
        EnsureLogin()
        Command("DELE " & filename)
    End Sub

    Public Sub RenameFile(ByVal oldname As String, ByVal newname As String)
        EnsureLogin()
        If Command("RNFR " & oldname) <> 350 Then Throw New IOException(MessageString)
        If Command("RNTO " & newname) <> 250 Then Throw New IOException(MessageString)
    End Sub

    Public Sub CloseConnection()
        Try
            If loggedin Then Command("QUIT")
        Catch
        End Try
        loggedin = False
        If control IsNot Nothing Then control.Close()
        control = Nothing
    End Sub

    Private Sub EnsureLogin()
        If Not loggedin AndAlso Not Login() Then Throw New IOException("FTP Login failed: " & MessageString)
    End Sub

    Private Function Fail() As Boolean
        If control IsNot Nothing Then control.Close()
        control = Nothing
        loggedin = False
        Return False
    End Function

    Private Function Command(ByVal line As String) As Integer
        Dim b() As Byte = Encoding.UTF8.GetBytes(line & vbCrLf)
        stream.Write(b, 0, b.Length)
        Return ReadReply()
    End Function

    ''' <summary>Reads one reply, multi-line replies ("123-" ... "123 ") included.</summary>
    Private Function ReadReply() As Integer
        Dim line As String = reader.ReadLine()
        If line Is Nothing OrElse line.Length < 3 Then Throw New IOException("FTP connection closed")
        Dim code As String = line.Substring(0, 3)
        If line.Length > 3 AndAlso line(3) = "-"c Then
            Do
                line = reader.ReadLine()
                If line Is Nothing Then Throw New IOException("FTP connection closed")
            Loop Until line.StartsWith(code & " ")
        End If
        MessageString = line
        Return CInt(Val(code))
    End Function
End Class
