''' <summary>
''' Uploads one camera picture to an FTP server in one of two ways. Bytes passed to setpicture are
''' sent directly with clsFTP. Otherwise the UploadOneFrame event is raised, and the handler on the
''' fvcx capture form at the camera number bound in the constructor does the upload with the same
''' settings. Callers construct the object, optionally call setpicture, call upload, and then read
''' succeeded. With test set, results appear in message boxes, and any exception is also written to
''' the server warning log.
''' </summary>
Class ftpworker

    Private ftphost As String = ""
    Private ftpuser As String = ""
    Private ftppassword As String = ""
    Private ftpdir As String = ""
    Private ftpfile As String = ""
    Private ftpport As Integer = 21
    Private picturequality As Integer = 80
    Dim fvcxnr As Integer
    Dim test As Boolean = False
    Dim mypicture() As Byte
    ''' <summary>
    ''' Set only by setpicture with a non-empty array and never cleared, so a later call with
    ''' Nothing or an empty array leaves it True.
    ''' </summary>
    Private havepicture As Boolean = False

    Public Sub New(ByVal ftphost As String, ByVal ftpuser As String, ByVal ftppassword As String, ByVal ftpdir As String, ByVal ftpfile As String, ByVal ftpport As Integer, ByVal picturequality As Integer, ByVal camnr As Integer, ByVal test As Boolean)
        Me.ftphost = ftphost
        Me.ftpuser = ftpuser
        Me.ftppassword = ftppassword
        Me.ftpdir = ftpdir
        Me.ftpfile = ftpfile
        Me.ftpport = ftpport
        Me.picturequality = picturequality
        Me.fvcxnr = camnr
        Me.test = test
        AddHandler UploadOneFrame, AddressOf fvcx(camnr).UploadOneFrame
    End Sub

    ''' <summary>True once upload finished without an error.</summary>
    Public succeeded As Boolean = False

    Public Sub setpicture(ByVal picture() As Byte)
        mypicture = picture
        If Not (mypicture Is Nothing) AndAlso (mypicture.Length > 0) Then
            havepicture = True
        End If
    End Sub

    Public Sub upload()

        Dim ftpfailed As Boolean = False
        Dim ftp As clsFTP = Nothing
        Try

            Dim tmpftpfile As String
            ' The picture goes to a temporary name first, and the target is deleted and replaced
            ' by renaming only after the upload call returns, so the target name only ever
            ' receives a completed upload.
            tmpftpfile = ftpfile & ".tmp"
            If havepicture = True Then
                ftp = New clsFTP(ftphost, ftpdir, ftpuser, ftppassword, ftpport)
                ' A failed directory change only shows a message, and the upload continues in
                ' whatever directory the connection is in.
                If ftp.ChangeDirectory(ftpdir) = False Then
                    MsgBox("FTP Change Directory failed", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "FTP Upload")
                End If
                ftp.DeleteFile(tmpftpfile)
                ftp.SetBinaryMode(True)
                ftp.UploadBytes(mypicture, tmpftpfile)
                ftp.DeleteFile(ftpfile)
                ftp.RenameFile(tmpftpfile, ftpfile)
                ftp.CloseConnection()
                If debugactive = True Then
                    logger.write("ftp upload internal " & ftpfile)

                End If
            Else
                ' Handlers run synchronously, so an exception thrown by the capture control's
                ' handler is caught below like an FTP error. The handler reports a test itself.
                RaiseEvent UploadOneFrame(ftphost, ftpuser, ftppassword, ftpdir, ftpfile, ftpport, picturequality, test)
                ' Cleared because the handler reported the test itself, so the success box below
                ' is not shown a second time.
                test = False
                If debugactive = True Then
                    logger.write("ftp upload ocx " & ftpfile)
                End If
            End If
        Catch ex As Exception
            ' ftp stays Nothing on the event path, so this closes a connection only for a direct
            ' upload.
            If ftp IsNot Nothing Then ftp.CloseConnection()
            If debugactive = True Then
                logger.write("FTP Upload to " & ftphost & " as " & ftpuser & " on port " & ftpport & " failed, Error " & ex.Message)
            End If
            utils.WarningServerLog = "FTP Upload to " & ftphost & " as " & ftpuser & " on port " & ftpport & " failed, Error " & ex.Message

            If test = True Then
                MsgBox("Upload to " & ftphost & " as " & ftpuser & " failed ", MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, "FTP Upload")
            End If

            ftpfailed = True
        End Try

        succeeded = Not ftpfailed
        If test = True And ftpfailed = False Then
            MsgBox("Upload to " & ftphost & " as " & ftpuser & " succeeded ", MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "FTP Upload")
        End If

    End Sub

    Public Event UploadOneFrame(ByVal ftphost As String, ByVal ftpuser As String, ByVal ftppassword As String, ByVal ftpdir As String, ByVal ftpfile As String, ByVal ftpport As Integer, ByVal picturequality As Integer, ByVal test As Boolean)
End Class
