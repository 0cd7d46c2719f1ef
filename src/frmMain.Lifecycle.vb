Partial Public Class frmMain
    ' The open licence and add-camera windows, and the busy flags of three of the main window's handlers.
    Private _licenseInfo As license
    Private _addFvcxForm As frmAddFvcx
    Private _isDeviceFormOpening As Boolean
    Private _isServerBoxChanging As Boolean
    Private _isSecurityOpening As Boolean

    ''' <summary>
    ''' Fills the window from config, creates and starts the configured cameras and starts
    ''' TimerManager.
    ''' </summary>
    Private Sub myinit()
        LabelScriptWarning.Text = scriptwarning
        Labellicense.Text = Projectinfo
        PictureBoxPHP.Visible = webphpsupport
        set_read_values()

        For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            If configured(i).device > "" Then
                Dim nr As Integer = configured(i).fvcxnr
                CurrentCamConfiguring = configured(i).device
                Activity = "Start camera"
                Try
                    fvcx(nr) = New VideoCaptureForm
                    ' Its handle on this thread: the frame timer and the control's calls are marshalled to it.
                    Dim handle As IntPtr = fvcx(nr).Handle
                    If Not fvcx(nr).setDevice(configured(i).device, nr, nr + 1) Then
                        WarningServerLog = "Device " & configured(i).device & " not found"
                    End If
                Catch ex As Exception
                    WarningServerLog = "Could not start " & configured(i).device & ": " & ex.Message
                End Try
            End If
        Next
        CurrentCamConfiguring = ""
        rebuildListViewDevices = True

        TimerManager.Interval = TimerManagerinterval
        TimerManager.Start()
    End Sub

    ''' <summary>
    ''' Enables the window and shows it, minimized, hidden or in the tray as config says; closes
    ''' the splash screen. Callable from any thread.
    ''' </summary>
    Public Sub set_visibility()
        If Me.InvokeRequired Then
            Me.Invoke(New set_visibilityCallback(AddressOf set_visibility))
            Exit Sub
        End If
        Me.Enabled = True
        Try
            If MySplashScreen IsNot Nothing AndAlso MySplashScreen.IsHandleCreated Then
                MySplashScreen.BeginInvoke(New MethodInvoker(AddressOf MySplashScreen.Close))
            End If
        Catch ex As Exception
            If debugactive Then logger.write("close splash " & ex.Message)
        End Try
        ' A hidden window comes back through the tray icon.
        NotifyIcon1.Visible = config.MinimizeToTray Or config.StartHidden
        If config.StartHidden Then
            Me.Hide()
            ' Application.Run shows its main form when the loop starts: hide it again then.
            If Not Me.IsHandleCreated Then Me.CreateHandle()
            Me.BeginInvoke(New MethodInvoker(AddressOf Me.Hide))
        Else
            Me.Show()
            ' Application.Run shows and activates its main form when the loop starts: minimize then.
            If config.StartMinimized Then Me.BeginInvoke(New MethodInvoker(AddressOf Minimize))
        End If
    End Sub

    Private Sub Minimize()
        Me.WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Writes config.xml with the cameras, commands and proxies. Callable from any thread.
    ''' </summary>
    Public Sub write_config()
        If Me.InvokeRequired Then
            Me.Invoke(New write_configCallback(AddressOf write_config))
            Exit Sub
        End If
        Dim devices As New List(Of String)
        For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            If configured(i).device > "" Then devices.Add(configured(i).device)
        Next
        config.WebCamDevices = devices.ToArray
        ' One entry per slot, in the comma form set_config reads back.
        Dim commandlines(maxcommands - 1) As String
        For j As Integer = 0 To maxcommands - 1
            With CurrentCommands(j)
                If .name > "" Then
                    commandlines(j) = "'" & .name & "','" & .address & "','" & .command & "','" & .parameter & "','" & .show & "'"
                Else
                    commandlines(j) = ""
                End If
            End With
        Next
        config.Commands = commandlines
        Dim proxylines(maxproxies - 1) As String
        For j As Integer = 0 To maxproxies - 1
            With CurrentProxies(j)
                If .name > "" Then
                    proxylines(j) = "'" & .name & "','" & .address & "','" & .URL & "'"
                Else
                    proxylines(j) = ""
                End If
            End With
        Next
        config.Proxies = proxylines
        config.Projectinfo = Projectinfo
        SaveConfig(config, configdir() & "\config.xml", True)
        settingschanged = False
        UpdateServerLog = "Configuration saved"
    End Sub

    ''' <summary>
    ''' Shows the settings of config in the window's controls.
    ''' </summary>
    Public Sub set_read_values()
        textport.Text = Trim(Str(config.Port))
        textportexternal.Text = Trim(Str(config.ExternalPort))
        TextBoxHost.Text = config.HostName
        TextBoxDir.Text = config.DataDir
        TextBoxLogFile.Text = config.LogFile
        CheckBoxLogfile.Checked = config.LogFileActive
        TextBoxName.Text = config.WebCamName
        TextBoxText.Text = config.WebCamText
        tbURL.Text = config.LogiSphereURL
        tbCURL.Text = config.WebCamPage
        tbPURL.Text = config.WebCamPic
        CheckBoxListed.Checked = config.Listed
        CheckBoxAutoUpdateListed.Checked = config.AutoUpdateListed
        CheckBoxPublicScreen.Checked = config.PublicScreen
        CheckBoxAudio.Checked = config.AudioFeedback
        CheckBoxOrigin.Checked = config.ShowOrigin
        CountryLookupControl1.Visible = config.ShowOrigin
        CheckBoxTray.Checked = config.MinimizeToTray
        CheckBoxStartMinimized.Checked = config.StartMinimized
        CheckBoxRunOnStartUp.Checked = config.AutoStart
        CheckBoxDebug.Checked = config.Debug
        CheckBoxChat.Checked = config.ChatEnabled
        CheckBoxServer.Checked = config.UseServer
        PictureBoxKeys.Visible = config.ServerProtected

        CommandList.Items.Clear()
        For j As Integer = 0 To maxcommands - 1
            If CurrentCommands(j).name > "" Then CommandList.Items.Add(CurrentCommands(j).name)
        Next
        ListBoxProxies.Items.Clear()
        For j As Integer = 0 To maxproxies - 1
            If CurrentProxies(j).name > "" Then ListBoxProxies.Items.Add(CurrentProxies(j).name)
        Next
        rebuildListViewDevices = True
    End Sub

    ''' <summary>
    ''' Stops the timers, the web server and the cameras. Callable from any thread.
    ''' </summary>
    Public Sub stop_application()
        If Me.InvokeRequired Then
            Me.Invoke(New StopApplicationEventHandler(AddressOf stop_application))
            Exit Sub
        End If
        TimerManager.Stop()
        TimerSelfCheck.Stop()
        If serverrunning Then
            Try
                manage_server(False)
            Catch ex As Exception
                If debugactive Then logger.write("stop_application server " & ex.Message)
            End Try
        End If
        For i As Integer = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
            If fvcx(i) IsNot Nothing Then
                Try
                    fvcx(i).halt()
                Catch ex As Exception
                    If debugactive Then logger.write("stop_application fvcx(" & Trim(Str(i)) & ") " & ex.Message)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' A camera's log line goes to the server log.
    ''' </summary>
    Public Shared Sub OnLogEntry(ByVal line As String)
        UpdateServerLog = line
    End Sub

    ''' <summary>Sets the chat box (the chat window calls it when it closes); any thread.</summary>
    Public Sub CheckboxChatSetChecked(ByVal enabled As Boolean)
        If CheckBoxChat.InvokeRequired Then
            CheckBoxChat.Invoke(New CheckboxChatSetCheckedCallback(AddressOf CheckboxChatSetChecked), enabled)
        Else
            CheckBoxChat.Checked = enabled
        End If
    End Sub

    Private Sub TextBoxLogFile_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TextBoxLogFile.TextChanged
        If Not initdone Then Exit Sub
        config.LogFile = TextBoxLogFile.Text
        settingschanged = True
    End Sub

    ''' <summary>
    ''' Minimized, the window goes to the tray when config.MinimizeToTray is set; only as it becomes
    ''' minimized, since Show from the tray raises Resize while it still reads Minimized.
    ''' </summary>
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        Dim wasminimized As Boolean = Mainminimized
        Mainminimized = (Me.WindowState = FormWindowState.Minimized)
        If Mainminimized AndAlso Not wasminimized AndAlso config.MinimizeToTray Then
            NotifyIcon1.Visible = True
            Me.Hide()
        End If
    End Sub

    ''' <summary>A click on the tray icon shows the window again.</summary>
    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NotifyIcon1.Click
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Mainminimized = False
        Me.Activate()
        NotifyIcon1.Visible = config.MinimizeToTray
    End Sub

    ''' <summary>Closing checks the box being edited, as on Windows (Mono's close checks every box).</summary>
    Public Overrides Function ValidateChildren() As Boolean
        Return ValidateActiveControl(Me)
    End Function
End Class
