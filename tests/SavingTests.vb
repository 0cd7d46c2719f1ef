Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Local save, FTP upload and FTP test, video recording, motion mail, on camera 0 made and
''' switched on as CaptureTests makes it. Servers run on loopback at free ports: pyftpdlib (Debian's
''' python3-pyftpdlib) and a small SMTP receiver.
''' </summary>
Public Class SavingTests
    Implements IDisposable

    ''' <summary>
    ''' Every instance gets its own temporary folder, so the files one test writes never meet
    ''' another test's files; Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "saving-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Created before the constructor runs, so message boxes raised while the camera starts are
    ''' already answered with OK; its watcher thread keeps answering until Dispose.
    ''' </summary>
    Private ReadOnly d As New Dialogs("OK")
    Private ReadOnly cam As VideoCaptureForm
    ''' <summary>
    ''' Built as a field, before the constructor changes config or starts the camera; Dispose hands
    ''' it back through Restore once the camera is shut down.
    ''' </summary>
    Private ReadOnly savedState As New SavedState

    Public Sub New()
        ' The startup steps run first, before the test's sender address and name are written into
        ' config and before the camera starts from that config.
        StartUpSteps()
        Directory.CreateDirectory(dir)
        ' The sender the motion mail test's messages go out with.
        config.Email = "cam@test.example"
        config.UserName = "Cam"
        cam = StartCamera("")
        ' One frame step is run by hand before any saver is switched on; the tests later compare
        ' saved widths with getCurrentImage.
        cam.TimerGrabFrame_doit("test")
        started = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each saver setting is read, changed and written back through its property, the same way
        ' the tests switch them on; all three are switched off before shutdown.
        Dim ls = cam.localsave_property : ls.active = False : cam.localsave_property = ls
        Dim ft = cam.ftp_property : ft.active = False : cam.ftp_property = ft
        Dim vs = cam.videosave_property : vs.active = False : cam.videosave_property = vs
        ' started goes back to False before the camera is shut down, the reverse of the
        ' constructor's order.
        started = False
        cam.shutdown()
        ' Camera slot 0 is emptied once its camera is shut down.
        fvcx(0) = Nothing
        savedState.Restore()
        ' The dialog watcher stops only after shutdown and restore, so boxes they raise are still
        ' answered.
        d.Dispose()
        Try
            ' A file still held open would make the delete throw; that is ignored and the folder
            ' stays.
            Directory.Delete(dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>A noisy picture of width w, so that its JPEG grows with its size.</summary>
    Private Sub Motion(ByVal w As Integer, Optional ByVal time As String = "")
        ' Height is three quarters of the width: 640 gives 640x480 and 160 gives 160x120.
        Dim b As New Bitmap(w, w * 3 \ 4)
        ' Seeded with the width, so two calls with the same width fill in the same colours.
        Dim r As New Random(w)
        ' Every other pixel in both directions gets a random colour. That noise makes the 640
        ' picture's JPEG clearly larger than the 160 one's, which the overwrite check depends on.
        For y As Integer = 0 To b.Height - 1 Step 2
            For x As Integer = 0 To w - 1 Step 2
                b.SetPixel(x, y, Color.FromArgb(r.Next(256), r.Next(256), r.Next(256)))
            Next
        Next
        Dim m As VideoCaptureForm.motionpicturestruc
        m.image = b
        ' 100 is exactly the MotionTrigger that OnMotion sets.
        m.motionlevel = 100
        ' Any non-empty time is used as given. With time-based file names it becomes the file
        ' name, for example 20260101-000002-000.jpg; an empty time takes the current date string.
        m.imagetime = If(time > "", time, myDateString())
        ' Writing the structure back is what hands the picture to the local saver as a motion.
        cam.motionpiclocalsave_property = m
    End Sub

    ''' <summary>
    ''' Works on and returns a copy of the motion settings; callers assign the result back into
    ''' their saver setting.
    ''' </summary>
    Private Shared Function OnMotion(ByVal m As VideoCaptureForm.motionstruc) As VideoCaptureForm.motionstruc
        m.motioncheck = True
        m.AutoTrigger = False
        ' Only the pictures the test gives reach 100; the moving ball of the generated frames not.
        m.MotionTrigger = 100
        m.MotionIgnoreFirst = 0
        Return m
    End Function

    ''' <summary>Frames of a Motion-JPEG AVI file, checked: RIFF/AVI header, index, decodable JPEGs.</summary>
    Private Shared Function AviFrames(ByVal file As String, Optional ByRef moviend As Integer = 0, Optional ByRef distinct As Integer = 0) As Integer
        ' The whole file is read into memory, and each 4-byte number is read with BitConverter at
        ' a fixed offset.
        Dim b() As Byte = IO.File.ReadAllBytes(file)
        Dim text = Function(pos As Integer) System.Text.Encoding.ASCII.GetString(b, pos, 4)
        Assert.Equal("RIFF", text(0))
        Assert.Equal("AVI ", text(8))
        ' The RIFF size must equal the file length minus 8, so the header must have been rewritten
        ' after the last frame.
        Assert.Equal(b.Length - 8, BitConverter.ToInt32(b, 4))
        ' The number at byte 48 is taken as the frame count, and the index is checked against it.
        Dim frames As Integer = BitConverter.ToInt32(b, 48)
        ' The index position is 220 plus the number stored at 216. Frame offsets in the index
        ' count from 220 too. moviend returns this position, which is where the frame data ends.
        Dim idx As Integer = 220 + BitConverter.ToInt32(b, 216)
        moviend = idx
        Assert.Equal("idx1", text(idx))
        ' Each index entry takes 16 bytes, so 3 frames need an idx1 size of 48.
        Assert.Equal(frames * 16, BitConverter.ToInt32(b, idx + 4))
        Dim seen As New HashSet(Of String)
        For i As Integer = 0 To frames - 1
            ' The i-th entry starts at idx + 8 + i*16, and its frame offset is the fourth 4-byte
            ' field of that entry. The chunk there holds the tag, then the length, then the JPEG
            ' bytes from +8.
            Dim offset As Integer = 220 + BitConverter.ToInt32(b, idx + 16 + i * 16)
            Assert.Equal("00dc", text(offset))
            ' Frames with identical bytes give the same Base64 key, so distinct counts the
            ' different frames.
            seen.Add(Convert.ToBase64String(b, offset + 8, BitConverter.ToInt32(b, offset + 4)))
            ' Every frame must decode as an image, so a cut-off JPEG fails the check.
            Using img As Image = Image.FromStream(New MemoryStream(b, offset + 8, BitConverter.ToInt32(b, offset + 4)))
                Assert.True(img.Width > 0)
            End Using
        Next
        distinct = seen.Count
        Return frames
    End Function

    ''' <summary>The settings form's timers would go on after the test, on the next test's camera.</summary>
    Private Shared Sub StopTimers(ByVal form As frmCamForm)
        ' Both timers are stopped and then 600 ms pass before the Using block disposes the form.
        form.TimerManage.Stop()
        form.TimerCamFormFrame.Stop()
        Thread.Sleep(600)
    End Sub

    <Fact>
    Public Sub LocalSaveWritesJpegsEveryIntervalAndOnMotionAndOverwritesAFixedNameWhole()
        Dim ls = cam.localsave_property
        ' Time-based names in the test folder start with the year's "2", which the 2*.jpg pattern
        ' waits for.
        ls.LocalSaveDir = dir
        ls.LocalSaveTimeFile = True
        ls.saveinterval = 1
        ls.motion.MotionIgnoreFirst = 0
        ls.active = True
        cam.localsave_property = ls
        Assert.True(WaitUntil(Function() Directory.GetFiles(dir, "2*.jpg").Length > 0))
        ' Gives the saver time to finish writing before the file is opened and decoded.
        Thread.Sleep(300)
        Using img As Image = Image.FromFile(Directory.GetFiles(dir, "2*.jpg")(0))
            Assert.Equal(cam.getCurrentImage.Width, img.Width)
        End Using

        ' The second part saves to the fixed name snap.jpg, and only on motion.
        ls.localsavefile = "snap"
        ls.LocalSaveTimeFile = False
        ls.motion = OnMotion(ls.motion)
        cam.localsave_property = ls
        Dim snap As String = Path.Combine(dir, "snap.jpg")
        ' Motion(640) first and Motion(160) second: the size can only fall if the small picture
        ' replaced the big one.
        Motion(640)
        Assert.True(WaitUntil(Function() File.Exists(snap)))
        Dim big As Long = New FileInfo(snap).Length
        Motion(160)
        Assert.True(WaitUntil(Function() New FileInfo(snap).Length < big))
        Thread.Sleep(300)
        ' Overwritten whole: the small picture, ending in FFD9, nothing of the big one behind it.
        Dim bytes() As Byte = File.ReadAllBytes(snap)
        ' JPEG data ends with FFD9. If the file had been written over without being cut, the big
        ' picture's tail would follow that marker.
        Assert.Equal(&HD9, CInt(bytes(bytes.Length - 1)))
        Using img As Image = Image.FromStream(New MemoryStream(bytes))
            Assert.Equal(160, img.Width)
        End Using

        ' Motion whose grab gave no picture saves nothing; the next motion is saved again.
        Dim m = cam.motionpiclocalsave_property
        ' A motion with level 100 but no image. The saver brings the level back to 0, and the next
        ' motion must still grow the file past the small picture's length.
        m.image = Nothing
        m.motionlevel = 100
        cam.motionpiclocalsave_property = m
        Assert.True(WaitUntil(Function() cam.motionpiclocalsave_property.motionlevel = 0))
        Motion(640)
        Assert.True(WaitUntil(Function() New FileInfo(snap).Length > bytes.Length))
    End Sub

    <Fact>
    Public Sub FtpUploadArrivesUnderATemporaryNameAndAWrongPasswordIsLoggedNotSaved()
        ' The FTP server is killed and its folder deleted when the Using block ends, even if an
        ' assertion fails.
        Using server As New FtpServer
            Dim ft = cam.ftp_property
            ft.ftphost = "127.0.0.1"
            ft.ftpport = server.Port
            ft.ftpuser = "cam"
            ft.ftppassword = "secret"
            ft.ftpdir = "up"
            ft.ftpfile = "current.jpg"
            ' The name stays fixed, so each upload is to current.jpg.
            ft.FTPTimeFile = False
            ft.saveinterval = 1
            ft.motion.MotionIgnoreFirst = 0
            ft.active = True
            ' Taken before the setting reaches the camera. The later check allows ftplastsave to
            ' be up to one second earlier than this.
            Dim before As Date = Now
            cam.ftp_property = ft
            Dim target As String = Path.Combine(server.Root, "up", "current.jpg")
            Assert.True(WaitUntil(Function() File.Exists(target)))
            ' The server log shows STOR to current.jpg.tmp, then RNFR/RNTO to current.jpg, so the
            ' final name only ever holds a complete picture.
            Assert.True(WaitUntil(Function() server.Has("RNTO current.jpg")))
            Assert.True(server.Has("STOR current.jpg.tmp"))
            Assert.True(server.Has("RNFR current.jpg.tmp"))
            Using img As Image = Image.FromStream(New MemoryStream(File.ReadAllBytes(target)))
                Assert.Equal(cam.getCurrentImage.Width, img.Width)
            End Using
            ' The saver notes the save once the worker has closed its connection, after the rename.
            Assert.True(WaitUntil(Function() cam.ftplastsave >= before.AddSeconds(-1) AndAlso cam.ftplastsave <= Now))
            Assert.EndsWith("up/current.jpg", cam.ftplastloc)

            ft.ftppassword = "wrong"
            cam.ftp_property = ft
            ' The wait lets an upload already running with the old password finish before lastsave
            ' is read.
            Thread.Sleep(1200)
            Dim lastsave As Date = cam.ftplastsave
            Assert.True(WaitUntil(Function() Logged("Warning: FTP Upload to 127.0.0.1 as cam on port " & server.Port & " failed")))
            ' Another save interval passes after the warning; ftplastsave must not have moved.
            Thread.Sleep(1200)
            Assert.Equal(lastsave, cam.ftplastsave)
        End Using
    End Sub

    <Fact>
    Public Sub FtpTestButtonUploadsATestPictureAndReportsFailureTruthfully()
        Using server As New FtpServer, form As New frmCamForm(devicelist(0), 0)
            ' FtpServer already creates "up"; creating it again has no effect.
            Directory.CreateDirectory(Path.Combine(server.Root, "up"))
            form.ftphost.Text = "127.0.0.1"
            form.ftpport.Text = CStr(server.Port)
            form.ftpuser.Text = "cam"
            form.ftppassword.Text = "secret"
            form.TextBoxFtpdir.Text = "up"
            form.TextBoxFTPfile.Text = "test.jpg"
            form.TextBoxFTPSaveInterval.Text = "60"
            ' The Click handler is private, so it is called through reflection with no sender, the
            ' same way every button test here runs it.
            Dim click As MethodInfo = GetType(frmCamForm).GetMethod("ButtonFTPTest_Click", BindingFlags.NonPublic Or BindingFlags.Instance)
            click.Invoke(form, New Object() {Nothing, EventArgs.Empty})
            ' The success box is both answered and recorded by the class-wide Dialogs instance, d.
            Assert.True(d.WaitFor("succeeded"))
            Assert.True(File.Exists(Path.Combine(server.Root, "up", "test.jpg")))
            Assert.DoesNotContain(d.Seen, Function(s) s.Contains("failed"))

            ' Login and directory change work, the upload is refused.
            d.Seen.Clear()
            ' viewer has the perms "elr" in the server script, so it may log in, change directory
            ' and list, but not store.
            form.ftpuser.Text = "viewer"
            click.Invoke(form, New Object() {Nothing, EventArgs.Empty})
            Assert.True(d.WaitFor("as viewer failed"))

            d.Seen.Clear()
            form.ftpuser.Text = "cam"
            form.ftppassword.Text = "wrong"
            click.Invoke(form, New Object() {Nothing, EventArgs.Empty})
            Assert.True(d.WaitFor("FTP Login failed"))
            ' A late "succeeded" box would have been seen by the watcher within this time.
            Thread.Sleep(500)
            Assert.DoesNotContain(d.Seen, Function(s) s.Contains("succeeded"))
            ' Stopped before Using disposes the form, so no timer tick is left over for the next
            ' test's camera.
            StopTimers(form)
        End Using
    End Sub

    <Fact>
    Public Sub RecordingButtonWritesPlayableAvisThatStopAtTheTimeAndSizeLimits()
        ' The settings form's private Recording click handler is invoked directly, the same way
        ' the FTP test invokes its handler.
        Using form As New frmCamForm(devicelist(0), 0)
            Dim click As MethodInfo = GetType(frmCamForm).GetMethod("ButtonRecording_Click", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim vs = cam.videosave_property
            vs.svdirectory = dir
            vs.svfilenametimebased = False
            vs.svfiletype = "AVI"
            vs.svframerate = 5
            vs.svtimelimitactive = True
            ' Two seconds, so a recording must end between 1900 and 6000 ms after the click.
            vs.svtimelimit = 2
            vs.svsizelimitactive = False
            ' The camera makes 10 pictures a second, more than the recording's 5.
            Dim c = cam.cam_property : c.framerates = 10 : cam.cam_property = c
            ' Each record type writes its own file, named after the type.
            For Each type As String In New String() {"RealTime", "SingleFrameMotion"}
                vs.svrecordtype = type
                vs.svfilename = type & ".avi"
                vs.svmotiontrigger = 1
                vs.svkeeprecording = 5
                cam.videosave_property = vs
                Dim start As Integer = Environment.TickCount
                click.Invoke(form, New Object() {Nothing, EventArgs.Empty})
                Assert.Equal("Stop &Recording", form.ButtonRecording.Text)
                Assert.True(cam.videosave_property.svactive)
                ' The frame step drives single frame recording on motion (the generated ball moves).
                Assert.True(WaitUntil(Function()
                                          cam.TimerGrabFrame_doit("test")
                                          Return Not cam.videosave_property.svactive
                                      End Function))
                ' 1900 leaves 100 ms of slack below the 2000 ms limit; 6000 is the upper bound on
                ' a slow run.
                Assert.InRange(Environment.TickCount - start, 1900, 6000)
                Assert.True(AviFrames(Path.Combine(dir, type & ".avi")) > 1)
                ' The button is set from svactive, now False, which must bring back the Start
                ' text.
                form.SetRecordingButton(cam.videosave_property.svactive)
                Assert.Equal("Start &Recording", form.ButtonRecording.Text)
            Next

            ' One frame per web access, until the file passes 1 MB; named .avi though the type is WMV.
            vs.svrecordtype = "SingleFrameWeb"
            vs.svfiletype = "WMV"
            vs.svfilename = "web"
            vs.svtimelimitactive = False
            vs.svsizelimitactive = True
            vs.svsizelimit = 1
            cam.videosave_property = vs
            click.Invoke(form, New Object() {Nothing, EventArgs.Empty})
            Dim calls As Integer = 0
            ' The cap of 2000 calls ends the loop even if the size limit never stops the
            ' recording.
            While cam.videosave_property.svactive And calls < 2000
                cam.TimerGrabFrame_doit("test")
                cam.getpicturestring("web", False)
                calls += 1
            End While
            Assert.False(cam.videosave_property.svactive)
            Dim moviend As Integer
            Dim frames As Integer = AviFrames(Path.Combine(dir, "web.avi"), moviend)
            ' Every getpicturestring call must have added exactly one frame.
            Assert.Equal(calls, frames)
            ' The frame data must end at or just past 1 MB, within two average frames. With
            ' moviend 1,100,000 and 200 frames, the bound is 1,048,576 + 2*5500 = 1,059,576.
            Assert.InRange(moviend, 1048576, 1048576 + 2 * (moviend \ frames))
            StopTimers(form)
        End Using
    End Sub

    <Fact>
    Public Sub MotionMailWithItsPictureReachesTheCorrectedReceiverAtMostOncePerHoursSetting()
        Using smtp As New SmtpReceiver
            Dim ls = cam.localsave_property
            ls.LocalSaveDir = dir
            ls.LocalSaveTimeFile = True
            ls.saveinterval = 1
            ls.motion = OnMotion(ls.motion)
            ' A malformed receiver fails with a message; once corrected below, mail goes out.
            ls.motion.motionemail = "owner"
            ls.motion.emailserver = "127.0.0.1:" & smtp.Port
            ls.motion.motionemailonmotion = True
            ls.active = True
            cam.localsave_property = ls
            Motion(160)
            Assert.True(d.WaitFor("Picture Email"))
            Using mailform As New frmPicturemail(0, "Local Save")
                mailform.Show()
                mailform.TextBoxReceiver.Text = "owner@test.example"
                mailform.TextBoxServer.Text = "127.0.0.1:" & smtp.Port
                ' 5/3600 hours is 5 seconds, so at most one mail per 5 seconds.
                mailform.TextBoxHours.Text = CStr(5 / 3600)
                mailform.CheckBoxOnMotion.Checked = True
                mailform.CheckBoxPicture.Checked = True
                mailform.ButtonOK.PerformClick()
                ' ButtonOK must hide the form once the settings are accepted.
                Assert.False(mailform.Visible)
            End Using
            Assert.True(cam.localsave_property.motion.motionemailonmotion)

            ' Fixed times give fixed file names; the second motion's file is waited for by that
            ' name.
            Motion(160, "20260101-000001-000")
            Assert.True(WaitUntil(Function() smtp.Mails.Count = 1))
            Dim first As Integer = Environment.TickCount
            ' The picture and the icon go with the mail as its linked resources.
            Assert.Contains("content-id: <apicture>", smtp.Mails(0).ToLower)
            Assert.Contains("content-id: <icon>", smtp.Mails(0).ToLower)
            Assert.Contains("owner@test.example", smtp.Mails(0))
            ' Comes within 5 seconds of the first mail: the picture is saved, but the mail count
            ' stays at 1.
            Motion(160, "20260101-000002-000")
            Assert.True(WaitUntil(Function() File.Exists(Path.Combine(dir, "20260101-000002-000.jpg"))))
            Thread.Sleep(300)
            Assert.Equal(1, smtp.Mails.Count)
            ' Sleeps until 5.3 s have passed since the first mail. If 1200 ms have passed, it
            ' sleeps 4100 ms.
            Thread.Sleep(Math.Max(0, 5300 - (Environment.TickCount - first)))
            Motion(160, "20260101-000003-000")
            Assert.True(WaitUntil(Function() smtp.Mails.Count = 2))
        End Using
    End Sub

    ''' <summary>
    ''' pyftpdlib on 127.0.0.1 at a free port, user cam / secret, and viewer / secret who may not
    ''' write; its log lines are kept.
    ''' </summary>
    Private Class FtpServer
        Implements IDisposable
        ''' <summary>
        ''' Each server gets its own root. The script lies next to it as Root &amp; ".py", and
        ''' Dispose deletes both.
        ''' </summary>
        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "ftproot-" & Guid.NewGuid.ToString("N"))
        Public ReadOnly Port As Integer
        Private ReadOnly log As New List(Of String)
        Private ReadOnly proc As Process

        Public Sub New()
            Directory.CreateDirectory(Path.Combine(Root, "up"))
            Dim script As String = Root & ".py"
            ' Both users share the root given as the first argument. Port 0 lets the system choose
            ' a free port, which is printed on stdout. DEBUG logging on stderr carries the FTP
            ' commands that Has searches.
            File.WriteAllText(script, String.Join(vbLf,
                "import logging, sys",
                "from pyftpdlib.authorizers import DummyAuthorizer",
                "from pyftpdlib.handlers import FTPHandler",
                "from pyftpdlib.servers import FTPServer",
                "logging.basicConfig(level=logging.DEBUG, stream=sys.stderr)",
                "a = DummyAuthorizer()",
                "a.add_user('cam', 'secret', sys.argv[1], perm='elradfmw')",
                "a.add_user('viewer', 'secret', sys.argv[1], perm='elr')",
                "FTPHandler.authorizer = a",
                "s = FTPServer(('127.0.0.1', 0), FTPHandler)",
                "print(s.socket.getsockname()[1], flush=True)",
                "s.serve_forever()"))
            ' Both paths are put in quotes, so spaces in the temp path stay inside one argument.
            Dim psi As New ProcessStartInfo("/usr/bin/python3", """" & script & """ """ & Root & """")
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            proc = Process.Start(psi)
            ' The handler is attached before BeginErrorReadLine, so every stderr line reaches the
            ' log.
            AddHandler proc.ErrorDataReceived, Sub(s, e)
                                                   SyncLock log
                                                       If e.Data IsNot Nothing Then log.Add(e.Data)
                                                   End SyncLock
                                               End Sub
            proc.BeginErrorReadLine()
            ' Blocks until the script prints its port, which happens only after the server socket
            ' is bound; the constructor returns a server that is already listening.
            Port = CInt(proc.StandardOutput.ReadLine())
        End Sub

        Public Function Has(ByVal part As String) As Boolean
            SyncLock log
                ' Searches every line logged so far for a substring. The lock keeps the search
                ' from running while the reader thread is adding a line.
                Return log.Any(Function(l) l.Contains(part))
            End SyncLock
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The process is killed and waited for before its files are deleted, so deletion does
            ' not race a running server.
            proc.Kill()
            proc.WaitForExit()
            Directory.Delete(Root, True)
            File.Delete(Root & ".py")
        End Sub
    End Class

    ''' <summary>An SMTP receiver on 127.0.0.1 at a free port; keeps every mail (envelope and data).</summary>
    Private Class SmtpReceiver
        Implements IDisposable
        Public ReadOnly Port As Integer
        Public ReadOnly Mails As New List(Of String)
        ''' <summary>
        ''' Port 0 means the system assigns a free loopback port at Start; the constructor reads it
        ''' back from LocalEndpoint.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)

        Public Sub New()
            listener.Start()
            Port = CType(listener.LocalEndpoint, IPEndPoint).Port
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>
        ''' Serves one client at a time. listener.Stop in Dispose makes AcceptTcpClient throw, and
        ''' the empty Catch ends the thread.
        ''' </summary>
        Private Sub Serve()
            Try
                Do
                    Using client As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = client.GetStream()
                        Dim reader As New StreamReader(s)
                        ' SMTP replies need CRLF line endings, and AutoFlush sends each reply at
                        ' once.
                        Dim writer As New StreamWriter(s) With {.AutoFlush = True, .NewLine = vbCrLf}
                        writer.WriteLine("220 test SMTP")
                        Dim mail As New Text.StringBuilder
                        Dim indata As Boolean = False
                        Do
                            Dim line As String = reader.ReadLine()
                            If line Is Nothing Then Exit Do
                            ' Data lines are collected up to the lone ".". The stored mail also
                            ' holds the earlier command lines, such as the recipient, because
                            ' these are appended before DATA.
                            If indata Then
                                If line = "." Then
                                    indata = False
                                    SyncLock Mails
                                        Mails.Add(mail.ToString)
                                    End SyncLock
                                    ' Cleared after each stored mail, so a second mail in the same
                                    ' session starts empty.
                                    mail.Clear()
                                    writer.WriteLine("250 queued")
                                Else
                                    mail.AppendLine(line)
                                End If
                            ElseIf line.StartsWith("DATA") Then
                                indata = True
                                writer.WriteLine("354 go on")
                            ElseIf line.StartsWith("QUIT") Then
                                writer.WriteLine("221 bye")
                                Exit Do
                            Else
                                ' Every other command is kept and answered 250, with no check of
                                ' what it says.
                                mail.AppendLine(line)
                                writer.WriteLine("250 ok")
                            End If
                        Loop
                    End Using
                Loop
            Catch
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class
End Class
