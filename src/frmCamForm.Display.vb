' Copies one camera's stored settings, taken from fvcx(CamIndex), into this form's controls, and
' provides thread-safe setters that other threads use to update the form. set_read_values fills
' the controls; its firstinit flag adds one-time work: filling the size lists, looking up the PTZ
' device, renaming the window and test-logging in to FTP. The display*running methods compare the
' running and active flags with the checkboxes and push only the differences through the setters.
' Each setter marshals itself onto the UI thread with Invoke when called from elsewhere. Green
' means running or active, yellow means configured but off, coral means no device is set.
Option Strict Off
Option Explicit On
Partial Public Class frmCamForm
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Signature of a one-Boolean checkbox setter, for marshalling through Invoke in the same way
    ''' as the callbacks used below.
    ''' </summary>
    Private Delegate Sub CheckBoxSphereSetEnabledCallback(ByVal enabled As Boolean)

    ''' <summary>
    ''' Pass firstinit as True only on the first fill. It also fills the size lists, probes the PTZ
    ''' device, sets the window title, tests the FTP login and sets the camera checkbox; later calls
    ''' only refresh values. Some steps also write back: empty sizes and zero motion triggers are
    ''' replaced from the controls.
    ''' </summary>
    Public Sub set_read_values(ByVal firstinit As Boolean)
        Dim deviceNumber As Integer
        Dim camProps As VideoCaptureForm.camstruc
        Dim changed As Boolean
        Dim deviceName As String
        Dim found As Boolean
        Dim ftpProps As VideoCaptureForm.ftpstruc
        Dim ftp As clsFTP
        Dim localSaveProps As VideoCaptureForm.localsavestruc

        ' Str puts a leading space before non-negative numbers, for example Str(5) gives " 5", so
        ' Trim is needed throughout for clean text.
        TextBoxMaxmjpeg.Text = Trim(Str(fvcx(CamIndex).cam_property.maxmjpeg))
        ' VB string comparison treats Nothing as "", so a missing name also falls back to the
        ' title. On first init this reads the title before it is replaced by the device name
        ' below.
        If fvcx(CamIndex).cam_property.name > "" Then
            TextBoxName.Text = fvcx(CamIndex).cam_property.name
        Else
            TextBoxName.Text = Me.Text
        End If

        If firstinit Then
            ' The size combo boxes must be filled before the stored sizes can be selected in them.
            init_sizes()
        End If

        camProps = fvcx(CamIndex).cam_property
        changed = False
        If camProps.inputvideosize > "" Then
            If comboboxVideoSize.SelectedItem IsNot camProps.inputvideosize Then
                ' FindString matches by prefix and returns -1 when nothing matches, and an index
                ' of -1 clears the selection.
                comboboxVideoSize.SelectedIndex = comboboxVideoSize.FindString(camProps.inputvideosize)
            End If
        Else
            ' When no size is stored, the first list entry becomes the stored default. This needs
            ' at least one item, or the assignment throws.
            comboboxVideoSize.SelectedIndex = 0
            camProps.inputvideosize = CStr(comboboxVideoSize.SelectedItem)
            changed = True
        End If
        If camProps.outputsize > "" Then
            If ComboBoxVoutputsize.Text <> camProps.outputsize Then
                Try
                    ' IndexOf returns -1 for a size that is not in the list, which leaves nothing
                    ' selected. Only exceptions are logged, and only when debugactive is set.
                    ComboBoxVoutputsize.SelectedIndex = ComboBoxVoutputsize.Items.IndexOf(camProps.outputsize)
                Catch ex As Exception
                    If debugactive Then
                        logger.write("unable to set selected output size " & camProps.outputsize & " " & ex.Message)
                    End If
                End Try
            End If
        Else
            ComboBoxVoutputsize.SelectedIndex = 0
            camProps.outputsize = CStr(ComboBoxVoutputsize.SelectedItem)
            changed = True
        End If
        If changed Then
            ' camProps is assigned back only when a default was filled in, so an unchanged
            ' configuration is not rewritten.
            fvcx(CamIndex).cam_property = camProps
        End If

        CheckBoxNoLimit.Checked = fvcx(CamIndex).cam_property.nolimit
        ' This only ever disables the box. A false nolimit leaves its Enabled state as it was.
        If fvcx(CamIndex).cam_property.nolimit Then
            TextBoxMaxmjpeg.Enabled = False
        End If

        ' An out-of-range rate is replaced by whatever the FrameRate box currently holds, parsed
        ' with Val, which yields 0 for non-numeric text.
        If fvcx(CamIndex).cam_property.framerates > frameratemax Or fvcx(CamIndex).cam_property.framerates < frameratemin Then
            MsgBox("Illegal Frame Ratethe frame rate has to be between " & Trim(Str(frameratemin)) & " and " & Trim(Str(frameratemax)), MsgBoxStyle.Exclamation, "Frame Rate")
            camProps.framerates = Val(FrameRate.Text)
            fvcx(CamIndex).cam_property = camProps
        End If
        FrameRate.Text = Trim(Str(fvcx(CamIndex).cam_property.framerates))
        ' Both timers get the same period of 1000 ms divided by the rate, rounded by CInt. For
        ' example, 25 fps gives 40 ms and 30 fps gives 33.33, which becomes 33 ms.
        fvcx(CamIndex).TimerGrabFrame.Interval = CInt(1000 / fvcx(CamIndex).cam_property.framerates)
        TimerCamFormFrame.Interval = CInt(1000 / fvcx(CamIndex).cam_property.framerates)

        TextBoxMinZoom.Text = Trim(Str(fvcx(CamIndex).cam_property.minzoom))
        TextBoxMaxZoom.Text = Trim(Str(fvcx(CamIndex).cam_property.maxzoom))
        CheckBoxDriverZoom.Checked = fvcx(CamIndex).cam_property.driverzoom
        CheckBoxInvertLeftRight.Checked = fvcx(CamIndex).ptz_property.invertleftright
        CheckBoxInvertUpDown.Checked = fvcx(CamIndex).ptz_property.invertupdown
        CheckBoxShowFramerate.Checked = fvcx(CamIndex).cam_property.showframerate
        CheckBoxPreviewAudio.Checked = fvcx(CamIndex).cam_property.previewaudio
        CheckBoxEnableHighres.Checked = fvcx(CamIndex).cam_property.enablehighres
        FrameRate.Text = Trim(Str(fvcx(CamIndex).cam_property.framerates))
        LocalSaveReplayFramerate.Text = Trim(Str(fvcx(CamIndex).localsave_property.motion.motionreplayframerate))
        CheckBoxLocalSaveMotionDetection.Checked = fvcx(CamIndex).localsave_property.motion.motioncheck
        CheckBoxLocalSaveSupressMotionDetection.Checked = fvcx(CamIndex).localsave_property.motion.motionnomove
        CheckBoxSavePos.Checked = fvcx(CamIndex).ptz_property.webcampossave
        CheckBoxRestorePos.Checked = fvcx(CamIndex).ptz_property.webcamposrestore

        ' The PTZ probe runs only on first init. Any exception in it is logged under debugactive
        ' and skips the rest of the probe.
        If firstinit Then
            If fvcx(CamIndex).ptz_property.tpdevice > "" Then
                Try
                    deviceName = fvcx(CamIndex).ptz_property.devicename
                    found = False
                    If debugactive Then
                        logger.write("search for tpdevice " & fvcx(CamIndex).ptz_property.tpdevice)
                    End If
                    ' The result decides whether the sphere checkbox stays usable. deviceNumber is
                    ' passed in and appears in the log line when the device is found.
                    found = fvcx(CamIndex).ptzfound(deviceNumber)
                    If deviceName.IndexOf(spherename) > -1 Then
                        CheckBoxUseAlternativeHoming.Visible = True
                    End If
                    ' For devices whose name contains TraPoName, the driver-zoom option is
                    ' unchecked and hidden.
                    If deviceName.IndexOf(TraPoName) > -1 Then
                        CheckBoxDriverZoom.Checked = False
                        CheckBoxDriverZoom.Visible = False
                    End If
                    If found Then
                        logger.write("    found  tpdevice " & fvcx(CamIndex).ptz_property.tpdevice & " as " & Str(deviceNumber))
                        ComboBoxSphere.SelectedIndex = ComboBoxSphere.Items.IndexOf(deviceName)
                        CheckBoxSphere.Checked = fvcx(CamIndex).ptz_property.active
                    Else
                        ' Disabling lasts for the life of the form, because later refreshes set
                        ' Checked but never Enabled.
                        CheckBoxSphere.Enabled = False
                        CheckBoxSphere.Checked = False
                    End If
                Catch ex As Exception
                    If debugactive Then
                        logger.write("Problem with selected device " & ex.Message)
                    End If
                End Try
            End If
        End If

        CheckBoxUseAlternativeHoming.Checked = fvcx(CamIndex).ptz_property.AlternativeHoming
        CheckBoxFollowMotion.Checked = fvcx(CamIndex).ptz_property.followMotion
        CheckBoxRestoreOnStartup.Checked = fvcx(CamIndex).ptz_property.webcamposrestore

        If firstinit Then
            If fvcx(CamIndex).cam_property.camdevice > "" Then
                ' On first init the window title becomes the camera device name.
                Me.Text = fvcx(CamIndex).cam_property.camdevice
            End If
        End If

        With fvcx(CamIndex).ftp_property
            CheckBoxFTP.Checked = .active
            CheckBoxFTPMotionDetection.Checked = .motion.motioncheck
            CheckBoxFTPmotionSound.Checked = .motion.motionbeep
            CheckBoxFTPSaveCaption.Checked = .SaveCaption
            CheckBoxFTPSupressMotionDetection.Checked = .motion.motionnomove
            CheckBoxFTPTimeFile.Checked = .FTPTimeFile
            TextBoxFtpdir.Text = .ftpdir
            TextBoxFTPfile.Text = .ftpfile
            ftpport.Text = CStr(.ftpport)
            TextBoxFTPMotionIgnoreFirst.Text = CStr(.motion.MotionIgnoreFirst)
            TextBoxFTPSaveInterval.Text = CStr(.saveinterval)
            ftphost.Text = .ftphost
            ftpuser.Text = .ftpuser
            ftppassword.Text = .ftppassword
            With .motion
                ' An empty sound file shows the default motion.wav under startpath in the box but
                ' does not store it.
                If .musicfile = "" Then
                    FTPmusicfile.Text = startpath & "motion.wav"
                Else
                    FTPmusicfile.Text = .musicfile
                End If
                ' A trigger of 0 or less is not shown. Instead, the value already in the text box
                ' is parsed with CInt and stored, so that box must hold an integer.
                If .MotionTrigger > 0 Then
                    TextBoxFTPMOtionTrigger.Text = CStr(.MotionTrigger)
                Else
                    ftpProps = fvcx(CamIndex).ftp_property
                    ftpProps.motion.MotionTrigger = CInt(TextBoxFTPMOtionTrigger.Text)
                    fvcx(CamIndex).ftp_property = ftpProps
                End If
                CheckBoxFTPAutoTrigger.Checked = .AutoTrigger
                TextBoxFTPUserIdleTime.Text = Trim(Str(.motionidleuserminutes))
                CheckBoxFTPUserIdle.Checked = .motiondetectidleuser
                TextBoxFTPMotionIgnoreFirst.Text = CStr(.MotionIgnoreFirst)
                CheckBoxFTPSupressMotionDetection.Checked = .motionnomove
                CheckBoxFTPmotionSound.Checked = .motionbeep
            End With
        End With

        If CheckBoxFTP.Checked Then
            ' The FTP login test runs only on first init with FTP checked. A False return and an
            ' exception are handled alike: FTP is unchecked and the box is turned yellow.
            If firstinit Then
                CheckBoxFTP.BackColor = Color.LightGreen
                ftp = New clsFTP()
                ftp.RemoteHostFTPServer = ftphost.Text
                ftp.RemotePassword = ftppassword.Text
                ftp.RemoteUser = ftpuser.Text
                ftp.RemotePath = TextBoxFtpdir.Text
                ftp.RemotePort = CInt(ftpport.Text)
                Try
                    If Not ftp.Login() Then
                        MsgBox("FTP Login failed during config read", MsgBoxStyle.Exclamation, GroupBoxFTP.Text)
                        CheckBoxFTP.Checked = False
                        CheckBoxFTP.BackColor = Color.LightYellow
                    End If
                Catch ex As Exception
                    If debugactive Then
                        logger.write("ftp login failed during config read " & ex.Message)
                    End If
                    MsgBox("FTP Login failed during config read", MsgBoxStyle.Exclamation, GroupBoxFTP.Text)
                    CheckBoxFTP.Checked = False
                    CheckBoxFTP.BackColor = Color.LightYellow
                End Try
                ' Runs after both success and failure, but not if the FTP client is created
                ' without error and then the login throws outside the Try.
                ftp.CloseConnection()
            End If
        Else
            CheckBoxFTP.BackColor = Color.LightYellow
        End If
        ' The color is recomputed from the final checked state, so it overrides the colors set in
        ' the branches above.
        If CheckBoxFTP.Checked Then
            CheckBoxFTP.BackColor = Color.LightGreen
        Else
            CheckBoxFTP.BackColor = Color.LightYellow
        End If

        ' Camera and sphere start yellow when a device is configured. The display*running methods
        ' later turn them green while running.
        If fvcx(CamIndex).cam_property.camdevice > "" Then
            CheckBoxCam.BackColor = Color.LightYellow
        Else
            CheckBoxCam.BackColor = Color.LightCoral
        End If
        If fvcx(CamIndex).ptz_property.tpdevice > "" Then
            CheckBoxSphere.BackColor = Color.LightYellow
        Else
            CheckBoxSphere.BackColor = Color.LightCoral
        End If

        ' The stored quality must lie within the scroll bar's Minimum..Maximum range, or setting
        ' Value throws ArgumentOutOfRangeException.
        HScrollBarQuality.Value = fvcx(CamIndex).cam_property.videoquality
        picturequality.Text = Trim(Str(fvcx(CamIndex).cam_property.videoquality))
        If fvcx(CamIndex).ptz_property.devicename > "" Then
            CheckBoxSphere.Checked = fvcx(CamIndex).ptz_property.active
        End If

        With fvcx(CamIndex).localsave_property
            TextBoxLocalSaveInterval.Text = Trim(Str(.saveinterval))
            TextBoxLocalSaveDir.Text = .LocalSaveDir
            TextBoxLocalSaveFile.Text = .localsavefile
            ' As with FTP, the color follows active: green when set and yellow when not.
            CheckBoxLocalSave.Checked = .active
            CheckBoxLocalSaveSaveOnWeb.Checked = .saveonwebaccess
            CheckBoxLocalSaveTimeFile.Checked = .LocalSaveTimeFile
            CheckBoxLocalSaveCaption.Checked = .SaveCaption
            If .active Then
                CheckBoxLocalSave.BackColor = Color.LightGreen
            Else
                CheckBoxLocalSave.BackColor = Color.LightYellow
            End If
            With .motion
                TextBoxLocalSaveMotionIgnoreFirst.Text = CStr(.MotionIgnoreFirst)
                TextBoxLocalSaveReplay.Text = CStr(.motionreplaycount)
                ' Same rule as for FTP: a trigger of 0 or less is replaced by the integer parsed
                ' from the text box.
                If .MotionTrigger > 0 Then
                    TextBoxLocalSaveMotionTrigger.Text = CStr(.MotionTrigger)
                Else
                    localSaveProps = fvcx(CamIndex).localsave_property
                    localSaveProps.motion.MotionTrigger = CInt(TextBoxLocalSaveMotionTrigger.Text)
                    fvcx(CamIndex).localsave_property = localSaveProps
                End If
                CheckBoxLocalSaveAutoTrigger.Checked = .AutoTrigger
                LocalSaveReplayFramerate.Text = CStr(.motionreplayframerate)
                CheckBoxLocalSaveSupressMotionDetection.Checked = .motionnomove
                CheckBoxLocalSaveUserIdle.Checked = .motiondetectidleuser
                TextBoxLocalSaveUserIdleTime.Text = Trim(Str(.motionidleuserminutes))
                CheckBoxLocalSaveMotionBeep.Checked = .motionbeep
                ' The default sound path is only displayed, as with the FTP sound file.
                If .musicfile = "" Then
                    LocalSavemusicfile.Text = startpath & "motion.wav"
                Else
                    LocalSavemusicfile.Text = .musicfile
                End If
            End With
        End With

        CheckBoxShowFramerate.Checked = fvcx(CamIndex).cam_property.showframerate
        ' This runs unconditionally, so it overrides the found/not-found Checked state from the
        ' first-init probe. Only the Enabled state from that probe survives.
        CheckBoxSphere.Checked = fvcx(CamIndex).ptz_property.active
        CheckBoxVserver.Checked = fvcx(CamIndex).vserver_property.active
        If firstinit Then
            If fvcx(CamIndex).cam_property.camdevice > "" Then
                CheckBoxCam.Checked = fvcx(CamIndex).cam_property.active
            End If
        End If
        ' Called only after every control has been filled, so it sees the final values.
        OptionsVideoSave()
        ' Cleared only after the whole refresh has finished.
        fvcx(CamIndex).Reconfigured = False
    End Sub

    ''' <summary>
    ''' Syncs the video server checkbox with the flags. Each property is written only when it
    ''' differs, so repeated calls do not marshal to the UI thread needlessly.
    ''' </summary>
    Public Sub displayvserverrunning()

        If fvcx(CamIndex).vserver_property.vserverrunning Then
            If CheckBoxVserver.BackColor <> Drawing.Color.LightGreen Then
                Me.CheckBoxVserverSetBackColor(Color.LightGreen)
            End If
        Else
            If CheckBoxVserver.BackColor <> Drawing.Color.LightYellow Then
                Me.CheckBoxVserverSetBackColor(Color.LightYellow)
            End If
        End If

        If CheckBoxVserver.Checked <> fvcx(CamIndex).vserver_property.active Then
            ' autogui is True only while the code sets Checked. Invoke waits for the UI thread to
            ' finish, so the flag stays raised for the whole change.
            autogui = True
            Me.CheckBoxVserverSetChecked(fvcx(CamIndex).vserver_property.active)
            autogui = False
        End If

    End Sub

    ''' <summary>
    ''' Same compare-then-set pattern as the video server, here for the PTZ sphere checkbox.
    ''' </summary>
    Public Sub displayptzrunning()

        ' if the maintenance thread is updating is the display update enabled -> true
        If fvcx(CamIndex).ptz_property.ptzrunning Then
            If CheckBoxSphere.BackColor <> Drawing.Color.LightGreen Then
                Me.CheckBoxSphereSetBackColor(Color.LightGreen)
            End If
        Else
            If CheckBoxSphere.BackColor <> Drawing.Color.LightYellow Then
                Me.CheckBoxSphereSetBackColor(Color.LightYellow)
            End If
        End If

        ' Mirrors the stored active flag into the checkbox, with autogui raised for the duration
        ' of the change.
        If CheckBoxSphere.Checked <> fvcx(CamIndex).ptz_property.active Then
            autogui = True
            Me.CheckBoxSphereSetChecked(fvcx(CamIndex).ptz_property.active)
            autogui = False
        End If


    End Sub

    ''' <summary>
    ''' Same compare-then-set pattern, here for the camera checkbox, driven by camrunning and
    ''' active.
    ''' </summary>
    Public Sub displaycamrunning()

        ' if the maintenance thread is updating is the display update enabled -> true
        If fvcx(CamIndex).cam_property.camrunning Then
            If CheckBoxCam.BackColor <> Drawing.Color.LightGreen Then
                Me.CheckBoxCamSetBackColor(Color.LightGreen)

            End If
        Else
            If CheckBoxCam.BackColor <> Drawing.Color.LightYellow Then
                Me.CheckBoxCamSetBackColor(Color.LightYellow)

            End If
        End If

        ' As above, autogui is raised only while the camera checkbox is changed from code.
        If CheckBoxCam.Checked <> fvcx(CamIndex).cam_property.active Then
            autogui = True
            Me.CheckBoxCamSetChecked(fvcx(CamIndex).cam_property.active)
            autogui = False
        End If

    End Sub

    ''' <summary>
    ''' The check uses GroupBoxVserver's thread, but ButtonConfigureVServer is the control that
    ''' changes. This works while both belong to this form's thread.
    ''' </summary>
    Private Sub VserverOptionsSetEnabled(ByVal enabled As Boolean)
        If Me.GroupBoxVserver.InvokeRequired Then
            Dim d As New VserverOptionsSetEnabledCallback(AddressOf VserverOptionsSetEnabled)
            Try

                ' Invoke re-enters this method on the UI thread, where InvokeRequired is False,
                ' and waits for it to finish before returning.
                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.ButtonConfigureVServer.Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' Same self-marshalling pattern for the whole video server group box.
    ''' </summary>
    Private Sub GroupBoxVserverSetEnabled(ByVal enabled As Boolean)
        If Me.GroupBoxVserver.InvokeRequired Then
            Dim d As New GroupBoxVserverSetEnabledCallback(AddressOf GroupBoxVserverSetEnabled)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.GroupBoxVserver.Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for the video server checkbox's Enabled state.
    ''' </summary>
    Private Sub CheckBoxVserverSetEnabled(ByVal enabled As Boolean)
        If Me.CheckBoxVserver.InvokeRequired Then
            Dim d As New CheckBoxVserverSetEnabledCallback(AddressOf CheckBoxVserverSetEnabled)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.CheckBoxVserver.Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' The parameter is named enabled but sets Checked. This is the path displayptzrunning uses
    ''' from other threads.
    ''' </summary>
    Private Sub CheckBoxSphereSetChecked(ByVal enabled As Boolean)
        If Me.CheckBoxSphere.InvokeRequired Then
            Dim d As New CheckBoxSphereSetCheckedCallback(AddressOf CheckBoxSphereSetChecked)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.CheckBoxSphere.Checked = enabled
        End If
    End Sub

    ''' <summary>
    ''' Sets the camera checkbox's Checked state, marshalling to the UI thread when needed.
    ''' </summary>
    Private Sub CheckBoxCamSetChecked(ByVal enabled As Boolean)
        If Me.CheckBoxCam.InvokeRequired Then
            Dim d As New CheckBoxCamSetCheckedCallback(AddressOf CheckBoxCamSetChecked)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.CheckBoxCam.Checked = enabled
        End If
    End Sub


    ''' <summary>
    ''' Sets the video server checkbox's Checked state, used by displayvserverrunning.
    ''' </summary>
    Private Sub CheckBoxVserverSetChecked(ByVal enabled As Boolean)
        If Me.CheckBoxVserver.InvokeRequired Then
            Dim d As New CheckBoxVserverSetCheckedCallback(AddressOf CheckBoxVserverSetChecked)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.CheckBoxVserver.Checked = enabled
        End If
    End Sub

    ''' <summary>
    ''' A single flag turns the video file and video options group boxes on or off together.
    ''' </summary>
    Private Sub GroupBoxVideoSetEnabled(ByVal enabled As Boolean)
        If Me.GroupBoxVideoFile.InvokeRequired Then
            Dim d As New GroupBoxVideoSetEnabledCallback(AddressOf GroupBoxVideoSetEnabled)
            Try

                Me.Invoke(d, New Object() {enabled})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.GroupBoxVideoFile.Enabled = enabled
            Me.GroupBoxVideoOptions.Enabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' Brackets let text be used as the parameter name. VB is case-insensitive, so text and [text]
    ''' below are the same variable.
    ''' </summary>
    Private Sub LabelHoriztSetText(ByVal [text] As String)
        If Me.LabelHorizt.InvokeRequired Then
            Dim d As New LabelHoriztSetTextCallback(AddressOf LabelHoriztSetText)
            Try

                Me.Invoke(d, New Object() {text})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.LabelHorizt.Text = [text]
        End If
    End Sub

    ''' <summary>
    ''' Same self-marshalling text setter, for the vertical label.
    ''' </summary>
    Private Sub LabelVerttSetText(ByVal [text] As String)
        If Me.LabelVertt.InvokeRequired Then
            Dim d As New LabelVerttSetTextCallback(AddressOf LabelVerttSetText)
            Try

                Me.Invoke(d, New Object() {text})
            Catch ex As Exception
                ' do nothing, program shutting down
            End Try

        Else
            Me.LabelVertt.Text = [text]
        End If
    End Sub

End Class
