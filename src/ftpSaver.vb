''' <summary>
''' Uploads a camera's pictures by FTP, every interval or on motion: the FTP twin of LocalSaver.
''' </summary>
Public Class ftpSaver
    ''' <summary>
    ''' A System.Timers.Timer raises Elapsed on a pool thread, so the handler runs outside the UI
    ''' thread and a new tick can start while an earlier upload is still running.
    ''' </summary>
    Friend WithEvents TimerGrabFrame As New System.Timers.Timer
    Private fvcxnr As Integer
    Private ftp As VideoCaptureForm.ftpstruc
    Private motionpic As VideoCaptureForm.motionpicturestruc
    ''' <summary>
    ''' A deadline on the Environment.TickCount clock, in milliseconds; until it passes, each tick
    ''' only clears the motion level.
    ''' </summary>
    Private dontSaveUntil As Integer = 0
    Private uploading As Boolean

    Public Sub New(ByVal nr As Integer)
        fvcxnr = nr
    End Sub

    ''' <summary>Same rules as LocalSaver.localsave_property.</summary>
    Public Property ftp_property() As VideoCaptureForm.ftpstruc
        Get
            Return ftp
        End Get
        Set(ByVal value As VideoCaptureForm.ftpstruc)
            Dim oldstate As Boolean = ftp.active
            ftp = value
            ' manage_ftp runs only when the active flag changes, so a new interval or server on an
            ' already active saver does not restart the timer or the ignore period.
            If oldstate <> ftp.active Then
                If ftp.active Then
                    If Not fvcx(fvcxnr).cam_property.active Then
                        ' Switching on while the camera is off is turned back to off, so the
                        ' manage_ftp call below stops the timer instead of starting it.
                        ftp.active = False
                    End If
                End If
                Call manage_ftp()
            End If
            ' A zero or negative interval is skipped here and the timer keeps its previous period.
            If ftp.saveinterval > 0 Then
                TimerGrabFrame.Interval = ftp.saveinterval * 1000
            End If
        End Set
    End Property

    Public Sub manage_ftp()
        If ftp.active Then
            TimerGrabFrame.Interval = ftp.saveinterval * 1000
            ' With MotionIgnoreFirst 5, ticks in the next 5000 ms upload nothing.
            dontSaveUntil = Environment.TickCount + ftp.motion.MotionIgnoreFirst * 1000
            TimerGrabFrame.AutoReset = True
            TimerGrabFrame.Enabled = True
            UpdateServerLog = "Start FTP Upload timer " & fvcx(fvcxnr).camName()
        Else
            UpdateServerLog = "Stop FTP Upload timer " & fvcx(fvcxnr).camName()
            TimerGrabFrame.Enabled = False
        End If
    End Sub

    Public Sub TimerGrabFrame_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerGrabFrame.Elapsed
        If dontSaveUntil > Environment.TickCount Then
            motionpic = fvcx(fvcxnr).motionpicftp
            ' Motion seen during the ignore period is dropped, so it cannot trigger the first
            ' upload once the period ends.
            motionpic.motionlevel = 0
            fvcx(fvcxnr).motionpicftp = motionpic
            Return
        End If
        If Not started Then Exit Sub
        If Not ftp.active Then
            TimerGrabFrame.Enabled = False
            Exit Sub
        End If
        ' Skips a tick that comes while the previous upload is still busy.
        If uploading Then Exit Sub
        uploading = True
        Try
            If ftp.motion.motioncheck Then
                motionpic = fvcx(fvcxnr).motionpicftp
                ' With MotionTrigger 20, a level of 25 uploads; the level is then set to 0 so the
                ' same motion is not uploaded again on the next tick.
                If motionpic.motionlevel >= ftp.motion.MotionTrigger Then
                    motionpic.motionlevel = 0
                    fvcx(fvcxnr).motionpicftp_property = motionpic
                    ' With FTPTimeFile the name comes from the picture's capture time; otherwise
                    ' every upload goes to the same ftpfile.
                    Dim f As String = If(ftp.FTPTimeFile, motionpic.imagetime & ".jpg", ftp.ftpfile)
                    Dim b() As Byte = img2bytes(motionpic.image)
                    ' And evaluates both sides, so the upload always runs; the mail goes only
                    ' after an upload that succeeded.
                    If doFTPSave(b, f) And ftp.motion.motionemailonmotion Then
                        ' The mail attaches a local copy of the uploaded picture.
                        Dim s As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ftpmotion" & fvcxnr & ".jpg")
                        System.IO.File.WriteAllBytes(s, b)
                        Try
                            fvcx(fvcxnr).motionemail_send(s, ftp.motion, True, "", "")
                        Catch ex As Exception
                            MsgBox("Picture Email " & fvcx(fvcxnr).camName() & " failed " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Picture Email")
                            ' This turns mail off only in this saver's copy of the settings, until
                            ' ftp_property is set again.
                            ftp.motion.motionemailonmotion = False
                        End Try
                    End If
                End If
            ElseIf fvcx(fvcxnr).cam_property.active Then
                Dim image As Image = fvcx(fvcxnr).getCurrentImage()
                If ftp.SaveCaption Then
                    image = fvcx(fvcxnr).Overlay.addoverlay(image, fvcx(fvcxnr).CaptionInfo_property, True)
                End If
                doFTPSave(img2bytes(image), If(ftp.FTPTimeFile, myDateString() & ".jpg", ftp.ftpfile))
            End If
        Catch ex As Exception
            If debugactive Then logger.write("ftp save error " & ex.Message)
        End Try
        ' Cleared after the Try, so a failed upload does not block later ticks.
        uploading = False
    End Sub

    ''' <summary>
    ''' Uploads b as f through ftpworker (temporary name, then renamed); True when it arrived. A
    ''' failure is in the server log.
    ''' </summary>
    Private Function doFTPSave(ByVal b() As Byte, ByVal f As String) As Boolean
        ' The check is case-sensitive: "cam1" becomes "cam1.jpg" and "A.JPG" becomes "A.JPG.jpg".
        If f.IndexOf(".jpg") < 0 Then f = f & ".jpg"
        Dim worker As New ftpworker(ftp.ftphost, ftp.ftpuser, ftp.ftppassword, ftp.ftpdir, f, ftp.ftpport, fvcx(fvcxnr).cam_property.videoquality, fvcxnr, False)
        worker.setpicture(b)
        worker.upload()
        If worker.succeeded Then
            UpdateServerLog = fvcx(fvcxnr).camName() & " uploaded " & f
            fvcx(fvcxnr).ftplastsave = Now
            ' With host "h", dir "pics" and f "a.jpg" this gives "h/pics/a.jpg"; an empty dir
            ' gives "h/a.jpg".
            fvcx(fvcxnr).ftplastloc = ftp.ftphost & "/" & If(ftp.ftpdir > "", ftp.ftpdir & "/", "") & f
        End If
        Return worker.succeeded
    End Function

End Class
