Imports System.Drawing.Imaging
Imports System.Net
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The capture pipeline: cameras made as myinit makes them (New VideoCaptureForm, setDevice),
''' switched on through cam_property, frames stepped with the frame timer's own step.
''' </summary>
Public Class CaptureTests
    Implements IDisposable

    Private ReadOnly d As New Dialogs("OK")
    Private cam As VideoCaptureForm
    Private server As PictureServer
    Private ReadOnly savedState As New SavedState
    Private ReadOnly oldmyinitdone As Boolean = myinitdone

    Private Delegate Sub CamChange(ByRef c As VideoCaptureForm.camstruc)

    ''' <summary>Camera 0 on a generated device, or on a URL camera when url is given.</summary>
    Private Function StartCamera(ByVal url As String, ByVal change As CamChange) As VideoCaptureForm
        StartUpSteps()
        ' No main window here: the frame timer waits for its init (a main window of another test
        ' sets it), so only the test steps the frames.
        myinitdone = False
        cam = TestEnvironment.StartCamera(If(url = "", "", WebVideoDeviceName), True)
        Dim c As VideoCaptureForm.camstruc = cam.cam_property
        c.camurl = url
        c.active = True
        change(c)
        cam.cam_property = c
        Assert.True(cam.cam_property.camrunning)
        Return cam
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If cam IsNot Nothing Then
            cam.ptz.active = False
            cam.shutdown()
            fvcx(0) = Nothing
        End If
        If server IsNot Nothing Then server.Dispose()
        savedState.Restore()
        myinitdone = oldmyinitdone
        d.Dispose()
    End Sub

    Private Shared Function Decode(ByVal jpeg As Byte()) As Bitmap
        Assert.Equal(New Byte() {&HFF, &HD8}, jpeg.Take(2).ToArray)
        Using ms As New MemoryStream(jpeg)
            Return New Bitmap(Image.FromStream(ms))
        End Using
    End Function

    ''' <summary>Mean brightness difference (0-255) of two pictures within r.</summary>
    Private Shared Function Difference(ByVal a As Image, ByVal b As Image, ByVal r As Rectangle) As Double
        Dim ba As New Bitmap(a), bb As New Bitmap(b), sum As Double = 0
        For y As Integer = r.Top To r.Bottom - 1 Step 2
            For x As Integer = r.Left To r.Right - 1 Step 2
                sum += Math.Abs(ba.GetPixel(x, y).GetBrightness - bb.GetPixel(x, y).GetBrightness) * 255
            Next
        Next
        Return sum / (r.Width * r.Height / 4)
    End Function

    <Fact>
    Public Sub StartedCameraServesZoomedFramesOfTheOutputSize()
        StartCamera("", Sub(ByRef c As VideoCaptureForm.camstruc)
                            c.inputvideosize = "640x480x30, RGB24"
                            c.outputsize = "320x240"
                        End Sub)
        Assert.Equal(640, cam.vcx.VideoWidth)
        Assert.Equal(1, cam.vcx.ColorFormat)   ' RGB24, the format named in inputvideosize

        Dim first As Bitmap = Decode(cam.getpicturestring("web", False))
        Assert.Equal(New Size(320, 240), first.Size)
        Thread.Sleep(1100)
        cam.TimerGrabFrame_doit("test")
        Dim second As Bitmap = Decode(cam.PictureMemory.getbytes)
        Assert.Equal(New Size(320, 240), second.Size)
        Assert.True(Difference(first, second, New Rectangle(0, 0, 320, 240)) > 1)
        Assert.Equal(New Size(160, 120), Decode(cam.getpicturestring("web", 160, 120, False)).Size)
    End Sub

    <Fact>
    Public Sub MotionLevelIsAboveTheTriggerOnlyWhenThePictureChanges()
        server = New PictureServer(Color.Gray)
        StartCamera(server.Url, Sub(ByRef c As VideoCaptureForm.camstruc) c.framerates = 5)
        Dim ls As VideoCaptureForm.localsavestruc = cam.localsave_property
        ls.active = True
        ls.saveinterval = 3600
        ls.LocalSaveDir = ConfigHome
        ls.motion.motioncheck = True
        ls.motion.AutoTrigger = False
        ls.motion.MotionIgnoreFirst = 0
        cam.localsave_property = ls
        Dim trigger As Integer = cam.localsave_property.motion.MotionTrigger

        cam.TimerGrabFrame_doit("test")
        Thread.Sleep(600)
        cam.TimerGrabFrame_doit("test")
        Assert.True(cam.DetectMotion(False) < trigger)
        Assert.Equal(0, cam.motionpiclocalsave.motionlevel)

        server.Picture = PictureServer.Jpeg(Color.White, Color.White)
        Thread.Sleep(600)
        cam.TimerGrabFrame_doit("test")
        Assert.True(cam.DetectMotion(False) >= trigger)
        Assert.True(cam.motionpiclocalsave.motionlevel >= trigger)
        Assert.NotNull(cam.motionpiclocalsave.image)
        ls.active = False
        cam.localsave_property = ls
    End Sub

    <Fact>
    Public Sub UrlCameraWhoseSourceStopsAnsweringIsSwitchedOff()
        server = New PictureServer(Color.Gray)
        StartCamera(server.Url, Sub(ByRef c As VideoCaptureForm.camstruc) c.framerates = 5)
        Assert.NotEqual(IntPtr.Zero, cam.vcx.Handle)    ' the control's events come through its window
        server.Dispose()
        server = Nothing
        For i As Integer = 1 To 3
            Thread.Sleep(250)
            cam.PictureMemory.read = True
            cam.TimerGrabFrame_doit("test")
        Next
        Application.DoEvents()
        Assert.False(cam.cam_property.active Or cam.cam_property.camrunning)
        Assert.True(Logged("Device lost"))
    End Sub

    <Fact>
    Public Sub CaptionFromTheDialogIsOnServedAndSavedPictures()
        StartCamera("", Sub(ByRef c As VideoCaptureForm.camstruc) c.framerates = 1)
        Dim dialog As New frmCaption(cam.getCurrentImage, 0)
        dialog.Show()
        dialog.CheckBoxActive.Checked = True
        dialog.TextBoxText.Text = "Front door"
        dialog.ComboBoxPosition.SelectedItem = "TopLeft"
        dialog.NumericUpDownSize.Value = 10
        dialog.CheckBoxDateShow.Checked = True
        dialog.CheckBoxTransparent.Checked = False
        dialog.ButtonOK.PerformClick()
        Assert.False(cam.CaptionInfo_property.Preview)
        Assert.True(cam.settingschanged)

        cam.PictureMemory.read = True
        cam.TimerGrabFrame_doit("test")
        Dim plain As Image = cam.getCurrentImage
        Dim served As Image = cam.PictureMemory.getimage
        Assert.True(Difference(plain, served, New Rectangle(0, 0, 100, 24)) > 20)
        Assert.True(Difference(plain, served, New Rectangle(160, 200, 160, 40)) < 1)

        Dim ls As VideoCaptureForm.localsavestruc = cam.localsave_property
        ls.active = True
        ls.saveinterval = 3600
        ls.SaveCaption = True
        ls.LocalSaveTimeFile = False
        ls.localsavefile = "saved"
        ls.LocalSaveDir = ConfigHome
        cam.localsave_property = ls
        cam.localsaverwork()
        Using saved As Bitmap = Decode(File.ReadAllBytes(Path.Combine(ConfigHome, "saved.jpg")))
            Assert.True(Difference(plain, saved, New Rectangle(0, 0, 100, 24)) > 20)
        End Using
        ls.active = False
        cam.localsave_property = ls
    End Sub

    <Fact>
    Public Sub HighResPictureIsTakenAtTheLargestSizeAndTheSizeRestored()
        StartCamera("", Sub(ByRef c As VideoCaptureForm.camstruc) c.enablehighres = True)
        Dim highres As Bitmap = Decode(cam.maximgbytes())
        Assert.Equal(New Size(1280, 960), highres.Size)
        Assert.Equal(320, cam.vcx.VideoWidth)
        Assert.Equal("320x240", cam.cam_property.outputsize)
        cam.TimerGrabFrame_doit("test")
        Assert.Equal(New Size(320, 240), Decode(cam.PictureMemory.getbytes).Size)
    End Sub

    <Fact>
    Public Sub FollowMotionQueuesAMoveTowardTheChange()
        server = New PictureServer(Color.Gray)
        StartCamera(server.Url, Sub(ByRef c As VideoCaptureForm.camstruc) c.framerates = 5)
        cam.ptz.active = True          ' as an opened head reports
        cam.ptz.followMotion = True
        cam.TimerGrabFrame_doit("test")
        Dim pictures() As Image = CType(GetType(VideoCaptureForm).GetField("fm_im", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cam), Image())
        Assert.True(WaitUntil(Function() pictures(0) IsNot Nothing))   ' the first picture is kept
        server.Picture = PictureServer.Jpeg(Color.Gray, Color.White)   ' white at the upper right
        Thread.Sleep(1100)
        cam.TimerGrabFrame_doit("test")
        Assert.True(WaitUntil(Function() cam.ptzqueuecount() > 0))

        Dim mover As mover = CType(GetType(VideoCaptureForm).GetField("mover", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(cam), mover)
        Dim move As String = CType(mover.movequeue.Peek, mover.movestruc).move
        Dim xy() As String = move.Replace("pos-", "").Split(","c)
        Assert.StartsWith("pos-", move)
        Assert.True(CInt(xy(0)) > 0 And CInt(xy(1)) > 0, move)
    End Sub

    <Fact>
    Public Sub CameraSettingsFilesAreWrittenAndReadBack()
        StartCamera("", Sub(ByRef c As VideoCaptureForm.camstruc)
                            c.name = "Garden"
                            c.outputsize = "640x480"
                            c.framerates = 2.5
                        End Sub)
        cam.ptz.devicename = "Logitech PTZ"
        cam.vserver.vport = "8123"
        cam.ftp.ftphost = "ftp.test"
        cam.localsave.LocalSaveDir = "/pictures"
        cam.videosave.svfilename = "garden.avi"
        cam.write_config()
        For Each f As String In {"cam", "ptz", "vserver", "ftp", "localsave", "videosave", "caption"}
            Assert.True(File.Exists(configdir() & "/cam" & cam.cam.camdevice & "/" & f & ".xml"), f)
        Next

        Dim again As New VideoCaptureForm
        again.cam.camdevice = cam.cam.camdevice
        again.read_config()
        Assert.Equal("Garden", again.cam.name)
        Assert.Equal("640x480", again.cam.outputsize)
        Assert.Equal(2.5, again.cam.framerates)
        Assert.True(again.cam.active)
        Assert.False(again.cam.camrunning)     ' running state is never taken from a file
        Assert.Equal("Logitech PTZ", again.ptz.devicename)
        Assert.Equal("8123", again.vserver.vport)
        Assert.Equal("ftp.test", again.ftp.ftphost)
        Assert.Equal("/pictures", again.localsave.LocalSaveDir)
        Assert.Equal("garden.avi", again.videosave.svfilename)
    End Sub

    ''' <summary>A URL camera on loopback: serves Picture as image/jpeg.</summary>
    Private Class PictureServer
        Implements IDisposable
        Public Picture As Byte()
        Public ReadOnly Url As String
        Private ReadOnly listener As New HttpListener

        Public Sub New(ByVal colour As Color)
            Picture = Jpeg(colour, colour)
            Dim port As Integer = FreePort()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Url = "http://127.0.0.1:" & port & "/cam.jpg"
            Dim t As New Thread(AddressOf Serve)
            t.IsBackground = True
            t.Start()
        End Sub

        ''' <summary>A 320x240 JPEG of colour with a 120x80 block of corner at its upper right.</summary>
        Public Shared Function Jpeg(ByVal colour As Color, ByVal corner As Color) As Byte()
            Using bm As New Bitmap(320, 240), g As Graphics = Graphics.FromImage(bm), ms As New MemoryStream
                g.Clear(colour)
                Using b As New SolidBrush(corner)
                    g.FillRectangle(b, 200, 0, 120, 80)
                End Using
                bm.Save(ms, ImageFormat.Jpeg)
                Return ms.ToArray
            End Using
        End Function

        Private Sub Serve()
            Try
                While listener.IsListening
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim b As Byte() = Picture
                    context.Response.ContentType = "image/jpeg"
                    context.Response.ContentLength64 = b.Length
                    context.Response.OutputStream.Write(b, 0, b.Length)
                    context.Response.Close()
                End While
            Catch
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Close()
        End Sub
    End Class
End Class
