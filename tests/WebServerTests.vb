Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The built-in web server, started as the main window starts it and asked over loopback.
''' </summary>
Public Class WebServerTests
    Implements IDisposable, IClassFixture(Of WebServerTests.MainWindowCloser)

    ''' <summary>Closes the main window the tests share when the class is done, so that its timers
    ''' and handlers don't act on the next class's cameras; clears the abort that disposing sets.</summary>
    Public Class MainWindowCloser
        Implements IDisposable
        ''' <summary>
        ''' xUnit builds this fixture once for the class and disposes it after the class's last
        ''' test; if no test ever built the shared window, there is nothing to close.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If main Is Nothing Then Exit Sub
            ' The Dialogs helper is made before and disposed after main.Dispose, so it is alive
            ' for the whole disposal of the window.
            Using d As New Dialogs("OK")
                main.Dispose()
            End Using
            ' FormMain is cleared only while it still points at this window, so a main window set
            ' by someone else is left in place.
            If FormMain Is main Then FormMain = Nothing
            main = Nothing
            abort = False
        End Sub
    End Class

    ''' <summary>
    ''' Shared because xUnit makes a new instance for each test: New builds the window only while
    ''' this is Nothing, so all tests reuse one window, and only the fixture disposes it.
    ''' </summary>
    Private Shared main As frmMain
    ''' <summary>
    ''' Field initializers run before the body of New, so this snapshot is taken before StartUpSteps
    ''' and FormMain = main change the state; Dispose puts it back.
    ''' </summary>
    Private ReadOnly savedState As New SavedState
    ''' <summary>
    ''' Lives for the whole test, so a test can wait on it through dialogs.WaitFor; Dispose releases
    ''' it last.
    ''' </summary>
    Private ReadOnly dialogs As New Dialogs("OK")
    ''' <summary>
    ''' Picked once per test by FreePort in New; ServerOn writes it into both the port box and
    ''' config.Port.
    ''' </summary>
    Private ReadOnly port As Integer

    ''' <summary>What came back: status, head lines and body.</summary>
    Public Class Reply
        ''' <summary>
        ''' -1 when Fetch got a SocketException, otherwise the number after the first space of the
        ''' status line.
        ''' </summary>
        Public Status As Integer
        Public Head As String = ""
        ''' <summary>
        ''' Empty defaults keep Head and Text usable on a reply whose connection failed: Text then
        ''' gives "".
        ''' </summary>
        Public Body() As Byte = New Byte() {}
        Public ReadOnly Property Text() As String
            Get
                Return Encoding.UTF8.GetString(Body)
            End Get
        End Property
    End Class

    Public Sub New()
        StartUpSteps()
        If main Is Nothing Then main = New frmMain
        FormMain = main
        port = FreePort()
        config.DataDir = Path.Combine(ConfigHome, "www")
        Directory.CreateDirectory(config.DataDir)
    End Sub

    ''' <summary>
    ''' The server goes off first, then the cameras, then the saved program state comes back, so
    ''' nothing left running acts on restored values.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ServerOn(False)
        For i As Integer = 0 To fvcx.GetUpperBound(0)
            ' Only running cameras get shutdown, but every slot is cleared, so the next test's
            ' Camera or StartCamera starts from empty slots.
            If fvcx(i) IsNot Nothing AndAlso fvcx(i).cam_property.camrunning Then fvcx(i).shutdown()
            fvcx(i) = Nothing
        Next
        savedState.Restore()
        ' Restore put back the FormMain from before New; pointing it at the shared window again
        ' lets the fixture's Dispose find and clear it.
        FormMain = main
        ' Both flags go back to False so the next test's checks on them see only its own changes.
        MainReconfigured = False
        MainWriteConfig = False
        dialogs.Dispose()
    End Sub

    ''' <summary>The Web tab's port box and server check box, as a user sets them.</summary>
    Private Sub ServerOn(ByVal checked As Boolean)
        ' Port box and config are set before the check box, so the new port is in place when the
        ' box changes; WinForms raises CheckedChanged only when the value really differs, so
        ' ServerOn(False) on a server already off changes nothing.
        main.textport.Text = port.ToString
        config.Port = port
        main.CheckBoxServer.Checked = checked
    End Sub

    ''' <summary>A request over loopback; the window's messages are handled while it waits.</summary>
    Private Function Fetch(ByVal target As String, Optional ByVal password As String = Nothing, Optional ByVal form As String = Nothing) As Reply
        ' The worker thread fills this object and the loop below reads it only after the thread
        ' has ended, so no lock is needed.
        Dim reply As New Reply
        ' The socket work runs on its own thread so that this thread stays free to pump window
        ' messages while the request is under way.
        Dim t As New Thread(Sub()
                                Try
                                    Using client As New TcpClient("127.0.0.1", port)
                                        ' HTTP/1.0 without keep-alive: CopyTo below reads to the
                                        ' end of the stream, so the fetch ends only once the
                                        ' server closes the connection.
                                        Dim req As String = If(form Is Nothing, "GET ", "POST ") & target & " HTTP/1.0" & vbCrLf
                                        ' The user name is always web; for password "adm" the
                                        ' header is "Basic d2ViOmFkbQ==". An empty password still
                                        ' sends the header, while Nothing sends none.
                                        If password IsNot Nothing Then req &= "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("web:" & password)) & vbCrLf
                                        ' form.Length counts characters, which equals the byte
                                        ' count because the request is ASCII-encoded, one byte per
                                        ' character.
                                        If form IsNot Nothing Then req &= "Content-Type: application/x-www-form-urlencoded" & vbCrLf & "Content-Length: " & form.Length & vbCrLf
                                        ' The blank line ends the head; for a GET, form is Nothing
                                        ' and & turns it into an empty string, so no body is sent.
                                        Dim bytes() As Byte = Encoding.ASCII.GetBytes(req & vbCrLf & form)
                                        client.GetStream.Write(bytes, 0, bytes.Length)
                                        Dim ms As New MemoryStream
                                        client.GetStream.CopyTo(ms)
                                        Dim all() As Byte = ms.ToArray
                                        ' Code page 28591 maps each byte to exactly one character,
                                        ' so the index found below is also the byte offset into
                                        ' all.
                                        Dim text As String = Encoding.GetEncoding(28591).GetString(all)
                                        Dim headend As Integer = text.IndexOf(vbCrLf & vbCrLf)
                                        reply.Head = text.Substring(0, headend)
                                        ' A status line such as "HTTP/1.0 200 OK" splits on spaces
                                        ' into "HTTP/1.0", "200", "OK", giving 200.
                                        reply.Status = CInt(reply.Head.Split(" "c)(1))
                                        ' Adding 4 skips the CR LF CR LF; the body stays raw bytes
                                        ' so pictures are not changed by text decoding.
                                        reply.Body = all.Skip(headend + 4).ToArray
                                    End Using
                                Catch ex As SocketException
                                    ' Refused connections land here, so -1 is how the tests tell
                                    ' that nothing listens on the port.
                                    reply.Status = -1
                                End Try
                            End Sub)
        t.Start()
        ' Polls every 5 ms, handling the window's messages until the worker ends.
        While t.IsAlive
            Application.DoEvents()
            Thread.Sleep(5)
        End While
        Return reply
    End Function

    ''' <summary>A camera in fvcx(nr) with a frame in its picture memory.</summary>
    Private Function Camera(ByVal nr As Integer) As VideoCaptureForm
        ' Unlike StartCamera, no device is opened: the fields are set directly and a still frame
        ' is put in the picture memory.
        fvcx(nr) = New VideoCaptureForm
        ' camnr is private, so it is set through reflection to match the slot.
        fvcx(nr).GetType.GetField("camnr", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(fvcx(nr), nr)
        fvcx(nr).zoomer = New ImageZoomer(nr)
        fvcx(nr).cam.active = True
        fvcx(nr).cam.name = "cam" & nr
        fvcx(nr).cam.camdevice = "Test Cam-" & nr
        ' A 64x48 frame, red for camera 0 and blue for any other; the current1.jpg check tests for
        ' the blue.
        Using bmp As New Bitmap(64, 48)
            Using g As Graphics = Graphics.FromImage(bmp)
                g.Clear(If(nr = 0, Color.Red, Color.Blue))
            End Using
            fvcx(nr).PictureMemory.setimage(bmp, 80)
        End Using
        Return fvcx(nr)
    End Function

    ''' <summary>
    ''' Reads a private instance field by name; a wrong name makes GetField return Nothing and
    ''' GetValue throw NullReferenceException.
    ''' </summary>
    Private Shared Function Field(ByVal obj As Object, ByVal name As String) As Object
        Return obj.GetType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(obj)
    End Function

    <Fact>
    Public Sub ServerGoesOnAndOffAndTheSelfCheckRestartsIt()
        ServerOn(True)
        ' Testing an empty picture address says that the test failed.
        main.TabControl.SelectedTab = main.ServerPage
        ' The picture address is kept and put back so later tests see the shared window's own
        ' value.
        Dim picture As String = main.tbPURL.Text
        main.tbPURL.Text = ""
        main.ButtonTestPicture.PerformClick()
        Assert.True(dialogs.WaitFor("Picture Test|Test failed"))
        main.tbPURL.Text = picture
        Dim watch As Stopwatch = Stopwatch.StartNew
        Dim r As Reply = Fetch("/SelfTest")
        Assert.Equal(200, r.Status)
        Assert.True(watch.ElapsedMilliseconds < 1000)
        Assert.True(serverrunning)

        ' The listener dies behind the window's back; the self check finds it and starts a new one.
        CType(Field(main, "ws"), AsynchronousSocketListener).StopWebServer()
        Assert.Equal(-1, Fetch("/SelfTest").Status)
        ' Calls the self-check timer handler directly, with no sender or arguments, instead of
        ' waiting for the timer.
        main.GetType.GetMethod("TimerSelfCheck_Elapsed", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, New Object() {Nothing, Nothing})
        Assert.Equal(200, Fetch("/SelfTest").Status)

        ServerOn(False)
        Assert.False(serverrunning)
        Assert.Equal(-1, Fetch("/SelfTest").Status)
        ' Once the listener is stopped again, starting a new listener on the same port must not
        ' throw, which proves the port was released.
        CType(Field(main, "ws"), AsynchronousSocketListener).StopWebServer()
        Dim again As New TcpListener(IPAddress.Loopback, port)
        again.Start()
        again.Stop()
    End Sub

    <Fact>
    Public Sub CurrentJpgAndMjpegServeTheCamerasFrameAndSaveOnWebAccess()
        ' Camera 0 is a started device, camera 1 a still blue frame from Camera(1).
        Dim cam0 As VideoCaptureForm = StartCamera("")
        Assert.True(WaitUntil(Function() cam0.getCurrentImage IsNot Nothing))
        Dim cam1 As VideoCaptureForm = Camera(1)
        Dim savedir As String = Path.Combine(ConfigHome, "websave")
        Directory.CreateDirectory(savedir)
        If File.Exists(Path.Combine(savedir, "web.jpg")) Then File.Delete(Path.Combine(savedir, "web.jpg"))
        ' Motion settings are copied from the camera's own, so only the save settings change.
        cam0.localsave_property = New VideoCaptureForm.localsavestruc With {.active = True, .saveonwebaccess = True, .LocalSaveDir = savedir, .localsavefile = "web.jpg", .saveinterval = 3600, .motion = cam0.localsave_property.motion}
        ServerOn(True)
        ' framesSent counts frames handed out; the two JPEG requests must add exactly 2.
        Dim before As Integer = framesSent

        Dim r0 As Reply = Fetch("/current.jpg")
        Dim r1 As Reply = Fetch("/current1.jpg")

        Assert.Equal(200, r0.Status)
        Assert.Contains("Content-Type: image/jpeg", r0.Head)
        Using pic0 As New Bitmap(New MemoryStream(r0.Body)), pic1 As New Bitmap(New MemoryStream(r1.Body)), frame As Image = cam0.getCurrentImage
            Assert.Equal(frame.Size, pic0.Size)
            Assert.True(pic1.GetPixel(10, 10).B > 200 AndAlso pic1.GetPixel(10, 10).R < 60)
        End Using
        Assert.Equal(before + 2, framesSent)
        Assert.True(WaitUntil(Function() File.Exists(Path.Combine(savedir, "web.jpg"))))
        ' Slot 2 holds no camera, so its picture answers 404.
        Assert.Equal(404, Fetch("/current2.jpg").Status)

        ' /highres.jpg: a picture at the largest size the device lists.
        Dim c As VideoCaptureForm.camstruc = cam0.cam_property
        c.enablehighres = True
        cam0.cam_property = c
        Using high As New Bitmap(New MemoryStream(Fetch("/highres.jpg").Body))
            ' Entries look like "320x240x30, RGB24": Split on "x" takes "320" as the width, and
            ' the largest such width must be the picture's.
            Assert.Equal(cam0.camvideosizes.Select(Function(v) CInt(v.Split("x"c)(0))).Max, high.Width)
        End Using

        ' A motion JPEG stream stops at cam.maxmjpeg frames unless nolimit.
        cam1.cam.nolimit = False
        ' With nolimit off, the stream ends after 3 frames and the server closes the connection,
        ' which lets Fetch return.
        cam1.cam.maxmjpeg = 3
        cam1.cam.framerates = 30
        before = framesSent
        Dim stream As Reply = Fetch("/current1.mjpg")
        Assert.Contains("multipart/x-mixed-replace", stream.Head)
        ' Each frame starts with the boundary, so three frames give three matches.
        Assert.Equal(3, Regex.Matches(Encoding.GetEncoding(28591).GetString(stream.Body), "--LogiSphereFrame").Count)
        Assert.Equal(before + 3, framesSent)
    End Sub

    <Fact>
    Public Sub VideoAddressStartsTheOnDemandServerAgainForTheNextViewer()
        Dim cam As VideoCaptureForm = StartCamera("")
        Dim vs As VideoCaptureForm.vserverstruc = cam.vserver_property
        vs.vport = FreePort().ToString
        vs.vclients = "1"
        vs.vprofile = cam.vcx.GetProfileName(0)
        vs.vaudiodevice = 0
        vs.vaudiochannel = 0
        vs.vsondemand = True
        vs.active = True
        cam.vserver_property = vs
        ServerOn(True)
        ' A viewer leaves: the on-demand server stops, its port closes.
        Using viewer As New TcpClient("127.0.0.1", CInt(vs.vport))
        End Using
        Assert.True(WaitUntil(Function() Not cam.vserver_property.vserverrunning))
        ' The /video reply is the on-demand server's address on the camera's video port.
        Assert.Equal("http://127.0.0.1:" & vs.vport & "/", Fetch("/video").Text)
        ' The next viewer is taken and counted: its leaving stops the server again.
        Using viewer As New TcpClient("127.0.0.1", CInt(vs.vport))
        End Using
        Assert.True(WaitUntil(Function() Not cam.vserver_property.vserverrunning))
    End Sub

    <Fact>
    Public Sub TheSiteServesTheDataDirectory()
        File.WriteAllText(Path.Combine(config.DataDir, "page.html"), "<p><!--#include file=""part.inc""--> from <!--#echo var=""REMOTE_ADDR""--></p>")
        File.WriteAllText(Path.Combine(config.DataDir, "part.inc"), "included")
        Directory.CreateDirectory(Path.Combine(config.DataDir, "sub"))
        File.WriteAllText(Path.Combine(config.DataDir, "sub", "start.html"), "sub start")
        File.WriteAllText(Path.Combine(config.DataDir, "style.css"), "p {}")
        ' AutoDoc names the file served for a folder address, so /sub/ answers with
        ' sub/start.html.
        config.AutoDoc = "start.html"
        config.AutoSSI = True
        config.AllowCache = False
        config.LogFileActive = True
        ' The log is deleted first so the check below sees only this run's lines.
        config.LogFile = Path.Combine(ConfigHome, "access-test.log")
        If File.Exists(config.LogFile) Then File.Delete(config.LogFile)
        config.ShowOrigin = True
        ' Cleared so the later check proves the server set it from this request.
        caller_address = ""
        ServerOn(True)

        Dim page As Reply = Fetch("/page.html")
        Assert.Equal("<p>included from 127.0.0.1</p>", page.Text)
        Assert.Contains("Content-Type: text/html", page.Head)
        Assert.Contains("Cache-Control: no-cache", page.Head)
        Assert.Equal("sub start", Fetch("/sub/").Text)
        Assert.Contains("Content-Type: text/css", Fetch("/style.css").Head)
        Assert.Equal(404, Fetch("/missing.html").Status)
        ' A path that climbs out of the data folder must not be served.
        Assert.NotEqual(200, Fetch("/../config.xml").Status)
        Assert.Equal("127.0.0.1", caller_address)
        Assert.True(Logged("127.0.0.1 GET /page.html HTTP/1.0"))
        Assert.Contains("""GET /page.html HTTP/1.0"" 200 30", File.ReadAllText(config.LogFile))

        ' Changed while the server runs: the next fetch must already follow them, sending the
        ' include text unexpanded.
        config.AllowCache = True
        config.AutoSSI = False
        Dim raw As Reply = Fetch("/page.html")
        Assert.DoesNotContain("no-cache", raw.Head)
        Assert.Contains("<!--#include", raw.Text)
    End Sub

    <Fact>
    Public Sub AdminPagesChangeTheRunningCameraAndConfig()
        config.AdminPassword = "adm"
        Dim cam As VideoCaptureForm = Camera(0)
        ' The listed sizes and the input size make the admin form mark the 320x240 entry as
        ' selected.
        cam.camvideosizes = New String() {"160x120x30, RGB24", "320x240x30, RGB24"}
        cam.cam.inputvideosize = "320x240"
        MainReconfigured = False
        MainWriteConfig = False
        ServerOn(True)

        ' The admin addresses use the mixed-case word exactly as it stands.
        Dim menu As Reply = Fetch("/server-admin/rEgIsTeR?acam=00&x", "adm")
        Assert.Contains("rEgIsTeRcamClass?acam=00", menu.Text)
        Assert.Contains(">Local Save<", menu.Text)
        Assert.Contains("href=""" & config.LogiSphereURL & "/?cam=0""", menu.Text)
        Dim form As Reply = Fetch("/server-admin/rEgIsTeRcamClass?acam=00&x", "adm")
        Assert.Contains("Max motion JPEG frames", form.Text)
        Assert.Contains("name=""maxmjpeg"" size=8 maxsize=6 value=""500""", form.Text)
        Assert.Contains("<option value=""320x240x30, RGB24"" selected>", form.Text)
        Assert.Contains("type=""password"" name=""campw""", form.Text)

        ' The form is URL-encoded: + becomes a space, so name=web+cam is stored as "web cam".
        Dim posted As Reply = Fetch("/server-admin/rEgIsTeRcamClass?x", "adm", "rEgIsTeR=camClass&acam=0&permanent=on&maxmjpeg=77&nolimit=off&name=web+cam")
        Assert.Equal(200, posted.Status)
        Assert.Equal(77, cam.cam_property.maxmjpeg)
        Assert.False(cam.cam_property.nolimit)
        Assert.Equal("web cam", cam.cam_property.name)
        Assert.True(cam.Reconfigured)
        ' The camera's settings are written to its own folder, named "cam" plus the device name.
        Assert.Contains("<maxmjpeg>77</maxmjpeg>", File.ReadAllText(configdir() & "\camTest Cam-0\cam.xml"))

        ' A name with quotes and markup comes back whole in its box, as the browser reads it.
        Fetch("/server-admin/rEgIsTeRcamClass?x", "adm", "rEgIsTeR=camClass&acam=0&name=say+%22hi%22+%3Cb%3E")
        ' %22 is a quote, %3C and %3E are the angle brackets.
        Assert.Equal("say ""hi"" <b>", cam.cam_property.name)
        ' The capture stops at the first raw quote, so the stored name only comes back whole if
        ' the form escapes its quotes.
        Dim box As Match = Regex.Match(Fetch("/server-admin/rEgIsTeRcamClass?acam=00&x", "adm").Text, "name=""name"" [^>]*value=""([^""]*)""")
        Assert.Equal("say ""hi"" <b>", WebUtility.HtmlDecode(box.Groups(1).Value))

        Fetch("/server-admin/rEgIsTeRlocalsaveClass?x", "adm", "rEgIsTeR=localsaveClass&acam=0&MotionTrigger=33")
        Assert.Equal(33, cam.localsave_property.motion.MotionTrigger)

        ' acam=-1 addresses the program settings instead of a camera.
        Fetch("/server-admin/rEgIsTeRconfigClass?x", "adm", "rEgIsTeR=configClass&acam=-1&AutoDoc=home.html&AutoSSI=off")
        Assert.Equal("home.html", config.AutoDoc)
        Assert.False(config.AutoSSI)
        Assert.True(MainReconfigured)
        Assert.False(MainWriteConfig)
        ' A frame rate the camera cannot take is answered with a refusal and not stored.
        Dim refused As Reply = Fetch("/server-admin/rEgIsTeRcamClass?x", "adm", "rEgIsTeR=camClass&acam=0&framerates=99")
        Assert.Contains("Frame rate 99 refused", refused.Text)
        Assert.NotEqual(99.0, cam.cam_property.framerates)
    End Sub

    <Fact>
    Public Sub OutputSizeSetInTheAdminPagesSizesThePictures()
        config.AdminPassword = "adm"
        Dim cam As VideoCaptureForm = StartCamera("")
        ServerOn(True)
        Fetch("/server-admin/rEgIsTeRcamClass?x", "adm", "rEgIsTeR=camClass&acam=0&outputsize=160x120")
        Assert.Equal("160x120", cam.cam_property.outputsize)
        ' The frame timer's next picture has the new size.
        Dim size As Size
        ' Fetches the current picture again and again for up to 5 s until it has the new size; the
        ' last size seen is checked below, so a failure shows it.
        WaitUntil(Function()
                      Using pic As New Bitmap(New MemoryStream(Fetch("/current.jpg").Body))
                          size = pic.Size
                      End Using
                      Return size = New Size(160, 120)
                  End Function, 5000)
        Assert.Equal(New Size(160, 120), size)
    End Sub

    <Fact>
    Public Sub CommandsProxiesAndChatAnswerOnTheirAddresses()
        ' The tables are cloned so that the Finally block can copy the original entries back into
        ' the same arrays.
        Dim keep() As frmMain.CommandEntry = CType(CurrentCommands.Clone, frmMain.CommandEntry())
        Dim keepProxies() As frmMain.ProxyEntry = CType(CurrentProxies.Clone, frmMain.ProxyEntry())
        Try
            ' One command's address has no leading slash and the other has one; both are reached
            ' as /say and /page.
            CurrentCommands(0) = New frmMain.CommandEntry With {.name = "say", .address = "say", .command = "echo", .parameter = "hello <b>web</b>", .show = "Text"}
            CurrentCommands(1) = New frmMain.CommandEntry With {.name = "page", .address = "/page", .command = "echo", .parameter = "<b>page</b>", .show = "Html"}
            ' The proxy relays to this server's own /SelfTest, whose body is OK.
            CurrentProxies(0) = New frmMain.ProxyEntry With {.name = "self", .address = "relay", .URL = "http://127.0.0.1:" & port & "/SelfTest"}
            ServerOn(True)
            Dim text As Reply = Fetch("/say")
            Assert.Equal("hello <b>web</b>", text.Text.Trim)
            Assert.Contains("Content-Type: text/plain", text.Head)
            Assert.Contains("Content-Type: text/html", Fetch("/page").Head)
            Assert.Equal("OK", Fetch("/relay").Text)

            ' Without a chat window the chat address answers 404.
            Assert.Equal(404, Fetch("/chat?user=bob&message=hi").Status)
            config.ChatPopUp = False
            chat = New frmChat
            Dim said As Reply = Fetch("/chat?user=bob&message=hello+there")
            Assert.Contains("bob: hello there", said.Text)
            Assert.Contains(frmChat.users.Cast(Of frmChat.ChatUserEntry), Function(u) u.user = "bob")
        Finally
            ' Runs even when a check fails, so the next test sees the original commands and
            ' proxies and no chat window.
            If chat IsNot Nothing Then chat.Dispose()
            chat = Nothing
            Array.Copy(keep, CurrentCommands, keep.Length)
            Array.Copy(keepProxies, CurrentProxies, keepProxies.Length)
        End Try
    End Sub

    <Fact>
    Public Sub PanTiltHighresAndScreen()
        Dim cam As VideoCaptureForm = Camera(0)
        ServerOn(True)
        ' With pan and tilt off, the ptz address answers 404.
        Assert.Equal(404, Fetch("/ptz?cam=0&move=left").Status)
        cam.ptz.active = True
        Dim m As New mover(0, False)
        ' The mover is put into the camera's private field so its queue can be read after the
        ' requests.
        cam.GetType.GetField("mover", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(cam, m)
        Assert.Equal(200, Fetch("/ptz?cam=0&move=left-2").Status)
        Assert.Equal(200, Fetch("/ptz?cam=0&move=pos-10,-20").Status)
        ' A move outside the known forms gets 400 and is not queued: the queue holds exactly the
        ' two accepted moves.
        Assert.Equal(400, Fetch("/ptz?cam=0&move=rm+-rf").Status)
        Assert.Equal(New String() {"left-2", "pos-10,-20"}, m.movequeue.ToArray.Cast(Of mover.movestruc).Select(Function(x) x.move).ToArray)

        Assert.Equal(404, Fetch("/highres.jpg").Status)
        Assert.Equal(404, Fetch("/screen.jpg").Status)
        ' The screen picture answers 404 until PublicScreen is on.
        config.PublicScreen = True
        Dim shotreply As Reply = Fetch("/screen.jpg")
        Assert.Equal(200, shotreply.Status)
        Using shot As New Bitmap(New MemoryStream(shotreply.Body))
            Assert.Equal(Screen.PrimaryScreen.Bounds.Width, shot.Width)
        End Using

    End Sub

    <Fact>
    Public Sub EachPartAsksForItsOwnPassword()
        ' Pan and tilt are switched on so the ptz address reaches the password check instead of a
        ' 404.
        Camera(0).ptz.active = True
        config.ServerProtected = True
        config.ServerPassword = "srv"
        config.CameraPassword = "cam"
        config.ScreenPassword = "scr"
        config.ReplayPassword = "rep"
        config.PTZPassword = "ptz"
        config.AdminPassword = ""
        config.PublicScreen = True
        ServerOn(True)
        Assert.Equal(200, Fetch("/SelfTest").Status)
        ' With no admin password set, the admin pages are refused with 403, even to a request that
        ' sends one.
        Assert.Equal(403, Fetch("/server-admin", "").Status)
        config.AdminPassword = "adm"
        Dim parts As New Dictionary(Of String, String) From {{"/", "srv"}, {"/current.jpg", "cam"}, {"/screen.jpg", "scr"}, {"/replay0.mjpg", "rep"}, {"/ptz?cam=0&move=home", "ptz"}, {"/server-admin", "adm"}}
        For Each part In parts
            Dim none As Reply = Fetch(part.Key)
            Assert.Equal(401, none.Status)
            Assert.Contains("WWW-Authenticate: Basic", none.Head)
            ' A wrong password, the server password plus the part's, must still get 401.
            Assert.Equal(401, Fetch(part.Key, "srv" & part.Value).Status)
            ' The part's own password gets past the check; the answer may still be something other
            ' than 200.
            Assert.NotEqual(401, Fetch(part.Key, part.Value).Status)
        Next
        config.ServerProtected = False
        ' With the server no longer protected, the camera picture needs no password, but the admin
        ' pages still do.
        Assert.NotEqual(401, Fetch("/current.jpg").Status)
        Assert.Equal(401, Fetch("/server-admin").Status)
    End Sub
End Class
