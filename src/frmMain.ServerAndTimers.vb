' Runs the main form's web server lifecycle and its periodic housekeeping. manage_server compares
' serverrunning with config.UseServer and calls server_start or server_stop; server_start sets
' CGI-style environment variables, starts the asynchronous socket listener and passes the
' Sendlicense result to react, which may shut the server and capture devices down again.
' TimerManager_Elapsed is the main tick: it handles unloading on abort, due listed updates, config
' reload and save, server reconciliation, caption and display refresh, the tick-count limit and
' draining ServerLogQueue. Static busy flags in several methods make a call return early while a
' previous call is still in progress, and the shared OnListedUpdate and TimerContinue_Elapsed feed
' the listed-update schedule and the periodic "continue" report.
Imports Microsoft
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Net.Sockets
Imports System.ComponentModel


Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Shared Event ListedUpdate As ListedUpdateEventHandler

    ''' <summary>
    ''' Schedules a listed update only when the server runs, is listed and auto-update is on;
    ''' otherwise clears the schedule. nextlistedupdate of 0 means nothing pending, and
    ''' TimerManager_Elapsed fires once TickCount passes it, e.g. scheduled at TickCount 5,000,000
    ''' it becomes due after 5,010,000.
    ''' </summary>
    Public Shared Sub OnListedUpdate()
        If serverrunning And config.Listed And config.AutoUpdateListed Then
            'reset autoupdate after 10 seconds -> 10000
            nextlistedupdate = Environment.TickCount + 10000
            UpdateServerLog = "AutoUpdate Listed scheduled"
        Else
            nextlistedupdate = 0
        End If
    End Sub

    ''' <summary>
    ''' A running server is left untouched here; a stopped server is started when UseServer is set
    ''' and stopped again otherwise. TimerManager_Elapsed calls this whenever serverrunning and
    ''' config.UseServer differ.
    ''' </summary>
    Sub manage_server()
        If serverrunning Then
        ElseIf config.UseServer Then
            UpdateServerLog = "Server starting"
            Activity = "start web server"
            manage_server(True)
            If debugactive Then logger.write("heartbeat server not running? server_start")
        Else
            manage_server(False)
        End If
    End Sub

    ''' <summary>
    ''' The checkbox colour is taken from serverrunning after the call, not from status, so a start
    ''' that did not happen still shows yellow.
    ''' </summary>
    Sub manage_server(ByVal status As Boolean)
        If status Then
            server_start()
        Else
            server_stop()
        End If
        If serverrunning Then
            Me.CheckBoxServer.BackColor = Color.LightGreen
        Else
            Me.CheckBoxServer.BackColor = Color.LightYellow
        End If
    End Sub

    ''' <summary>
    ''' The static flag makes a second call during a start only log and return the current state.
    ''' The return value is serverrunning, which stays False when the port is not positive.
    ''' </summary>
    Function server_start() As Boolean
        Static _isServerStarting As Boolean = False
        If Not _isServerStarting Then
            _isServerStarting = True
            Dim res As Boolean
            Dim rl As Integer
            'set server port
            res = True
            If config.Port > 0 Then
                ' These are process environment variables set before listening, so processes
                ' started later by the web server inherit them; Trim turns the numeric port into a
                ' string.
                System.Environment.SetEnvironmentVariable("GATEWAY_INTERFACE", "CGI / 1.1")
                System.Environment.SetEnvironmentVariable("SERVER_SOFTWARE", Projectinfo)
                System.Environment.SetEnvironmentVariable("SERVER_NAME", config.HostName)
                System.Environment.SetEnvironmentVariable("DOC_ROOT", config.DataDir)
                System.Environment.SetEnvironmentVariable("SERVER_CONFDIR", configdir)
                System.Environment.SetEnvironmentVariable("SERVER_PORT", Trim(config.Port))
                ' Each start creates a new listener and replaces the previous ws reference.
                ws = New AsynchronousSocketListener()
                If debugactive Then logger.write("starting web server")
                ws.StartListening(config.Port, config.ThreadSleepTime)
                serverrunning = True
                manage_selfcheck(True)
                If config.Listed Then
                    res = True
                ElseIf Not IsLicenseInvalid Then
                    res = True
                End If
                ' The licence reply decides in react whether the server just started stays up.
                rl = Sendlicense("start")
                react(rl)
            Else
                ' Turning UseServer off makes serverrunning and UseServer agree, so the next
                ' TimerManager tick does not try to start again with the same port.
                MsgBox("Illegal port number number " & textport.Text, MsgBoxStyle.Exclamation, "Server Port")
                config.UseServer = False
            End If
            _isServerStarting = False
        ElseIf debugactive Then
            logger.write("server_start called already")
        End If
        Return serverrunning
    End Function

    ''' <summary>
    ''' Maps the Sendlicense result: codes above 1 other than 20 stop the listener, stop active
    ''' vservers, mark active cameras inactive, uncheck the server box and turn self-check off. Code
    ''' 1 lowers liclimit to demolimit unless the licence is invalid, in which case it only turns
    ''' self-check on; 0, 20 and negative codes turn self-check on. For example rl = 20 keeps the
    ''' server running, rl = 3 shuts it down.
    ''' </summary>
    Sub react(ByVal rl As Integer)
        If IsLicenseInvalid Then
            If rl > 1 And rl <> 20 Then
                If debugactive Then logger.write("server_stop 2")
                Try
                    manage_selfcheck(False)
                    ws.StopWebServer()
                    '20090511 -> stop fvcx vservers and cameras
                    For i As Integer = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
                        If fvcx(i).vserver_property.active Then
                            fvcx(i).vserver_stop()
                        End If
                        If fvcx(i).cam_property.active Then
                            ' The camera settings are read into a local, changed and written back
                            ' through the property, so the change reaches the stored value even
                            ' when camstruc is a value type.
                            Dim x As VideoCaptureForm.camstruc = fvcx(i).cam_property
                            x.active = False
                            fvcx(i).cam_property = x
                        End If
                    Next i
                Catch ex77 As Exception
                    If debugactive Then logger.write("main stop web server error " & ex77.Message)
                End Try
                ' Cleared after the Try so the state is reset even when stopping failed.
                serverrunning = False
                Me.CheckBoxServer.Checked = False
                manage_selfcheck(False)
            Else
                manage_selfcheck(True)
            End If
        ElseIf rl > 1 And rl <> 20 Then
            If debugactive Then logger.write("server_stop 2")
            Try
                manage_selfcheck(False)
                ws.StopWebServer()
                '20090511 -> stop fvcx vservers and cameras
                For n As Integer = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
                    If fvcx(n).vserver_property.active Then
                        fvcx(n).vserver_stop()
                    End If
                    If fvcx(n).cam_property.active Then
                        Dim y As VideoCaptureForm.camstruc = fvcx(n).cam_property
                        y.active = False
                        fvcx(n).cam_property = y
                    End If
                Next n
            Catch ex77 As Exception
                If debugactive Then logger.write("main stop web server error " & ex77.Message)
            End Try
            serverrunning = False
            Me.CheckBoxServer.Checked = False
            manage_selfcheck(False)
        ElseIf rl = 1 Then
            If debugactive Then logger.write("no internet connection -> 30min timeout")
            ' liclimit is the tick count that TimerManager_Elapsed compares with its _frameCount.
            Me.liclimit = Me.demolimit
        Else
            manage_selfcheck(True)
        End If
    End Sub

    ''' <summary>
    ''' A failing StopWebServer is only logged, so the state is still cleared and "stop" is still
    ''' reported.
    ''' </summary>
    Sub server_stop()
        Try
            ws.StopWebServer()
        Catch ex As Exception
            If debugactive Then logger.write("main stop web server error " & ex.Message)
        End Try
        serverrunning = False
        Sendlicense("stop")
        Me.CheckBoxServer.Checked = False
    End Sub

    ''' <summary>
    ''' Only an unchecked box stops the server; a checked box just turns green and this method never
    ''' starts anything. The static flag makes nested calls return, for example when server_stop
    ''' unchecks the box again.
    ''' </summary>
    Sub start_or_stop()
        Static _isStartStopBusy As Boolean
        If Not _isStartStopBusy Then
            _isStartStopBusy = True
            '20041216
            If Me.CheckBoxServer.Checked Then
            Else
                server_stop()
                If debugactive Then logger.write("server_stop 1")
            End If
            If Me.CheckBoxServer.Checked Then
                Me.CheckBoxServer.BackColor = Color.LightGreen
            Else
                Me.CheckBoxServer.BackColor = Color.LightYellow
            End If
            _isStartStopBusy = False
        End If
    End Sub

    ''' <summary>
    ''' Static flags keep their values between ticks; a tick arriving while the previous one runs,
    ''' or before started is set, returns without doing anything.
    ''' </summary>
    Private Sub TimerManager_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerManager.Elapsed
        Static _camsOnline As Boolean = False
        Static _isTimerManagerBusy As Boolean
        Static _caption As String
        Static _fps As Integer
        Static _frameCount As Integer
        If _isTimerManagerBusy Then
            If debugactive Then
                logger.write("Timer Main TimerManager still running?")
            End If
            Exit Sub
        ElseIf Not started Then
            Exit Sub
        End If
        _isTimerManagerBusy = True
        ' Unloading: timers are stopped first so no further ticks run the shutdown, then the
        ' server and each configured camera are stopped, chat gets time to close and the form
        ' closes. The busy flag is left set, so any tick that still arrives exits at once.
        If abort Then
            WarningServerLog = "LogiSphere unloading..."
            '20080831
            Me.TabControl.SelectedIndex = 0
            Me.Update()
            Me.TimerManager.Stop()
            Me.TimerSelfCheck.Stop()

            If serverrunning Then
                manage_server(False)
            End If

            'stop all cameras
            For i As Integer = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
                Try
                    ' An empty device string marks a removed slot; each halt error is logged and
                    ' the loop continues with the next camera.
                    If configured(i).device > "" Then
                        fvcx(i).halt()
                    End If
                Catch ex As Exception
                    If debugactive Then logger.write("fvcx(" & Trim(i.ToString) & ").halt error " & ex.Message)
                End Try
            Next i
            '20080831
            If chat IsNot Nothing Then
                'Try to break, then wait for successful close
                chat.Close()
                Thread.Sleep(100)
                ' Up to 20 further polls of 100 ms, so with the first sleep the wait for chat is
                ' about 2.1 seconds.
                Dim h As Integer = 20
                While Not chat Is Nothing AndAlso h > 0 AndAlso chat.Visible
                    h -= 1
                    Thread.Sleep(100)
                End While
            End If
            Me.Close()
            Exit Sub
        End If
        '20100114 only notify Sendlicense continue when needed
        If (nextlistedupdate > 0) AndAlso config.Listed AndAlso config.UseServer Then
            If nextlistedupdate < Environment.TickCount Then
                'Listed update
                _camsOnline = (OnlineCamCounter(-1, True) > 0)
                If _camsOnline Then
                    If config.AutoUpdateListed Then
                        UpdateServerLog = "AutoUpdate Listed"
                        Sendlicense("continue")
                    End If
                Else
                    WarningServerLog = "no more cams active, unlist"
                    Me.CheckBoxListed.Checked = False
                End If
                nextlistedupdate = 0
            End If
        End If
        'reload configuration
        If MainReconfigured Then
            ' initdone is cleared while set_read_values applies the configuration and set again
            ' afterwards; MainReconfigured is reset so one request gives one reload.
            initdone = False
            set_read_values()
            initdone = True
            MainReconfigured = False
        End If
        If MainWriteConfig Then
            Me.write_config()
            MainWriteConfig = False
            If debugactive Then logger.write("Saved Configuration")
        End If
        ' This comparison is what starts the server after UseServer is switched on and retries
        ' once per tick.
        If serverrunning <> config.UseServer Then
            manage_server()
        End If
        Dim vsrunning As Boolean = False
        Dim caction As Boolean = False
        ' The lookups are wrapped so that a slot that cannot be resolved leaves both vsrunning and
        ' caction False instead of ending the tick.
        If currentcamnr > -1 And currentcamnr < 99 Then
            Try
                '20080724 vserver running, not yet camera running
                vsrunning = fvcx(configured(currentcamnr).fvcxnr).vserver_property.vserverrunning
                caction = fvcx(configured(currentcamnr).fvcxnr).cam_property.active
            Catch
            End Try
        End If
        ' With StartHidden set, the controls are never refreshed by the timer.
        If Not config.StartHidden Then manage_display()
        Try
            _caption = "LogiSphere "
            If Me.TabControl.SelectedIndex = 0 Then
                If caction Then
                    _caption = _caption + " #" + Trim(Str(configured(currentcamnr).fvcxnr)) + " " + fvcx(configured(currentcamnr).fvcxnr).camName + " "
                End If
            End If
            If serverrunning Or vsrunning Or caction Then
                If (Me.WindowState <> FormWindowState.Minimized And Me.Visible) Then
                    If caction Then
                        'caption only
                        If Me.TabControl.SelectedIndex = 0 Then
                            If fvcx(configured(currentcamnr).fvcxnr).cam_property.showframerate Then
                                'BE exact in time for capturing frames
                                _fps = CInt(fvcx(configured(currentcamnr).fvcxnr).framescaptured * 1000 / Me.TimerManager.Interval)
                                _caption = _caption + " Capture: " + Str(_fps) + "fps"
                                If framesSent > 0 Then
                                    _fps = CInt(framesSent * 1000 / Me.TimerManager.Interval)
                                    _caption = _caption + " Sending: " + Str(_fps) + "fps"
                                End If
                                fvcx(configured(currentcamnr).fvcxnr).framescaptured = 0
                                framesSent = 0
                            End If
                        End If
                    End If
                End If
                '20080524
                If doHookKeyboard And caction Then
                    If (Me.WindowState <> FormWindowState.Minimized) Then
                        ' Idle seconds come from the keyboard hook and are only shown while a
                        ' camera is active.
                        If Hooks.idleseconds > 0 AndAlso Me.WindowState <> FormWindowState.Minimized Then _caption = _caption + " " + Hooks.idleseconds.ToString + "s idle"
                    End If
                End If
                Text = _caption
                ' _frameCount counts timer ticks in which something is running, not frames. With a
                ' valid licence it is compared with liclimit, and without hasflg with demolimit;
                ' when exceeded, all cameras are halted, the server box is unchecked and a message
                ' is shown. With Interval 1000 ms a limit of 1800 would be about 30 minutes of
                ' running.
                _frameCount += 1
                If (Not IsLicenseInvalid And _frameCount > liclimit) Or (Not hasflg And _frameCount > demolimit) Then
                    _frameCount = 0
                    Dim i As Integer
                    For i = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
                        Try
                            fvcx(i).halt()
                        Catch
                        End Try
                    Next
                    If serverrunning Then CheckBoxServer.Checked = False
                    If Not hasflg Then
                        MsgBox("Unlicensed Server timeout" + vbCrLf + _
                                "request a free license if you like this program", MsgBoxStyle.Exclamation, "Unregistered version")
                    Else
                        MsgBox("Timeout" + vbCrLf + _
                                "You need a " + vbCrLf + _
                                "LogiSphere Pro License" + vbCrLf + _
                                " to run unlimited", MsgBoxStyle.Exclamation, "Server Timeout")
                    End If
                    WarningServerLog = "Server stopped, timeout"
                End If
            End If
        Catch ex As Exception
            If debugactive Then
                logger.write("error in TimerManager with camera " + Me.currentcamnr.ToString + ":" + ex.Message + vbCrLf + ex.StackTrace)
            End If
        End Try
        '20110319 
        If Me.TabControl.SelectedIndex > 0 Then
            Me.Text = "LogiSphere "
        End If
        '20080615
        If config.ShowOrigin Then
            ' Shows the origin of caller_address in the lookup control on every tick while
            ' ShowOrigin is on.
            CountryLookupControl1.setIpAddress = caller_address
        End If
        ' Entries are dequeued one at a time under a lock on the queue and passed to
        ' UpdateServerLogNoTime in order.
        While ServerLogQueue.Count > 0
            Dim res As String = ""
            SyncLock ServerLogQueue
                res = ServerLogQueue.Dequeue()
            End SyncLock
            UpdateServerLogNoTime = res
        End While
        ' handle late activations of Hook
        If doHookKeyboard <> Hooks.ishooked Then
            Hooks.doHookKeyboard(doHookKeyboard)
        End If
        _isTimerManagerBusy = False
    End Sub

    ''' <summary>
    ''' Rebuilds the device list: the list is always cleared, but entries are only added while
    ''' rebuildListViewDevices is set, using fvcxnr as the image index and skipping removed slots.
    ''' Errors per entry are logged and the loop goes on; the flag is cleared afterwards so the
    ''' rebuild happens once per request.
    ''' </summary>
    Sub doRebuildListDevices()
        Try
            Me.ListViewDevices.Clear()
            For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
                Try
                    '20080811 skip removed device
                    If configured(i).device > "" Then
                        If rebuildListViewDevices Then
                            ListViewDevices.Items.Add(configured(i).device, configured(i).fvcxnr)
                            ListViewDevices.Items(ListViewDevices.Items.Count - 1).Selected = True
                        End If
                    End If
                Catch ex As Exception
                    If debugactive Then logger.write("doRebuildListDevices error " & ex.Message & vbCrLf & ex.Source)
                End Try
            Next i
            rebuildListViewDevices = False
        Catch ex As Exception
            If debugactive Then logger.write("Error in RebuildListDevices: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the camera panel for currentcamnr; the static flag returns early when a refresh is
    ''' already in progress and is cleared at the end.
    ''' </summary>
    Sub manage_display()
        '20080426
        Static _isDisplayBusy As Boolean = False
        If Not _isDisplayBusy Then
            _isDisplayBusy = True
        Else
            Exit Sub
        End If
        ' Visibility is only assigned when it differs from the setting, avoiding redundant
        ' property changes on every tick.
        If config.ServerProtected <> Me.PictureBoxKeys.Visible Then
            Me.PictureBoxKeys.Visible = config.ServerProtected
        End If
        '20110319
        If config.ChatEnabled <> Me.PictureBoxChat.Visible Then
            Me.PictureBoxChat.Visible = config.ChatEnabled
        End If
        If rebuildListViewDevices Then doRebuildListDevices()
        If currentcamnr > -1 Then
            If Not Me.GroupBoxCamControls.Enabled Then Me.GroupBoxCamControls.Enabled = True
            If Not Me.ButtonDevice.Enabled Then Me.ButtonDevice.Enabled = True
            '20100321
            Try
                Me.ToolTip1.SetToolTip(Me.ButtonDevice, "Configure " + configured(currentcamnr).device)
                Me.PictureBoxPreview.Image = fvcx(configured(currentcamnr).fvcxnr).PictureBoxImage.Image
                Me.PictureBoxPreview.Visible = True
                If Not Me.LabelCamrunning.Visible Then Me.LabelCamrunning.Visible = True
                If fvcx(configured(currentcamnr).fvcxnr).cam_property.camrunning Then
                    Me.LabelCamrunning.BackColor = Color.LightGreen
                Else
                    Me.LabelCamrunning.BackColor = Color.LightYellow
                End If
                ' Devices whose name starts with PTZOnlyDeviceName have no camera status, so the
                ' label shown above is hidden again.
                If fvcx(configured(currentcamnr).fvcxnr).camName.StartsWith(PTZOnlyDeviceName) Then
                    Me.LabelCamrunning.Visible = False
                Else
                    Me.LabelCamrunning.Visible = True
                End If
                If fvcx(configured(currentcamnr).fvcxnr).ptz_property.tpdevice > "" Then
                    If Not Me.Labelptzrunning.Visible Then Me.Labelptzrunning.Visible = True
                    If fvcx(configured(currentcamnr).fvcxnr).ptz_property.ptzrunning Then
                        Me.Labelptzrunning.BackColor = Color.LightGreen
                    Else
                        Me.Labelptzrunning.BackColor = Color.LightYellow
                    End If
                Else
                    Me.Labelptzrunning.Visible = False
                End If
                ' Vserver label colours: inactive is yellow, active and always-on is green, active
                ' on demand is green while running and blue while waiting; a profile of -1 hides
                ' the label.
                If fvcx(configured(currentcamnr).fvcxnr).vserver_property.currentvsprofile > -1 Then
                    If Not Me.LabelVserverRunning.Visible Then Me.LabelVserverRunning.Visible = True
                    If fvcx(configured(currentcamnr).fvcxnr).vserver_property.active Then
                        If fvcx(configured(currentcamnr).fvcxnr).vserver_property.vsondemand Then
                            If fvcx(configured(currentcamnr).fvcxnr).vserver_property.vserverrunning Then
                                Me.LabelVserverRunning.BackColor = Color.LightGreen
                            Else
                                Me.LabelVserverRunning.BackColor = Color.LightBlue
                            End If
                        Else
                            Me.LabelVserverRunning.BackColor = Color.LightGreen
                        End If
                    Else
                        Me.LabelVserverRunning.BackColor = Color.LightYellow
                    End If
                Else
                    Me.LabelVserverRunning.Visible = False
                End If
            Catch ex As Exception
                If debugactive Then
                    logger.write("manage_display error " + ex.Message)
                End If
            End Try
        Else
            ' With no camera selected, the caption is reset and camera controls are disabled or
            ' hidden; the Visible checks skip property sets that would change nothing.
            Me.Text = "LogiSphere "
            Me.GroupBoxCamControls.Enabled = False '20080426
            If Me.PictureBoxPreview.Visible Then Me.PictureBoxPreview.Visible = False
            If Me.Labelptzrunning.Visible Then Me.Labelptzrunning.Visible = False
            If Me.LabelCamrunning.Visible Then Me.LabelCamrunning.Visible = False
            If Me.LabelVserverRunning.Visible Then Me.LabelVserverRunning.Visible = False
            '20080426
            If Me.ButtonDevice.Enabled Then Me.ButtonDevice.Enabled = False
        End If
        _isDisplayBusy = False
    End Sub

    ''' <summary>
    ''' Shared tick handler that sends "continue" once more than half an hour has passed since
    ''' starttime: TickCount difference in milliseconds divided by 1000, 60 and 60 gives hours, e.g.
    ''' 1,900,000 ms gives about 0.53 hours.
    ''' </summary>
    Public Shared Sub TimerContinue_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerContinue.Elapsed
        Static _isTimerContinueBusy As Boolean
        If _isTimerContinueBusy Then
            If debugactive Then
                logger.write("Timer Main TimerContinue still running?")
                Exit Sub
            End If
        ElseIf (Environment.TickCount - starttime) / 1000 / 60 / 60 > 0.5 Then
            _isTimerContinueBusy = True
            Sendlicense("continue")
            _isTimerContinueBusy = False
        End If
    End Sub

End Class
