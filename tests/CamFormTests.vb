Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading

''' <summary>
''' The camera settings window (frmCamForm) with its pan/tilt, video server and web video parts, run
''' on camera 0 as frmMain sets one up.
''' </summary>
Public Class CamFormTests
    Implements IDisposable

    Private Shared tpdone As Boolean = False
    Private ReadOnly dialogs As New Dialogs("Yes")
    Private form As frmCamForm
    Private ReadOnly savedState As New SavedState
    Private ReadOnly oldconfigured As frmMain.camentry = configured(0)
    Private mainwindow As frmMain

    Public Sub New()
        StartUpSteps()
        If Not tpdone Then frmMain.init_tp_devices()
        tpdone = True
    End Sub

    ''' <summary>Camera 0 on device (the first capture device for ""), as a configured camera of the main window.</summary>
    Private Function NewCamera(ByVal device As String, Optional ByVal fresh As Boolean = True) As String
        fvcx(0) = New VideoCaptureForm
        fvcx(0).getDeviceList(devicelist)
        If device = "" Then device = devicelist(0)
        Dim dir As String = configdir() & "\cam" & device
        If fresh AndAlso Directory.Exists(dir) Then Directory.Delete(dir, True)
        Assert.True(fvcx(0).setDevice(device, 0, 0))
        WaitUntil(Function() fvcx(0).zoomer IsNot Nothing AndAlso fvcx(0).ptzStatus() = "idle")
        Thread.Sleep(300)
        configured(0).device = device
        configured(0).fvcxnr = 0
        Return device
    End Function

    Private Sub OpenForm(ByVal device As String)
        form = New frmCamForm(device, 0)
        form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>Runs the form's own (private) handler for an event of sender.</summary>
    Private Shared Sub Handler(ByVal target As Object, ByVal name As String, ByVal sender As Object, Optional ByVal e As EventArgs = Nothing)
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).Invoke(target, {sender, If(e, EventArgs.Empty)})
    End Sub

    ''' <summary>A mouse press on box at (fx, fy) of its size; the handler reads the cursor position.</summary>
    Private Shared Sub PressAt(ByVal box As Control, ByVal fx As Double, ByVal fy As Double)
        Dim pt As New Point(CInt(box.Width * fx), CInt(box.Height * fy))
        Dim screen As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        Dim target As Point = box.PointToScreen(pt)
        If Not screen.Contains(target) Then
            Dim f As Form = box.FindForm
            f.Location = New Point(f.Left - Math.Max(0, target.X - screen.Width + box.Width), f.Top - Math.Max(0, target.Y - screen.Height + box.Height))
        End If
        Assert.True(WaitUntil(Function()
                                Cursor.Position = box.PointToScreen(pt)
                                Return box.PointToClient(Cursor.Position) = pt
                            End Function))
        GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(box, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
    End Sub

    Private Shared Sub AssertHead(ByVal at As Func(Of Boolean))
        Dim h As Integer = CamControl.OpenDevice(CamControl.HeadPath)
        Assert.True(WaitUntil(at), "head at " & CamControl.LMReadPan(h) & "," & CamControl.LMReadTilt(h) & " zoom " & CamControl.LMReadZoom(h) & " " & fvcx(0).ptzStatus())
    End Sub

    Private Shared Function HeadAt(ByVal pan As Integer, ByVal tilt As Integer) As Boolean
        Dim h As Integer = CamControl.OpenDevice(CamControl.HeadPath)
        Return CamControl.LSBusy(h) = 0 AndAlso CamControl.LMReadPan(h) = pan AndAlso CamControl.LMReadTilt(h) = tilt AndAlso fvcx(0).ptzStatus() = "idle"
    End Function

    <Fact>
    Public Sub SettingsOpenFromTheMainWindowAreUsedAndSaved()
        NewCamera(WebVideoDeviceName)
        mainwindow = New frmMain
        FormMain = mainwindow
        FormMain.currentcamnr = 0
        Click(FormMain.ButtonDevice)
        form = Application.OpenForms.OfType(Of frmCamForm).Single

        Dim size As String = form.ComboBoxVoutputsize.Items.Cast(Of String).First(Function(x) x <> fvcx(0).cam_property.outputsize)
        form.ComboBoxVoutputsize.SelectedItem = size
        form.FrameRate.Text = "0.5"
        Handler(form, "framerate_leaving", form.FrameRate)
        ' A recording rate out of range is refused when its box is left: the box and the setting keep the stored rate.
        Dim rate As Integer = fvcx(0).videosave_property.svframerate
        form.TextBoxVideoCaptureRate.Text = "50"
        Handler(form, "framerate_leaving", form.TextBoxVideoCaptureRate)
        Handler(form, "TextBoxVideoCaptureRate_validated", form.TextBoxVideoCaptureRate)
        Assert.True(dialogs.WaitFor("Frame Rate"))
        Assert.Equal(rate, fvcx(0).videosave_property.svframerate)
        Assert.Equal(CStr(rate), form.TextBoxVideoCaptureRate.Text.Trim)
        form.TextBoxName.Text = "Garden"
        Handler(form, "TextBoxName_validate", form.TextBoxName, New CancelEventArgs)
        form.HScrollBarQuality.Value = 70
        form.CheckBoxEnableHighres.Checked = True

        Dim cam As VideoCaptureForm.camstruc = fvcx(0).cam_property
        Assert.Equal(size, cam.outputsize)
        Assert.Equal(2000.0, fvcx(0).TimerGrabFrame.Interval)
        Assert.Equal(0.5, fvcx(0).vcx.CaptureRate)
        Assert.Equal("Garden", fvcx(0).camName)
        Assert.Equal(70, cam.videoquality)
        Assert.True(cam.enablehighres)

        Click(form.ButtonSaveDevices)
        Dim saved As VideoCaptureForm.camstruc = Nothing
        saved = CType(ReadConfig(saved, configdir() & "\camWeb Video\cam.xml", ""), VideoCaptureForm.camstruc)
        Assert.Equal("Garden", saved.name)
        Assert.Equal(0.5, saved.framerates)
        Assert.Equal(size, saved.outputsize)

        form.HScrollBarQuality.Value = 40
        form.Close()
        Assert.True(dialogs.WaitFor("Save settings?"))
        saved = CType(ReadConfig(saved, configdir() & "\camWeb Video\cam.xml", ""), VideoCaptureForm.camstruc)
        Assert.Equal(40, saved.videoquality)
    End Sub

    <Fact>
    Public Sub PanTiltHeadFollowsClicksZoomsAndRestoresItsPosition()
        NewCamera(PTZOnlyDeviceName)
        OpenForm(PTZOnlyDeviceName)
        form.ComboBoxSphere.SelectedItem = "Logitech PTZ-1"
        form.CheckBoxSphere.Checked = True
        Assert.True(fvcx(0).ptz_property.active)
        AssertHead(Function() HeadAt(0, 0))

        PressAt(form.PictureBoxAim, 0.75, 0.25)
        AssertHead(Function() HeadAt(50, 50))
        form.TabControl.SelectedTab = form.PTZ
        Assert.True(WaitUntil(Function() form.LabelHorizt.Text = " 50" AndAlso form.LabelVertt.Text = " 50"))
        Using b As New Bitmap(200, 100), g As Graphics = Graphics.FromImage(b)
            utils.DrawPTZRect(0, g, 200, 100, 6)
            Assert.Equal(Color.Red.ToArgb, b.GetPixel(153, 25).ToArgb)
            Assert.Equal(0, b.GetPixel(100, 50).ToArgb)
        End Using

        Click(form.ButtonSaveCamPos)
        form.CheckBoxRestorePos.Checked = True
        Click(form.ButtonSave)
        PressAt(form.PictureBoxAim, 0.5, 0.5)
        AssertHead(Function() HeadAt(0, 0))

        form.CheckBoxDriverZoom.Checked = True
        Click(form.ButtonZoomIn)
        Dim h As Integer = CamControl.OpenDevice(CamControl.HeadPath)
        AssertHead(Function() CamControl.LMReadZoom(h) = 60)
        Click(form.ButtonZoomOut)
        AssertHead(Function() CamControl.LMReadZoom(h) = 50)
        fvcx(0).ptzEnqueue("pos-50,-50,20", 0)
        AssertHead(Function() HeadAt(50, -50) AndAlso CamControl.LMReadZoom(h) = 70)
        ' Two positions asked in quick succession, as /ptz?move=pos-... asks them: the head goes
        ' there once and is idle after.
        fvcx(0).ptzEnqueue("pos--50,-50")
        fvcx(0).ptzEnqueue("pos--50,-50")
        AssertHead(Function() HeadAt(-50, -50))

        ' The next start opens the head and moves it to the saved position.
        form.Close()
        form = Nothing
        fvcx(0).shutdown()
        Assert.False(fvcx(0).ptz_property.active)
        fvcx(0).Dispose()
        NewCamera(PTZOnlyDeviceName, False)
        Assert.True(fvcx(0).ptz_property.active)
        AssertHead(Function() HeadAt(50, 50))
    End Sub

    <Fact>
    Public Sub VideoServerOptionsStartABroadcastThatCountsItsClients()
        Dim device As String = NewCamera("")
        OpenForm(device)
        form.CheckBoxCam.Checked = True
        Assert.True(WaitUntil(Function() fvcx(0).cam_property.camrunning))
        Dim port As Integer = FreePort()
        form.BeginInvoke(Sub()
                             Dim dlg = Application.OpenForms.OfType(Of frmVSOptions).Single
                             dlg.TextBoxVserverPort.Text = port.ToString
                             Handler(dlg, "TextBoxVserverPort_validate", dlg.TextBoxVserverPort, New CancelEventArgs)
                             dlg.TextBoxMaxClients.Text = "1"
                             Handler(dlg, "TextBoxMaxClients_Leave", dlg.TextBoxMaxClients)
                             dlg.ComboBoxVprofile.SelectedIndex = 0
                             dlg.ComboBoxAudio.SelectedIndex = 1
                             dlg.ComboBoxAudioC.SelectedIndex = 0
                             dlg.ButtonCancel.PerformClick()
                         End Sub)
        Click(form.ButtonConfigureVServer)
        Dim vs As VideoCaptureForm.vserverstruc = fvcx(0).vserver_property
        Assert.Equal({port.ToString, "1", fvcx(0).vcx.GetProfileName(0)}, {vs.vport, vs.vclients, vs.vprofile})
        Assert.Equal({0, 0}, {vs.vaudiodevice, vs.vaudiochannel})

        Assert.True(WaitUntil(Function() form.CheckBoxVserver.Enabled))
        form.CheckBoxVserver.Checked = True
        Assert.True(fvcx(0).vserver_property.vserverrunning)
        Assert.False(form.ButtonRecording.Enabled)
        Using viewer As New Net.Sockets.TcpClient("127.0.0.1", port)
            Assert.True(WaitUntil(Function() Logged("requested videostream " & device & ": 1 client active")))
            Using second As New Net.Sockets.TcpClient("127.0.0.1", port) With {.ReceiveTimeout = 5000}
                Assert.Equal(0, second.GetStream.Read(New Byte(0) {}, 0, 1))
            End Using
            Assert.False(Logged("2 clients"))
        End Using
        Assert.True(WaitUntil(Function() Logged("ended videostream " & device & ": video server idle")))

        form.CheckBoxVserver.Checked = False
        Assert.True(WaitUntil(Function() Not fvcx(0).vserver_property.vserverrunning))
        Dim again As New Net.Sockets.TcpListener(Net.IPAddress.Any, port)
        again.Start()
        again.Stop()
        Assert.False(fvcx(0).vserver_property.active)

        ' Saved switched on with the first profile, the server starts with the camera at the next start.
        form.CheckBoxVserver.Checked = True
        Assert.True(fvcx(0).vserver_property.vserverrunning)
        Click(form.ButtonSaveDevices)
        form.Close()
        form = Nothing
        fvcx(0).shutdown()
        fvcx(0).Dispose()
        NewCamera(device, False)
        Assert.True(WaitUntil(Function() fvcx(0).vserver_property.vserverrunning))
    End Sub

    <Fact>
    Public Sub WebVideoCameraTakesItsFramesFromTheUrl()
        Dim served As New Bitmap(64, 48)
        Using g As Graphics = Graphics.FromImage(served)
            g.Clear(Color.Blue)
        End Using
        Dim jpeg As New MemoryStream
        served.Save(jpeg, Imaging.ImageFormat.Jpeg)
        Dim port As Integer = FreePort()
        Dim server As New Net.HttpListener
        server.Prefixes.Add("http://127.0.0.1:" & port & "/")
        server.Start()
        server.BeginGetContext(AddressOf ServeJpeg, New Object() {server, jpeg.ToArray})
        Try
            NewCamera(WebVideoDeviceName)
            OpenForm(WebVideoDeviceName)
            Dim url As String = "http://127.0.0.1:" & port & "/snap.jpg"
            form.BeginInvoke(Sub()
                                 Dim dlg = Application.OpenForms.OfType(Of frmWebVideoURL).Single
                                 dlg.TextBoxURL.Text = url
                                 dlg.TextBoxUser.Text = "joe"
                                 dlg.TextBoxPassword.Text = "secret"
                                 dlg.ButtonOK.PerformClick()
                             End Sub)
            Click(form.ButtonURL)
            Dim cam As VideoCaptureForm.camstruc = fvcx(0).cam_property
            Assert.Equal({url, "joe", "secret"}, {cam.camurl, cam.camuser, cam.campw})
            Assert.Equal("http://joe:secret@127.0.0.1:" & port & "/snap.jpg", fvcx(0).vcx.VideoSourceURL)
            Assert.Equal(-2, fvcx(0).vcx.VideoDeviceIndex)

            ' The close box leaves the settings as they were.
            form.BeginInvoke(Sub() Application.OpenForms.OfType(Of frmWebVideoURL).Single.Close())
            Click(form.ButtonURL)
            Assert.Empty(Application.OpenForms.OfType(Of frmWebVideoURL))
            Assert.Equal(url, fvcx(0).cam_property.camurl)

            ' A second click while the dialog is open waits for the same dialog; both clicks end when it closes.
            form.BeginInvoke(Sub() Click(form.ButtonURL))
            form.BeginInvoke(Sub() Application.OpenForms.OfType(Of frmWebVideoURL).Single.Close())
            Click(form.ButtonURL)
            Assert.Empty(Application.OpenForms.OfType(Of frmWebVideoURL))

            ' A network camera is limited to 1 frame per second.
            form.FrameRate.Text = "2"
            Handler(form, "framerate_leaving", form.FrameRate)
            Assert.True(dialogs.WaitFor("Frame Rate"))

            form.CheckBoxCam.Checked = True
            Assert.True(WaitUntil(Function() fvcx(0).getCurrentImage IsNot Nothing, 10000))
            Using frame As New Bitmap(fvcx(0).getCurrentImage)
                Dim c As Color = frame.GetPixel(frame.Width \ 2, frame.Height \ 2)
                Assert.True(c.B > 200 AndAlso c.R < 50, c.ToString)
            End Using
        Finally
            form.CheckBoxCam.Checked = False
            server.Close()
        End Try
    End Sub

    Private Shared Sub ServeJpeg(ByVal ar As IAsyncResult)
        Dim state() As Object = CType(ar.AsyncState, Object())
        Dim server As Net.HttpListener = CType(state(0), Net.HttpListener)
        Try
            Dim ctx As Net.HttpListenerContext = server.EndGetContext(ar)
            server.BeginGetContext(AddressOf ServeJpeg, state)
            Dim body() As Byte = CType(state(1), Byte())
            ctx.Response.ContentType = "image/jpeg"
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If form IsNot Nothing Then
                fvcx(0).settingschanged = False
                form.Close()
                form.Dispose()
            End If
            If mainwindow IsNot Nothing Then mainwindow.Dispose()
            fvcx(0).shutdown()
            fvcx(0).Dispose()
        Finally
            ' The settings the test saved for its device, which another class's new camera would read.
            If configured(0).device > "" AndAlso Directory.Exists(configdir() & "\cam" & configured(0).device) Then Directory.Delete(configdir() & "\cam" & configured(0).device, True)
            fvcx(0) = Nothing
            configured(0) = oldconfigured
            savedState.Restore()
            dialogs.Dispose()
        End Try
    End Sub
End Class
