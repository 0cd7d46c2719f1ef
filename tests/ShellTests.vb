Imports System.Reflection
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The main window and the application shell: each job through frmMain's own handlers,
''' started as RunApplication starts it behind its expiry check.
''' </summary>
Public Class ShellTests
    Implements IDisposable

    ' Program state the tests change, put back after each one.
    Private Shared current As frmMain
    ''' <summary>
    ''' Runs at field initialization. It switches to the program's own config folder first, so the
    ''' saved bytes are that folder's config.xml, or Nothing if none exists yet.
    ''' </summary>
    Private ReadOnly configfile As String = OwnConfigFile()
    Private ReadOnly savedfile As Byte() = If(File.Exists(configfile), File.ReadAllBytes(configfile), Nothing)
    Private ReadOnly savedState As New SavedState
    ''' <summary>
    ''' Shallow copies taken before the test. Dispose copies them back element by element into the
    ''' same arrays, so code holding those arrays sees the restored entries.
    ''' </summary>
    Private ReadOnly savedconfigured As frmMain.camentry() = CType(configured.Clone, frmMain.camentry())
    Private ReadOnly savedcommands As frmMain.CommandEntry() = CType(CurrentCommands.Clone, frmMain.CommandEntry())
    Private ReadOnly savedproxies As frmMain.ProxyEntry() = CType(CurrentProxies.Clone, frmMain.ProxyEntry())
    Private ReadOnly savedstarted As Boolean = started

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A test that failed leaves its window open: closing it validates the focused box, which may ask.
        If current IsNot Nothing Then
            Using d As New Dialogs("OK")
                CloseMain(current)
            End Using
        End If
        ' Puts back the earlier config.xml, or removes it if there was none before.
        If savedfile Is Nothing Then File.Delete(configfile) Else File.WriteAllBytes(configfile, savedfile)
        savedState.Restore()
        Array.Copy(savedconfigured, configured, configured.Length)
        Array.Copy(savedcommands, CurrentCommands, CurrentCommands.Length)
        Array.Copy(savedproxies, CurrentProxies, CurrentProxies.Length)
        ' Every camera slot is emptied; running cameras are shut down first.
        For i As Integer = 0 To fvcx.Length - 1
            If fvcx(i) IsNot Nothing AndAlso fvcx(i).cam_property.camrunning Then fvcx(i).shutdown()
            fvcx(i) = Nothing
        Next
        started = savedstarted
        debugactive = False
        SplashThread = Nothing
        MySplashScreen = Nothing
    End Sub

    Private Shared Function OwnConfigFile() As String
        UseOwnConfigFolder()
        Return Path.Combine(configdir(), "config.xml")
    End Function

    ''' <summary>RunApplication's steps after its checks, then New frmMain. Call inside Dialogs.</summary>
    Private Shared Function StartMain() As frmMain
        ' The program has one main window: close any other test's that is still open.
        For Each other As frmMain In Application.OpenForms.OfType(Of frmMain).ToList
            CloseMain(other)
        Next
        If current IsNot Nothing Then CloseMain(current)
        ' The start flags are reset before the window is created.
        started = False
        abort = False
        For i As Integer = 0 To fvcx.Length - 1
            fvcx(i) = Nothing
        Next
        ' Emptied in place, keeping the same arrays that Dispose later copies back into.
        Array.Clear(CurrentCommands, 0, CurrentCommands.Length)
        Array.Clear(CurrentProxies, 0, CurrentProxies.Length)
        ' The capture control RunApplication creates, and the device search it runs.
        GetType(frmMain).GetField("_vcxForm", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, New VideoCaptureForm)
        frmMain.init_capture_devices()
        StartUpSteps()
        set_debug()
        ' FormMain points to the new window, and current is what Dispose and CloseMain use.
        current = New frmMain
        FormMain = current
        Return current
    End Function

    Private Shared Sub CloseMain(ByVal f As frmMain)
        ' Close and then Dispose. FormMain is cleared only if it still points to this window.
        f.Close()
        f.Dispose()
        If FormMain Is f Then FormMain = Nothing
        current = Nothing
        abort = False
        started = False
        debugactive = False
    End Sub

    ''' <summary>Writes config.xml as saved before, with these cameras; the self check every second.</summary>
    Private Shared Sub SaveTestConfig(ParamArray ByVal devices As String())
        UseOwnConfigFolder()
        ' config is cleared so that init_config builds fresh defaults instead of keeping values
        ' from an earlier test.
        config = Nothing
        frmMain.init_config()
        config.Projectinfo = Projectinfo
        config.SelfCheckInterval = 1
        config.WebCamDevices = devices
        ' StartMain reads this file back when it starts the main window.
        SaveConfig(config, configdir() & "\config.xml", False)
    End Sub

    <Fact>
    Public Sub StartUpStartsCamerasTimerAndWindowAndShowsTheServerLog()
        Using d As New Dialogs("OK")
            SaveTestConfig("TPZOnly-1")
            ' RunApplication starts the splash on its own thread before the main window.
            SplashThread = New Thread(AddressOf frmMain.runSplash)
            SplashThread.Start()
            Dim f As frmMain = StartMain()
            ' Set from another thread and joined. The text reaches ServerLog later, which is why
            ' WaitUntil polls for it.
            Dim worker As New Thread(Sub() UpdateServerLog = "line from a worker thread")
            worker.Start()
            worker.Join()
            WarningServerLog = "a warning"

            Assert.Equal("TPZOnly-1", configured(0).device)
            Assert.Equal("TPZOnly-1", fvcx(0).cam_property.camdevice)
            Assert.True(f.Enabled)
            Assert.True(f.Visible)
            Assert.True(f.TimerManager.Enabled)
            Assert.True(SplashThread.Join(5000), "splash closed")
            Assert.True(WaitUntil(Function() ServerLog.Text.Contains("line from a worker thread")))
            Assert.Contains("Warning: a warning", ServerLog.Text)
            ' The device list fills in later, so it is waited for.
            Assert.True(WaitUntil(Function() f.ListViewDevices.Items.Count = 1))
            CloseMain(f)
        End Using
    End Sub

    <Fact>
    Public Sub SavedSettingsAreReadAtTheNextStart()
        Using d As New Dialogs("OK")
            SaveTestConfig("TPZOnly-1")
            Dim f As frmMain = StartMain()
            f.TabControl.SelectedTab = f.ServerPage
            f.textport.Text = "8123"
            f.TextBoxHost.Text = "cam.test"
            f.TextBoxDir.Text = ConfigHome
            f.TextBoxLogFile.Text = Path.Combine(ConfigHome, "web.log")
            f.CheckBoxLogfile.Checked = True
            f.TextBoxName.Text = "garden camera"
            f.TextBoxText.Text = "a view of the garden"
            f.tbURL.Text = "http://cam.test:8123"
            f.CheckBoxAutoUpdateListed.Checked = True
            ' Saved and closed; the second StartMain must read every value back from config.xml.
            f.ButtonSaveServer.PerformClick()
            CloseMain(f)

            f = StartMain()
            Assert.Equal("8123", f.textport.Text)
            ' The port typed as text must come back as the number 8123.
            Assert.Equal(8123, config.Port)
            Assert.Equal("cam.test", config.HostName)
            Assert.Equal(ConfigHome, config.DataDir)
            Assert.Equal(Path.Combine(ConfigHome, "web.log"), config.LogFile)
            Assert.True(config.LogFileActive)
            Assert.Equal("garden camera", f.TextBoxName.Text)
            Assert.Equal("a view of the garden", config.WebCamText)
            Assert.Equal("http://cam.test:8123", config.LogiSphereURL)
            Assert.True(f.CheckBoxAutoUpdateListed.Checked)
            Assert.Equal(New String() {"TPZOnly-1"}, config.WebCamDevices)
            CloseMain(f)
        End Using
    End Sub

    <Fact>
    Public Sub CommandsAndProxiesAreEditedTestedAndKept()
        Using d As New Dialogs("OK")
            SaveTestConfig()
            Dim f As frmMain = StartMain()
            f.TabControl.SelectedTab = f.Commands
            ' Two commands are made. "first" is then deleted, so index 0 holds "second", whose
            ' test shows its echo output in a box.
            For Each name As String In {"first", "second"}
                f.ButtonNew.PerformClick()
                f.TextBoxCommandName.Text = name
                f.TextBoxCommandAddress.Text = name & "page"
                f.TextBoxCommand.Text = "echo"
                f.TextBoxParameter.Text = name & " output"
                f.rbCommandText.Checked = True
                f.ButtonSaveCommand.PerformClick()
            Next
            f.CommandList.SelectedIndex = 0
            f.ButtonCommandDelete.PerformClick()
            f.CommandList.SelectedIndex = 0
            f.ButtonCommandTest.PerformClick()
            Assert.True(d.WaitFor("second output"))
            f.TabControl.SelectedTab = f.Proxy
            f.ButtonProxyNew.PerformClick()
            f.TextBoxProxyName.Text = "other"
            f.TextBoxProxyAddress.Text = "other"
            f.TextBoxProxyURL.Text = "http://127.0.0.1:9/"
            f.ButtonProxySave.PerformClick()
            f.ButtonSaveProxy.PerformClick()
            CloseMain(f)

            ' After a restart, only what was saved comes back.
            f = StartMain()
            ' Delete with no command or proxy chosen deletes nothing.
            f.TabControl.SelectedTab = f.Commands
            f.ButtonCommandDelete.PerformClick()
            f.TabControl.SelectedTab = f.Proxy
            f.ButtonProxyDelete.PerformClick()
            ' The deletes with nothing selected leave exactly the saved command and proxy.
            Assert.Equal(New Object() {"second"}, f.CommandList.Items.Cast(Of Object).ToArray)
            Assert.Equal("secondpage", CurrentCommands(0).address)
            Assert.Equal("Text", CurrentCommands(0).show)
            Assert.Equal(New Object() {"other"}, f.ListBoxProxies.Items.Cast(Of Object).ToArray)
            Assert.Equal("http://127.0.0.1:9/", CurrentProxies(0).URL)
            CloseMain(f)
        End Using
    End Sub

    <Fact>
    Public Sub CameraIsAddedSwitchedOnAndOffAndRemoved()
        Using d As New Dialogs("OK")
            SaveTestConfig()
            Dim f As frmMain = StartMain()
            Dim device As String = devicelist(0)
            ' A new camera: no settings saved for this device before (another test may have left some).
            If Directory.Exists(configdir() & "\cam" & device) Then Directory.Delete(configdir() & "\cam" & device, True)
            ' The add window is answered from the main window's message loop while it waits.
            f.BeginInvoke(New MethodInvoker(Sub()
                                                Dim a As frmAddFvcx = Application.OpenForms.OfType(Of frmAddFvcx).First
                                                a.ListBoxDevices.SelectedItem = device
                                                a.ButtonAdd.PerformClick()
                                            End Sub))
            f.ButtonAddCam.PerformClick()
            Assert.Equal(device, configured(0).device)
            Assert.True(WaitUntil(Function() f.ListViewDevices.Items.Count = 1))
            f.ListViewDevices.Items(0).Selected = True
            Assert.Equal(0, f.currentcamnr)
            ' Each click on the running label switches the camera's active flag, checked right
            ' after.
            Click(f.LabelCamrunning)
            Assert.True(fvcx(0).cam_property.active)
            Click(f.LabelCamrunning)
            Assert.False(fvcx(0).cam_property.active)
            f.ButtonRemoveCam.PerformClick()
            ' The labels are still shown until the next timer tick; with no camera chosen they do nothing.
            Click(f.LabelCamrunning)
            Click(f.Labelptzrunning)
            Click(f.LabelVserverRunning)
            ' Removing the camera empties its configured entry and its fvcx slot.
            Assert.Equal("", configured(0).device)
            Assert.Null(fvcx(0))
            Assert.True(WaitUntil(Function() f.ListViewDevices.Items.Count = 0))
            CloseMain(f)
        End Using
    End Sub

    ''' <summary>Starts the main window with a new camera on device and opens its settings window from the camera list.</summary>
    Private Shared Function OpenSettingsWindow(ByVal device As String) As frmCamForm
        SaveTestConfig(device)
        ' Deletes any saved settings for the device, so the camera starts from defaults.
        If Directory.Exists(configdir() & "\cam" & device) Then Directory.Delete(configdir() & "\cam" & device, True)
        Dim f As frmMain = StartMain()
        Assert.True(WaitUntil(Function() f.ListViewDevices.Items.Count = 1))
        f.ListViewDevices.Items(0).Selected = True
        Click(f.ButtonDevice)
        ' Single throws unless exactly one settings window is open.
        Return Application.OpenForms.OfType(Of frmCamForm).Single
    End Function

    <Fact>
    Public Sub SettingsAndMainWindowCloseWithDefaultSettingsAndABoxLeftIsChecked()
        ' Answers No, so the boxes asked while the windows close get No.
        Using d As New Dialogs("No")
            Dim form As frmCamForm = OpenSettingsWindow("Generated Camera-1")
            Dim f As frmMain = current
            form.TabControl.SelectedTab = form.LocalStorage
            form.TextBoxLocalSaveDir.Select()
            form.TextBoxLocalSaveDir.Text = "/no/such/dir"
            ' Moving the focus away validates the directory box, which reports a missing folder.
            form.TextBoxLocalSaveFile.Select()
            Assert.True(d.WaitFor("Directory /no/such/dir not found"))
            ' The box being edited is checked when the window closes.
            form.TextBoxLocalSaveDir.Select()
            form.TextBoxLocalSaveDir.Text = "/no/such/other"
            ' Closing validates the box being edited; the bad directory keeps the window open and
            ' undisposed.
            form.Close()
            Assert.True(d.WaitFor("Directory /no/such/other not found"))
            Assert.False(form.IsDisposed)
            form.TextBoxLocalSaveDir.Text = ConfigHome
            ' With an existing folder, the close goes through and the directory reaches camera 0's
            ' local save setting.
            form.Close()
            Assert.True(WaitUntil(Function() form.IsDisposed))
            Assert.Equal(ConfigHome, fvcx(0).localsave_property.LocalSaveDir)
            f.Close()
            Assert.True(f.IsDisposed)
            ' f is already disposed; CloseMain still clears current and the shared flags.
            CloseMain(f)
            ' Exactly the two directory boxes; any box mentioning Proxy URL would also be counted.
            Assert.Equal(2, d.Seen.Where(Function(s) s.Contains("not found") Or s.Contains("Proxy URL")).Count)
        End Using
    End Sub

    <Fact>
    Public Sub CameraKeepsItsFramesAndRecordsWithItsSettingsWindowOpenAndAfter()
        Using d As New Dialogs("No")
            Dim form As frmCamForm = OpenSettingsWindow("Generated Camera-1")
            form.CheckBoxCam.Checked = True
            ' The frame timer's pictures go on changing (the generated ball moves).
            Dim framesgoon = Function() As Boolean
                                 Dim frame As Byte() = fvcx(0).PictureMemory.getbytes
                                 Return WaitUntil(Function() Not fvcx(0).PictureMemory.getbytes.SequenceEqual(frame), 3000)
                             End Function
            Assert.True(WaitUntil(Function() form.GroupBoxLive.Contains(fvcx(0).vcx)))
            Assert.True(framesgoon())
            ' The Capture tab shows the frames, each one freed when the next replaces it.
            form.TabControl.SelectedTab = form.DevicePage
            Assert.True(WaitUntil(Function() form.PictureBoxDeliver.Image IsNot Nothing))
            Dim shown As Image = form.PictureBoxDeliver.Image
            Assert.True(WaitUntil(Function() form.PictureBoxDeliver.Image IsNot shown))
            ' The replaced image has been disposed, and reading Width from a disposed GDI+ Image
            ' throws ArgumentException.
            Assert.Throws(Of ArgumentException)(Function() shown.Width)

            ' A real-time recording of at most 4 s, the recording label blinking.
            form.TabControl.SelectedTab = form.VideoSave
            form.TextBoxVideoSaveDir.Text = ConfigHome
            form.CheckBoxTimeFile.Checked = False
            form.TextBoxVideoFilename.Text = "open.avi"
            If File.Exists(Path.Combine(ConfigHome, "open.avi")) Then File.Delete(Path.Combine(ConfigHome, "open.avi"))
            form.RadioButtonRealtime.Checked = True
            form.CheckBoxTimeLimit.Checked = True
            ' The seconds box is selected, filled and then left, so the 4 is validated before
            ' recording starts.
            form.TextBoxVideoSeconds.Select()
            form.TextBoxVideoSeconds.Text = "4"
            form.TextBoxVideoFilename.Select()
            Click(form.ButtonRecording)
            Assert.True(WaitUntil(Function() form.LabelRecording.Visible))
            Assert.True(WaitUntil(Function() Not form.LabelRecording.Visible))
            ' The 4 second limit must end the recording well within 10 seconds.
            Assert.True(WaitUntil(Function() Not fvcx(0).videosave_property.svactive, 10000))
            Assert.True(New FileInfo(Path.Combine(ConfigHome, "open.avi")).Length > 10000)

            form.Close()
            Assert.True(form.IsDisposed)
            ' Frames must keep changing after the settings window closes.
            Assert.True(framesgoon())
            CloseMain(current)
        End Using
    End Sub

    <Fact>
    Public Sub CaptureCameraWithAHeadTurnsItToFollowMotion()
        Using d As New Dialogs("No")
            ' Runs before the settings window opens; the PTZ tab is then expected to offer the
            ' head.
            frmMain.init_tp_devices()
            Dim form As frmCamForm = OpenSettingsWindow("Logitech Orbit (generated)-1")
            form.TabControl.SelectedTab = form.PTZ
            Assert.True(form.CheckBoxSphere.Visible And form.CheckBoxFollowMotion.Visible)
            form.ComboBoxSphere.SelectedItem = "Logitech PTZ-1"
            form.CheckBoxSphere.Checked = True
            Dim h As Integer = CamControl.OpenDevice(CamControl.HeadPath)
            ' Waits until the head is idle at pan 0 and tilt 0, so any later movement comes from
            ' following motion.
            Assert.True(WaitUntil(Function() CamControl.LSBusy(h) = 0 And CamControl.LMReadPan(h) = 0 And CamControl.LMReadTilt(h) = 0))
            form.CheckBoxFollowMotion.Checked = True
            form.CheckBoxCam.Checked = True
            ' The generated ball moves: the head turns toward it.
            Assert.True(WaitUntil(Function() CamControl.LMReadPan(h) <> 0 Or CamControl.LMReadTilt(h) <> 0, 10000))
            form.Close()
            CloseMain(current)
        End Using
    End Sub

    <Fact>
    Public Sub EveryAddedWebVideoCameraGetsItsOwnName()
        Using d As New Dialogs("OK")
            SaveTestConfig()
            Dim f As frmMain = StartMain()
            For n As Integer = 1 To 2
                Using a As New frmAddFvcx
                    a.ListBoxDevices.SelectedItem = WebVideoDeviceName
                    a.Show()
                    a.ButtonAdd.PerformClick()
                End Using
            Next
            ' Adding the same device twice numbers the cameras -1 and -2.
            Assert.Equal({"Web Video-1", "Web Video-2"}, configured.Take(2).Select(Function(c) c.device))
            Assert.Equal("Web Video-2", fvcx(1).cam_property.camdevice)
            CloseMain(f)
        End Using
    End Sub

    <Fact>
    Public Sub MinimizeGoesToTheTrayAndTheIconBringsTheWindowBack()
        ' The window manager is killed in Finally, even when an assertion fails.
        Dim wm As Process = StartWindowManager()
        Try
            Using d As New Dialogs("OK")
                SaveTestConfig()
                Dim f As frmMain = StartMain()
                f.CheckBoxTray.Checked = True
                Assert.True(f.NotifyIcon1.Visible)
                f.WindowState = FormWindowState.Minimized
                Assert.True(WaitUntil(Function() Not f.Visible), "hidden into the tray")
                Click(f.NotifyIcon1)
                Assert.True(WaitUntil(Function() f.Visible AndAlso f.WindowState = FormWindowState.Normal), "shown again")
                Assert.True(config.MinimizeToTray)
                CloseMain(f)
            End Using
        Finally
            wm.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub StartMinimizedWithTheTrayOnStartsInTheTray()
        Dim wm As Process = StartWindowManager()
        Try
            Using d As New Dialogs("OK")
                SaveTestConfig()
                ' Both flags are written to config.xml again before the main window reads it.
                config.StartMinimized = True
                config.MinimizeToTray = True
                SaveConfig(config, configdir() & "\config.xml", False)
                Dim f As frmMain = StartMain()
                ' What Application.Run does to its main form as its loop starts.
                f.Visible = True
                f.Activate()
                ' The window must end up hidden and minimized.
                Assert.True(WaitUntil(Function() Not f.Visible AndAlso f.WindowState = FormWindowState.Minimized))
                CloseMain(f)
            End Using
        Finally
            wm.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub PasswordsAreStoredInTheConfiguration()
        Using d As New Dialogs("OK")
            SaveTestConfig()
            Dim f As frmMain = StartMain()
            f.TabControl.SelectedTab = f.ServerPage
            f.ButtonSecurity.PerformClick()
            securityform.CheckBoxProtected.Checked = True
            securityform.TextBoxServerPassword.Text = "s3rver"
            securityform.TextBoxAdminPassword.Text = "adm1n"
            securityform.ButtonOK.PerformClick()
            f.ButtonSaveServer.PerformClick()
            CloseMain(f)

            ' Reads the configuration back from the saved file. The camera password, not set in
            ' this test, must read as 01234.
            StartUpSteps()
            Assert.True(config.ServerProtected)
            Assert.Equal("s3rver", config.ServerPassword)
            Assert.Equal("adm1n", config.AdminPassword)
            Assert.Equal("01234", config.CameraPassword)
        End Using
    End Sub

    <Fact>
    Public Sub SelfCheckRestartsAFrozenCameraAndAWebServerThatDoesNotAnswer()
        Using d As New Dialogs("OK")
            ' A network camera that keeps sending the same picture.
            Dim picture As Byte()
            ' A blank 64x48 JPEG, sent unchanged on every request, so the camera's picture never
            ' changes.
            Using b As New Bitmap(64, 48), ms As New MemoryStream
                b.Save(ms, Imaging.ImageFormat.Jpeg)
                picture = ms.ToArray
            End Using
            Dim camera As New TcpListener(IPAddress.Loopback, 0)
            camera.Start()
            Dim cameraurl As String = "http://127.0.0.1:" & CType(camera.LocalEndpoint, IPEndPoint).Port & "/pic.jpg"
            ' A web server port that takes connections and closes them unanswered.
            Dim blocker As New TcpListener(IPAddress.Loopback, 0)
            blocker.Start()
            ' Each request to the camera gets the same HTTP/1.0 picture response, then the
            ' connection is closed.
            Serve(camera, Sub(s)
                              Dim head As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: " & picture.Length & vbCrLf & vbCrLf)
                              s.Write(head, 0, head.Length)
                              s.Write(picture, 0, picture.Length)
                          End Sub)
            ' An empty answer: connections to this port are closed with nothing sent.
            Serve(blocker, Sub(s)
                           End Sub)
            SaveTestConfig(WebVideoDeviceName & "-1")
            config.Debug = True
            ' The web server port is the blocker's, so the self check's request to the web server
            ' gets no answer.
            config.Port = CType(blocker.LocalEndpoint, IPEndPoint).Port
            SaveConfig(config, configdir() & "\config.xml", False)
            ' The camera's own settings, as its settings window saves them: switched on.
            Dim cam As VideoCaptureForm.camstruc = New VideoCaptureForm().cam_property
            cam.camdevice = WebVideoDeviceName & "-1"
            cam.camurl = cameraurl
            cam.active = True
            Directory.CreateDirectory(configdir() & "\cam" & cam.camdevice)
            SaveConfig(cam, configdir() & "\cam" & cam.camdevice & "\cam.xml", False)
            Dim f As frmMain = StartMain()
            Assert.True(fvcx(0).cam_property.camrunning)
            f.CheckBoxServer.Checked = True
            Assert.True(f.TimerSelfCheck.Enabled)

            ' Up to 15 seconds. The server log text is the failure message, so a failing run shows
            ' what the self check did.
            Assert.True(WaitUntil(Function() ServerLog.Text.Contains("restarted"), 15000), ServerLog.Text)
            Assert.Contains("SelfCheck Cam " & WebVideoDeviceName & "-1 failed, restarting", ServerLog.Text)
            Assert.True(fvcx(0).cam_property.camrunning)
            Assert.Contains("SelfTest starting web server", File.ReadAllText(logger.LogFile))
            f.CheckBoxServer.Checked = False
            CloseMain(f)
            camera.Stop()
            blocker.Stop()
            Directory.Delete(configdir() & "\cam" & cam.camdevice, True)
        End Using
    End Sub

    <Fact>
    Public Sub DebugLogIsSwitchedOnAndOffAndRunAtStartUpIsKept()
        Using d As New Dialogs("OK")
            SaveTestConfig()
            Dim f As frmMain = StartMain()
            ' The debug log lives in the config folder. Any old file is deleted, so only this
            ' test's lines are found.
            Dim debuglog As String = configdir() & "/debug.log"
            If File.Exists(debuglog) Then File.Delete(debuglog)
            f.CheckBoxDebug.Checked = True
            UpdateServerLog = "written with debug on"
            ' Read straight after the write; the line must already be in the file.
            Assert.Contains("written with debug on", File.ReadAllText(debuglog))
            f.CheckBoxDebug.Checked = False
            UpdateServerLog = "written with debug off"
            Assert.DoesNotContain("written with debug off", File.ReadAllText(debuglog))
            f.CheckBoxRunOnStartUp.Checked = True
            Assert.True(config.AutoStart)
            CloseMain(f)
        End Using
    End Sub

    ''' <summary>Answers every connection to the listener with answer, then closes it.</summary>
    Private Shared Sub Serve(ByVal listener As TcpListener, ByVal answer As Action(Of Stream))
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Using client As TcpClient = listener.AcceptTcpClient(), s As NetworkStream = client.GetStream()
                                            ' Reads one block of up to 4096 bytes as the request,
                                            ' without parsing it, before answering. Using then
                                            ' closes the connection.
                                            Dim buffer(4095) As Byte
                                            s.Read(buffer, 0, buffer.Length)
                                            answer(s)
                                        End Using
                                    Loop
                                Catch
                                End Try
                            End Sub)
        ' A background thread, so it cannot keep the test process alive. Stopping the listener
        ' makes AcceptTcpClient throw, which ends the loop.
        t.IsBackground = True
        t.Start()
    End Sub
End Class
