' Keeps the camera form's controls and one camera's settings in step. A set of setter methods lets
' worker threads change labels, check boxes, a progress bar, group boxes and the recording button
' by marshalling the call onto the UI thread. Event handlers take values from the controls and
' store them in the settings of fvcx(CamIndex): each reads a settings property into a local,
' changes fields, and assigns the local back. The flags initdone and autogui keep handlers from
' writing settings while the form is being filled in. The busy flags stop a handler from acting
' again when it re-enters itself by setting its own check box.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Runtime.InteropServices

Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' When called from a worker thread, InvokeRequired is true, so the method wraps itself in a
    ''' delegate and Invoke runs it again on the UI thread, where the Else branch does the
    ''' assignment. Any exception from Invoke is discarded, so the label keeps its old text.
    ''' </summary>
    Private Sub LabelVideoServerInfoSetText(ByVal [text] As String)
        If LabelVideoServerInfo.InvokeRequired Then
            Dim d As New LabelVideoServerInfoSetTextCallback(AddressOf LabelVideoServerInfoSetText)
            Try
                ' Invoke is synchronous: the calling thread waits here until the UI thread has run
                ' the delegate.
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelVideoServerInfo.Text = text
        End If
    End Sub
    ''' <summary>
    ''' Uses the same marshalling pattern as LabelVideoServerInfoSetText, for the local-save motion
    ''' level label.
    ''' </summary>
    Private Sub LabelMotionLevelLocalSaveSetText(ByVal [text] As String)
        If LabelMotionLevelLocalSave.InvokeRequired Then
            Dim d As New LabelMotionLevelLocalSaveSetTextCallback(AddressOf LabelMotionLevelLocalSaveSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelMotionLevelLocalSave.Text = text
        End If
    End Sub
    Private Sub LabelmotionlevelFTPUploadSetText(ByVal [text] As String)
        If LabelmotionlevelFTPUpload.InvokeRequired Then
            ' The delegate type and the method differ only in letter case, which Visual Basic
            ' ignores.
            Dim d As New LabelMotionLevelFTPUploadSetTextCallback(AddressOf LabelmotionlevelFTPUploadSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelmotionlevelFTPUpload.Text = text
        End If
    End Sub
    ''' <summary>
    ''' Uses the same marshalling pattern, for the video-save motion level label.
    ''' </summary>
    Private Sub LabelMotionLevelVideoSaveSetText(ByVal [text] As String)
        If LabelMotionLevelVideoSave.InvokeRequired Then
            Dim d As New LabelMotionLevelVideoSaveSetTextCallback(AddressOf LabelMotionLevelVideoSaveSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelMotionLevelVideoSave.Text = text
        End If
    End Sub
    ''' <summary>
    ''' The parameter is named Color, and the lowercase color in the Else branch refers to that same
    ''' parameter because Visual Basic names are case-insensitive.
    ''' </summary>
    Private Sub CheckBoxCamSetBackColor(ByVal Color As System.Drawing.Color)
        If CheckBoxCam.InvokeRequired Then
            Dim d As New CheckBoxCamSetBackColorCallback(AddressOf CheckBoxCamSetBackColor)
            Try
                Me.Invoke(d, New Object() {Color})
            Catch ex As System.Exception

            End Try
        Else
            CheckBoxCam.BackColor = color
        End If
    End Sub

    Private Sub CheckBoxSphereSetBackColor(ByVal Color As System.Drawing.Color)
        If CheckBoxSphere.InvokeRequired Then
            Dim d As New CheckBoxSphereSetBackColorCallback(AddressOf CheckBoxSphereSetBackColor)
            Try
                Me.Invoke(d, New Object() {Color})
            Catch ex As System.Exception

            End Try
        Else
            CheckBoxSphere.BackColor = color
        End If
    End Sub
    Private Sub CheckBoxVserverSetBackColor(ByVal Color As System.Drawing.Color)
        If CheckBoxVserver.InvokeRequired Then
            Dim d As New CheckBoxVserverSetBackColorCallback(AddressOf CheckBoxVserverSetBackColor)
            Try
                Me.Invoke(d, New Object() {Color})
            Catch ex As System.Exception

            End Try
        Else
            CheckBoxVserver.BackColor = color
        End If
    End Sub

    ''' <summary>
    ''' ProgressBar.Value throws ArgumentOutOfRangeException for a value outside Minimum..Maximum.
    ''' On the UI thread that exception reaches the caller, but when the call comes through Invoke
    ''' it is swallowed by the empty Catch.
    ''' </summary>
    Private Sub ProgressBarZoomSetValue(ByVal Value As Integer)
        If ProgressBarZoom.InvokeRequired Then
            Dim d As New ProgressBarZoomSetValueCallback(AddressOf ProgressBarZoomSetValue)
            Try
                Me.Invoke(d, New Object() {Value})
            Catch ex As System.Exception

            End Try
        Else
            ProgressBarZoom.Value = Value
        End If
    End Sub
    ''' <summary>
    ''' Adding a control must happen on the thread that owns the group box. The log line is written
    ''' only in the UI-thread branch, so each add logs once even when it arrives through Invoke.
    ''' </summary>
    Private Sub GroupBoxLivePTZControlsAdd(ByVal Control As Control)
        If GroupBoxLivePTZ.InvokeRequired Then
            Dim d As New GroupBoxLivePTZControlsAddCallback(AddressOf GroupBoxLivePTZControlsAdd)
            Try
                Me.Invoke(d, New Object() {Control})
            Catch ex As System.Exception

            End Try
        Else
            GroupBoxLivePTZ.Controls.Add(Control)
            If debugactive Then logger.write("Added video control to GroupboxLivePTZ")
        End If
    End Sub
    Private Sub GroupBoxLiveControlsAdd(ByVal Control As Control)
        If GroupBoxLive.InvokeRequired Then
            Dim d As New GroupBoxLiveControlsAddCallback(AddressOf GroupBoxLiveControlsAdd)
            Try
                Me.Invoke(d, New Object() {Control})
            Catch ex As System.Exception

            End Try
        Else
            GroupBoxLive.Controls.Add(Control)
            If debugactive Then logger.write("Added video control to GroupboxLive")
        End If
    End Sub
    ''' <summary>
    ''' Returns nothing. The text is left in the field SelectedTabText instead. Because Invoke
    ''' waits, a worker thread can read that field as soon as this call returns.
    ''' </summary>
    Private Sub GetTabControlSelectedTabText()
        If TabControl.InvokeRequired Then
            Dim d As New GetTabControlSelectedTabTextCallback(AddressOf GetTabControlSelectedTabText)
            Try
                Me.Invoke(d, New Object() {})
            Catch ex1 As System.Exception
            Catch ex As System.Exception
                If debugactive Then logger.write("Error in GetTabControlSelectedTabText: " & ex.Message)
            End Try
        Else
            ' SelectedTab is Nothing when the tab control has no pages, so the tab control needs
            ' at least one page.
            SelectedTabText = TabControl.SelectedTab.Text
        End If
    End Sub

    ''' <summary>
    ''' Checks the form's InvokeRequired instead of the label's. Both belong to the same UI thread.
    ''' </summary>
    Private Sub LabelRecordingSetVisible(ByVal visible As Boolean)
        If Me.InvokeRequired Then
            Dim d As New LabelRecordingSetVisibleCallback(AddressOf LabelRecordingSetVisible)
            Try
                Me.Invoke(d, New Object() {visible})
            Catch ex As System.Exception

            End Try
        Else
            LabelRecording.Visible = visible
        End If
    End Sub
    ''' <summary>
    ''' Uses the same marshalling pattern for the recording button's caption.
    ''' ButtonRecordingSetEnabled below does the same for its Enabled state.
    ''' </summary>
    Private Sub ButtonRecordingSetText(ByVal [text] As String)
        If ButtonRecording.InvokeRequired Then
            Dim d As New ButtonRecordingSetTextCallback(AddressOf ButtonRecordingSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            ButtonRecording.Text = text
        End If
    End Sub
    Private Sub ButtonRecordingSetEnabled(ByVal enabled As Boolean)
        If ButtonRecording.InvokeRequired Then
            Dim d As New ButtonRecordingSetEnabledCallback(AddressOf ButtonRecordingSetEnabled)
            Try
                Me.Invoke(d, New Object() {enabled})
            Catch ex As System.Exception

            End Try
        Else
            ButtonRecording.Enabled = enabled
        End If
    End Sub
    ''' <summary>
    ''' Uses the same marshalling pattern for the label showing the last FTP save.
    ''' </summary>
    Private Sub LabelFTPLastSaveSetText(ByVal [text] As String)
        If LabelFTPLastSave.InvokeRequired Then
            Dim d As New LabelFTPLastSaveSetTextCallback(AddressOf LabelFTPLastSaveSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelFTPLastSave.Text = text
        End If
    End Sub
    ''' <summary>
    ''' Uses the same marshalling pattern for the label showing the last local save.
    ''' </summary>
    Private Sub LabelLocalSaveLastSaveSetText(ByVal [text] As String)
        If LabelLocalSaveLastSave.InvokeRequired Then
            Dim d As New LabelLocalSaveLastSaveSetTextCallback(AddressOf LabelLocalSaveLastSaveSetText)
            Try
                Me.Invoke(d, New Object() {[text]})
            Catch ex As System.Exception

            End Try
        Else
            LabelLocalSaveLastSave.Text = text
        End If
    End Sub

    '******************************
    '*Let the form not close in case windows wants to logoff
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Windows sends WM_QUERYENDSESSION to each top-level window when a logoff, shutdown or
        ' reboot begins. Setting the shared abort flag also makes
        ' TextBoxFTPSaveInterval_Validating skip its dialog.
        If m.Msg = WM_QUERYENDSESSION Then
            If debugactive Then logger.write("CamForm queryendsession: this is a logoff, shutdown, or reboot")
            abort = True
        End If

        Try
            ' Exceptions from the base window procedure are discarded, so message handling goes on
            ' to the abort check below.
            MyBase.WndProc(m)
        Catch ex As Exception
        End Try

        ' For WM_QUERYENDSESSION, a nonzero result tells Windows the application agrees to end the
        ' session. abort is never cleared here, so every later message also gets result 1.
        If abort Then m.Result = New IntPtr(1)
    End Sub
    ''' <summary>
    ''' Maps the chosen item name to a device with getTPDevice. If PTZ is active and the device
    ''' really changed, it closes the old device and turns the feature off. If SelectedItem is
    ''' Nothing, ToString throws, and the Catch closes the device without storing anything.
    ''' </summary>
    Private Sub ComboBoxSphere_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxSphere.SelectedValueChanged
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        Try
            Dim oldDevice As String = ptz.tpdevice
            ptz.tpdevice = fvcx(CamIndex).getTPDevice(ComboBoxSphere.SelectedItem.ToString)
            If CheckBoxSphere.Checked And Not oldDevice = ptz.tpdevice Then
                fvcx(CamIndex).ptzCloseDevice()
                ' Unchecking fires CheckBoxSphere_CheckedChanged at once. That handler still reads
                ' active as True, so after init it writes active False and sleeps 400 ms before
                ' this handler stores its own local at the next assignment.
                CheckBoxSphere.Checked = False
                CheckBoxSphere.BackColor = System.Drawing.Color.LightCoral
                ' The copy stored below is off too, as the box now is.
                ptz.active = False
            End If
            fvcx(CamIndex).ptz_property = ptz
        Catch ex As System.Exception
            fvcx(CamIndex).ptzCloseDevice()
            CheckBoxSphere.BackColor = System.Drawing.Color.LightYellow
            If debugactive Then logger.write("Error in Selected Device changed " & ex.Message & " at " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the homing choice in the PTZ settings. Unlike FollowMotion and the invert options, it
    ''' does not set settingschanged.
    ''' </summary>
    Private Sub CheckBoxUseAlternativeHoming_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxUseAlternativeHoming.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        ptz.AlternativeHoming = CheckBoxUseAlternativeHoming.Checked
        fvcx(CamIndex).ptz_property = ptz
    End Sub
    Private Sub CheckBoxFollowMotion_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxFollowMotion.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        ptz.followMotion = CheckBoxFollowMotion.Checked
        fvcx(CamIndex).ptz_property = ptz
        fvcx(CamIndex).settingschanged = True
    End Sub
    Private Sub CheckBoxRestoreOnStartup_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxRestoreOnStartup.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        ptz.webcamposrestore = CheckBoxRestoreOnStartup.Checked
        fvcx(CamIndex).ptz_property = ptz
    End Sub
    Private Sub ButtonSaveCamPos_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveCamPos.Click
        If Not initdone Then Exit Sub
        If savecamposbusy Then Exit Sub
        savecamposbusy = True
        ' savecamposbusy ignores clicks that arrive while a save is in progress. The current pan, tilt
        ' and zoom are stored as the restore position.
        Dim ptz As VideoCaptureForm.PtzSettings = fvcx(CamIndex).ptz_property
        ' The stored position is the device's current horizontal and vertical position plus the
        ' zoom value held by the zoomer. Clearing webcampossave is part of the same write.
        ptz.webcamposx = fvcx(CamIndex).ptzHpos()
        ptz.webcamposy = fvcx(CamIndex).ptzVpos()
        ptz.webcamposz = fvcx(CamIndex).zoomer.zoom
        ptz.webcampossave = False
        fvcx(CamIndex).ptz_property = ptz
        savecamposbusy = False
    End Sub

    Private Sub comboboxVideoSize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles comboboxVideoSize.SelectedIndexChanged
        If initdone Then
            Try
                Dim cam As VideoCaptureForm.camstruc
                cam = fvcx(CamIndex).cam_property
                ' The new size goes to the device first. If SetInputVideoSize throws, the Catch
                ' skips the assignments below and the stored inputvideosize keeps its old value.
                fvcx(CamIndex).SetInputVideoSize(comboboxVideoSize.Text)
                cam.inputvideosize = CType(comboboxVideoSize.SelectedItem, String)
                fvcx(CamIndex).cam_property = cam
            Catch ex As System.Exception
                If debugactive Then logger.write("Error in videosize changed " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub ComboBoxVideoInputs_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxVideoInputs.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Dim cam As VideoCaptureForm.camstruc

        Try
            cam = fvcx(CamIndex).cam_property
            Dim i As Integer
            ' VideoInputsText and videoinputs are parallel arrays: the name at position i belongs
            ' to the input number at position i. For example, names {"Composite","S-Video"} with
            ' inputs {0,1} and "S-Video" chosen set VideoInputIndex to 1. The first matching name
            ' wins, and no match changes nothing.
            For i = 0 To fvcx(CamIndex).VideoInputsText.GetLength(0) - 1
                If fvcx(CamIndex).VideoInputsText(i) = ComboBoxVideoInputs.Text Then
                    fvcx(CamIndex).vcx.VideoInputIndex = fvcx(CamIndex).videoinputs(i)
                    cam.selectedVideoInput = fvcx(CamIndex).videoinputs(i)
                    fvcx(CamIndex).cam_property = cam
                    Exit For
                End If
            Next i
        Catch ex As System.Exception
            If debugactive Then logger.write("Error in video input changed " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One Leave handler serves three rate boxes. A valid value is stored here only for FrameRate.
    ''' Invalid text in any of the three is put back from its stored setting.
    ''' </summary>
    Private Sub framerate_leaving(ByVal sender As Object, ByVal e As System.EventArgs) Handles FrameRate.Leave, TextBoxVideoCaptureRate.Leave, LocalSaveReplayFramerate.Leave
        If FramerateIsValid(sender, "Frame Rate") Then
            ' The capture and replay rates are stored by their own Validated handlers.
            If sender IsNot FrameRate Then Exit Sub
            Dim cam As VideoCaptureForm.camstruc
            cam = fvcx(CamIndex).cam_property
            ' Val reads the leading number, so "12fps" becomes 12, and text with no leading number
            ' becomes 0.
            cam.framerates = Val(FrameRate.Text)
            fvcx(CamIndex).cam_property = cam
            If cam.active Then
                Me.Cursor = Cursors.WaitCursor
                TimerCamFormFrame.Stop()
                ' The timer interval is the frame period in milliseconds. At 5 fps it is 1000/5 =
                ' 200. At 3 fps, CInt rounds 333.33 to 333. At 0.5 fps it is 2000. Stopping and
                ' starting restarts the period at once.
                TimerCamFormFrame.Interval = CInt(1000 / cam.framerates)
                TimerCamFormFrame.Start()
                Me.Cursor = Cursors.Default
            Else
                ' While the camera is inactive, only the interval is changed, ready for when
                ' CheckBoxCam starts the timer.
                TimerCamFormFrame.Interval = CInt(1000 / cam.framerates)
            End If
        ElseIf sender Is FrameRate Then
            ' An invalid entry is replaced with the stored rate of the box that was left.
            FrameRate.Text = fvcx(CamIndex).cam_property.framerates
        ElseIf sender Is TextBoxVideoCaptureRate Then
            ' With Option Strict Off, the stored numeric rate is converted to text implicitly.
            TextBoxVideoCaptureRate.Text = fvcx(CamIndex).videosave_property.svframerate
        Else
            LocalSaveReplayFramerate.Text = fvcx(CamIndex).localsave_property.motion.motionreplayframerate
        End If
    End Sub
    Private Function FramerateIsValid(ByVal sender As Object, ByVal title As String) As Boolean
        Dim rate As Decimal
        If sender Is FrameRate Then
            rate = Val(FrameRate.Text)
        ElseIf sender Is TextBoxVideoCaptureRate Then
            rate = Val(TextBoxVideoCaptureRate.Text)
        ElseIf sender Is LocalSaveReplayFramerate Then
            rate = Val(LocalSaveReplayFramerate.Text)
        End If

        Dim maxr As Decimal
        If sender Is FrameRate Then
            If fvcx(CamIndex).cam_property.camurl.StartsWith("http://") Then 'Network Camera devices
                'Now that record is on a different timer ..it can stream at the rate it has available
                maxr = 1
            Else
                maxr = frameratemax
            End If
        Else
            maxr = frameratemax
        End If

        ' The lower bound is 1/300, one frame every 300 seconds. The message rounds it to 0.003.
        ' If the sender is none of the three boxes, rate stays 0 and the check fails.
        If Val(rate) > maxr Or Val(rate) < 0.00333333333333333# Then
            ' Trim removes the leading space that Str puts before a positive number.
            MsgBox("Illegal Frame Ratethe frame rate has to be between " & Trim(Str(0.003)) & " and " & Trim(Str(maxr)), _
                    MsgBoxStyle.Exclamation, title)
            FramerateIsValid = False
        Else
            FramerateIsValid = True
        End If
    End Function

    ''' <summary>
    ''' Five Save buttons on different tabs share this handler. Each writes the whole configuration
    ''' of the current camera, not only its own tab.
    ''' </summary>
    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveDevices.Click, ButtonSave.Click, buttontimersave.Click, ButtonFTPSave.Click, ButtonVideoSave.Click
        fvcx(CamIndex).write_config()
    End Sub

    Private Sub PictureBoxSent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBoxSent.Click
        If serverrunning Then
            ' Process.Start with a URL opens it in the default browser. The message box is shown
            ' instead while the web server is off.
            System.Diagnostics.Process.Start(config_property.LogiSphereURL)
        Else
            MsgBox("This will start a browser to look at your pages" & vbCrLf & "once the webserver is on.", MsgBoxStyle.Information, "Start Browser")
        End If
    End Sub

    Private Sub CheckBoxSphere_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSphere.CheckedChanged
        If CheckBoxSphere.Checked Then
            CheckBoxSphere.BackColor = Color.LightGreen
            PictureBoxDeliver.Cursor = Cursors.Cross
            PictureBoxAim.Cursor = PictureBoxDeliver.Cursor
        Else
            CheckBoxSphere.BackColor = Color.LightYellow
            PictureBoxDeliver.Cursor = Cursors.Default
            PictureBoxAim.Cursor = PictureBoxDeliver.Cursor
            PictureBoxAim.Image = PictureBoxLogiLiveImg.Image
        End If
        ' The look of the box and the enabled state of the test group and driver zoom follow the
        ' box before any guard, so they update even during init or a nested call.
        GroupBoxSphereTest.Enabled = CheckBoxSphere.Checked
        CheckBoxDriverZoom.Enabled = CheckBoxSphere.Checked
        If spherebusy Then Exit Sub 'already busy
        ' If the stored state already matches the box, nothing is written. This also ends the
        ' nested call made by the reset at the end.
        If fvcx(CamIndex).ptz_property.active = CheckBoxSphere.Checked Then Exit Sub 'no change
        ' During init or an automatic GUI update, the box changes only its look and is then set to
        ' the stored state.
        If initdone And Not autogui Then
            spherebusy = True
            If debugactive Then logger.write("checkboxsphere changed " & CheckBoxSphere.Checked.ToString)
            Dim ptz As VideoCaptureForm.PtzSettings = fvcx(CamIndex).ptz_property
            ptz.active = CheckBoxSphere.Checked
            fvcx(CamIndex).ptz_property = ptz
            ' Sleeps on the UI thread, so the form is frozen for 400 ms before active is read
            ' back.
            Thread.Sleep(400)
        End If
        ' The box is set back to whatever ptz_property.active reads after the assignment. This
        ' re-enters the handler, and spherebusy stops that nested call from writing the setting
        ' again.
        CheckBoxSphere.Checked = fvcx(CamIndex).ptz_property.active
        spherebusy = False
    End Sub

    Private Sub ButtonZoomIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonZoomIn.Click
        ' Each click asks for the zoomer's current zoom plus or minus 0.1, for example 1.0 to 1.1.
        ' Any limit on the range is left to Zoom.
        fvcx(CamIndex).Zoom((fvcx(CamIndex).zoomer.zoom + 0.1))
    End Sub
    Private Sub ButtonZoomOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonZoomOut.Click
        fvcx(CamIndex).Zoom((fvcx(CamIndex).zoomer.zoom - 0.1))
    End Sub

    ''' <summary>
    ''' Has no initdone guard, so any change of Value, from code or from the user, stores the
    ''' quality and marks the settings changed.
    ''' </summary>
    Private Sub HScrollBarQuality_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles HScrollBarQuality.ValueChanged
        Dim vq As Integer = HScrollBarQuality.Value
        Dim cam As VideoCaptureForm.camstruc
        cam = fvcx(CamIndex).cam_property
        fvcx(CamIndex).settingschanged = True
        cam.videoquality = vq
        fvcx(CamIndex).cam_property = cam
        picturequality.Text = Trim(Str(vq))
    End Sub

    Private Sub TextBoxFTPSaveInterval_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxFTPSaveInterval.Validating
        ' abort is set during a logoff or shutdown, and then validation is skipped so no dialog
        ' blocks the session ending.
        If Not initdone Then Exit Sub
        If abort Then Exit Sub
        Dim ftpint As Integer = myCint(TextBoxFTPSaveInterval.Text, 1)
        ' The second argument of myCint is 1, and 1 fails the check, so an entry converted to 1 is
        ' rejected. 5 passes and 4 fails. Setting e.Cancel keeps focus in the text box.
        If ftpint < 5 Then
            MsgBox("the FTP Save Interval has to be > 5 seconds", MsgBoxStyle.Exclamation, "invalid save interval")
            e.Cancel = True
        End If
    End Sub

    Private Sub CheckBoxCam_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCam.CheckedChanged
        If CheckBoxCam.Checked Then
            ' If the online camera count is already at maxcams, the box is unchecked again. That
            ' re-entry runs the Else branch, stopping the frame timer and switching the icon,
            ' before Exit Sub here.
            If OnlineCamCounter(CamIndex, False) >= maxcams Then
                WarningServerLog = "Cam " & fvcx(CamIndex).camName() & " no more cam licenses available"
                MsgBox("No more camera licenses available", MsgBoxStyle.Critical, "Cannot Use Cam")
                CheckBoxCam.Checked = False
                Exit Sub
            Else
                TimerCamFormFrame.Start()
                Try
                    ' The icon is loaded from img\eye.ico under startpath. A missing or bad file
                    ' is ignored and the old icon stays.
                    Me.Icon = New System.Drawing.Icon(startpath & "img\eye.ico")
                Catch
                End Try
            End If
        Else
            TimerCamFormFrame.Stop()
            Try
                Me.Icon = New System.Drawing.Icon(startpath & "img\eye4.ico")
            Catch

            End Try
        End If
        ' The timer and icon follow the box every time. Raising CamOnOff needs init to be done, no
        ' automatic GUI update, and a real change from the stored active state.
        If Not initdone Or autogui Then Exit Sub
        If fvcx(CamIndex).cam_property.active = CheckBoxCam.Checked Then Exit Sub
        ' cambusy keeps a nested CheckedChanged from raising CamOnOff a second time.
        If cambusy Then Exit Sub 'already busy
        cambusy = True
        ' The box is disabled before CamOnOff is raised, and this handler leaves it disabled.
        CheckBoxCam.Enabled = False
        RaiseEvent CamOnOff()
        cambusy = False
    End Sub

    Private Sub CheckBoxVserver_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxVserver.CheckedChanged
        ' During init or an automatic GUI update, only the configure button and the server options
        ' are set: they are enabled when the video server is off.
        If Not initdone Or autogui Then
            ButtonConfigureVServer.Enabled = Not CheckBoxVserver.Checked
            VserverOptionsSetEnabled(Not CheckBoxVserver.Checked)
            Exit Sub
        End If
        If vserverbusy Then Exit Sub 'already busy
        vserverbusy = True
        ' The video server is not started or stopped while video save is active. Instead a message
        ' is shown, and the box keeps the state the user gave it.
        If Not fvcx(CamIndex).videosave_property.active Then 'Not while doing Video save
            Dim newval As Boolean = CheckBoxVserver.Checked
            Me.Cursor = Cursors.WaitCursor
            Dim vservertemp As VideoCaptureForm.vserverstruc = fvcx(CamIndex).vserver_property
            vservertemp.active = CheckBoxVserver.Checked
            ' Marks videocheckconditions in the same write that changes active.
            vservertemp.videocheckconditions = True
            fvcx(CamIndex).vserver_property = vservertemp

            If debugactive Then logger.write("checkboxvserver changed" & CheckBoxVserver.Checked.ToString)
            Me.Cursor = Cursors.Default
            ' OptionsVideoSave runs after the new video server state has been stored.
            OptionsVideoSave()
        Else
            MsgBox("You can't start the Video Server while Video Save is active", MsgBoxStyle.Information, "Video Server can't start")
        End If
        vserverbusy = False
    End Sub

    Sub CheckBoxVserver_enabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxVserver.EnabledChanged
        If Not initdone Then Exit Sub
    End Sub

    Private Sub TextBoxMaxmjpeg_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMaxmjpeg.Validated
        If Not initdone Then Exit Sub
        Dim cam As VideoCaptureForm.camstruc = fvcx(CamIndex).cam_property
        ' The second argument of myCint is 500. settingschanged is set after the new maximum is
        ' stored.
        cam.maxmjpeg = myCint(TextBoxMaxmjpeg.Text, 500)
        fvcx(CamIndex).cam_property = cam
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub CheckBoxInvertLeftRight_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxInvertLeftRight.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        ' Stores the left-right inversion in the PTZ settings and marks the settings changed. The
        ' up-down handler below works the same way.
        ptz.invertleftright = CheckBoxInvertLeftRight.Checked
        fvcx(CamIndex).ptz_property = ptz
        fvcx(CamIndex).settingschanged = True
    End Sub
    Private Sub CheckBoxInvertUpDown_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxInvertUpDown.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptz As VideoCaptureForm.PtzSettings
        ptz = fvcx(CamIndex).ptz_property
        ptz.invertupdown = CheckBoxInvertUpDown.Checked
        fvcx(CamIndex).ptz_property = ptz
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub CheckBoxShowFramerate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxShowFramerate.CheckedChanged
        If Not initdone Then Exit Sub
        Dim cam As VideoCaptureForm.camstruc = fvcx(CamIndex).cam_property
        ' Stores the show-framerate choice without setting settingschanged.
        cam.showframerate = CheckBoxShowFramerate.Checked
        fvcx(CamIndex).cam_property = cam
    End Sub
End Class
