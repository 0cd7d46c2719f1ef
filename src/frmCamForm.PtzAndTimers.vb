' Handles the camera settings form's option controls, pan-tilt-zoom clicks and two timers for the
' camera at CamIndex. Most setting handlers share one pattern: they return early while initdone is
' false, read the camera's settings through cam_property or ptz_property, change one field and
' write the settings back, often setting settingschanged. TimerManage_Elapsed reloads the controls
' after a reconfiguration, refreshes status displays and updates the page named by
' SelectedTabText. TimerCamFormFrame_Elapsed pushes the latest frame into the Capture or PTZ
' picture box. Both timers use a busy flag to skip a tick that overlaps a running one, and they
' reach controls through Invoke or Set helpers.
Option Strict Off
Option Explicit On

Imports System.Threading
Imports System.Timers
Imports LogiSphere.globals

Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Applies the chosen output size to the zoomer at once, then stores the same text in the
    ''' camera settings.
    ''' </summary>
    Private Sub ComboBoxVoutputsize_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxVoutputsize.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        fvcx(CamIndex).zoomer.OutputSize(ComboBoxVoutputsize.Text)
        camtemp.outputsize = ComboBoxVoutputsize.Text
        fvcx(CamIndex).cam_property() = camtemp
    End Sub

    Private Sub CheckBoxPreviewAudio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxPreviewAudio.CheckedChanged
        If Not initdone Then Exit Sub
        ' previewaudiobusy blocks re-entry while the setting is being stored and passed on to
        ' vcx.PreviewAudio.
        If previewaudiobusy Then Exit Sub
        previewaudiobusy = True
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        camtemp.previewaudio = CheckBoxPreviewAudio.Checked
        fvcx(CamIndex).cam_property() = camtemp
        fvcx(CamIndex).vcx.PreviewAudio = camtemp.previewaudio
        previewaudiobusy = False
    End Sub

    Private Sub CheckBoxEnableHighRes_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxEnableHighres.CheckedChanged
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        camtemp.enablehighres = CheckBoxEnableHighres.Checked
        fvcx(CamIndex).cam_property() = camtemp
    End Sub

    ''' <summary>
    ''' This button and the Source and Format buttons below open dialogs that vcx provides for the
    ''' capture device.
    ''' </summary>
    Private Sub ButtonTuner_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTuner.Click
        fvcx(CamIndex).vcx.ShowTunerDlg()
    End Sub

    ''' <summary>
    ''' Turns a click on either picture box into a move command for the PTZ queue. ptzCalculatePos
    ''' gets the click position in the box's client coordinates together with the box size, and
    ''' fills xmove and ymove.
    ''' </summary>
    Private Sub PictureBoxes_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles PictureBoxAim.MouseDown, PictureBoxDeliver.MouseDown
        If Not fvcx(CamIndex).ptz_property.active Then Exit Sub
        Dim devicename As String
        Dim ptzstatus As String
        devicename = ""
        ptzstatus = ""
        Dim xmove, ymove, picwidth, picheight As Integer
        Dim X, Y, CX, CY, BW As Integer

        If sender Is PictureBoxDeliver Then
            Dim tempPoint As Point
            tempPoint = PictureBoxDeliver.PointToClient(Cursor.Position)
            X = tempPoint.X
            Y = tempPoint.Y
            fvcx(CamIndex).ptzCalculatePos(xmove, ymove, X, Y, PictureBoxDeliver.Width, PictureBoxDeliver.Height)
            picwidth = PictureBoxDeliver.Width
            picheight = PictureBoxDeliver.Height
        ElseIf sender Is PictureBoxAim Then
            Dim tempPoint As Point
            tempPoint = PictureBoxAim.PointToClient(Cursor.Position)
            CX = 82
            CY = 54
            X = tempPoint.X
            Y = tempPoint.Y
            fvcx(CamIndex).ptzCalculatePos(xmove, ymove, X, Y, PictureBoxAim.Width, PictureBoxAim.Height)
            picwidth = PictureBoxAim.Width
            picheight = PictureBoxAim.Height
        End If

        ' Str puts a leading space before a non-negative number, so Trim is needed. For example,
        ' xmove -3 and ymove 12 give the command "pos--3,12".
        If fvcx(CamIndex).ptzStatus() = "idle" Then
            ' A move is queued only while the PTZ is idle. Clicks during a move only beep and are dropped.
            fvcx(CamIndex).ptzEnqueue("pos-" & Trim(Str(xmove)) & "," & Trim(Str(ymove)), 0)
        Else
            Try
                Beep()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' The two zoom text boxes are enabled or disabled before the initdone check, so they match the
    ''' checkbox during loading as well.
    ''' </summary>
    Private Sub CheckBoxDriverZoom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxDriverZoom.CheckedChanged
        If debugactive Then logger.write("set driverzoom = " & CheckBoxDriverZoom.Checked.ToString())
        If CheckBoxDriverZoom.Checked Then
            TextBoxMinZoom.Enabled = False
            TextBoxMaxZoom.Enabled = False
        Else
            TextBoxMinZoom.Enabled = True
            TextBoxMaxZoom.Enabled = True
        End If
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        ' Driver zoom fixes the limits at 1 and 2. Calling the Validated handlers stores each
        ' limit and pulls the current zoom inside the range. camtemp was read before those calls,
        ' so writing it back at the end keeps the limits set here.
        If CheckBoxDriverZoom.Checked Then
            TextBoxMinZoom.Text = "1"
            TextBoxMaxZoom.Text = "2"
            camtemp.maxzoom = 2
            camtemp.minzoom = 1
            TextBoxMinZoom_validated(sender, e)
            TextBoxMaxZoom_validated(sender, e)
            Thread.Sleep(220)
        Else
            ' Val reads digits up to the first character it cannot use, so text with no leading
            ' number gives 0.
            camtemp.maxzoom = Val(TextBoxMaxZoom.Text)
            camtemp.minzoom = Val(TextBoxMinZoom.Text)
            TextBoxMinZoom_validated(sender, e)
            TextBoxMaxZoom_validated(sender, e)
            Thread.Sleep(220)
        End If
        camtemp.driverzoom = CheckBoxDriverZoom.Checked
        fvcx(CamIndex).cam_property() = camtemp
        fvcx(CamIndex).settingschanged = True
    End Sub

    ''' <summary>
    ''' Shared by both zoom boxes. For example, min "5" and max "3" cancel validation, so focus
    ''' stays in the box being left until the range is put right.
    ''' </summary>
    Private Sub TextBoxesZoom_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxMaxZoom.Validating, TextBoxMinZoom.Validating
        If Val(TextBoxMinZoom.Text) > Val(TextBoxMaxZoom.Text) Then
            Beep()
            e.Cancel = True
        End If
    End Sub

    Private Sub TextBoxMinZoom_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMinZoom.Validated
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        camtemp.minzoom = Val(TextBoxMinZoom.Text)
        ' Raises a zoom that is now below the new minimum. For example, zoom 1 with minimum 1.5
        ' calls Zoom(1.5).
        If fvcx(CamIndex).zoomer.zoom < camtemp.minzoom Then fvcx(CamIndex).Zoom(camtemp.minzoom)
        fvcx(CamIndex).cam_property() = camtemp
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub TextBoxMaxZoom_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMaxZoom.Validated
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        camtemp.maxzoom = Val(TextBoxMaxZoom.Text)
        ' Lowers a zoom that is now above the new maximum, in the same way as the minimum handler.
        If fvcx(CamIndex).zoomer.zoom > camtemp.maxzoom Then fvcx(CamIndex).Zoom(camtemp.maxzoom)
        fvcx(CamIndex).cam_property() = camtemp
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub ComboBoxSphere_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxSphere.SelectedIndexChanged
        If Not initdone Then Exit Sub
        ' With no selection or an empty name, the comparison below fails. The sphere checkbox is
        ' then disabled and cleared.
        Dim devicename As String = CStr(Me.ComboBoxSphere.SelectedItem)
        If devicename > "" Then
            ' A device whose name contains TraPoName hides driver zoom. Unchecking the box here
            ' runs CheckBoxDriverZoom_CheckedChanged, which stores the limits from the text boxes
            ' again.
            If devicename.IndexOf(TraPoName) > -1 Then
                CheckBoxDriverZoom.Checked = False
                CheckBoxDriverZoom.Visible = False
                CheckBoxDriverZoom.Enabled = False
            Else
                CheckBoxDriverZoom.Visible = True
                CheckBoxDriverZoom.Enabled = True
            End If
            Dim ptztemp As VideoCaptureForm.PtzSettings
            ptztemp = fvcx(CamIndex).ptz_property()
            ptztemp.devicename = devicename
            fvcx(CamIndex).ptz_property() = ptztemp
            CheckBoxSphere.Enabled = True
        Else
            CheckBoxSphere.Enabled = False
            CheckBoxSphere.Checked = False
        End If
    End Sub


    Private Sub ButtonCaption_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCaption.Click
        ' The Preview flag allows only one caption form at a time. It is set before the form
        ' opens, and a second click while it is set only beeps.
        If Not fvcx(CamIndex).CaptionInfo_property.Preview Then
            Dim prev As System.Drawing.Image = Nothing
            ' The caption form gets the current frame only while the device is connected.
            ' Otherwise prev stays Nothing.
            If fvcx(CamIndex).vcx.Connected() Then
                prev = fvcx(CamIndex).getCurrentImage
            End If
            Dim captionform As frmCaption = New frmCaption(prev, CamIndex)
            Dim TempCaptionInfo As VideoCaptureForm.CaptionStruc = fvcx(CamIndex).CaptionInfo_property()
            TempCaptionInfo.Preview = True
            fvcx(CamIndex).CaptionInfo_property() = TempCaptionInfo
            captionform.Show()
        Else
            Beep()
        End If
    End Sub
    ''' <summary>
    ''' With no limit, the max MJPEG box is disabled because its value does not apply.
    ''' </summary>
    Private Sub CheckBoxNoLimit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxNoLimit.CheckedChanged
        If Not initdone Then Exit Sub
        Dim camtemp As VideoCaptureForm.camstruc
        camtemp = fvcx(CamIndex).cam_property()
        If CheckBoxNoLimit.Checked Then
            TextBoxMaxmjpeg.Enabled = False
        Else
            TextBoxMaxmjpeg.Enabled = True
        End If
        camtemp.nolimit = CheckBoxNoLimit.Checked
        fvcx(CamIndex).cam_property() = camtemp
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub ButtonSource_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSource.Click
        fvcx(CamIndex).vcx.ShowVideoSourceDlg()
    End Sub

    Private Sub ButtonFormat_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonFormat.Click
        fvcx(CamIndex).vcx.ShowVideoFormatDlg()
    End Sub

    Private Sub CheckBoxSavePos_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSavePos.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptztemp As VideoCaptureForm.PtzSettings
        ptztemp = fvcx(CamIndex).ptz_property()
        ptztemp.webcampossave = CheckBoxSavePos.Checked
        fvcx(CamIndex).ptz_property() = ptztemp
    End Sub

    Private Sub CheckBoxRestorePos_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxRestorePos.CheckedChanged
        If Not initdone Then Exit Sub
        Dim ptztemp As VideoCaptureForm.PtzSettings
        ptztemp = fvcx(CamIndex).ptz_property()
        ptztemp.webcamposrestore = CheckBoxRestorePos.Checked
        fvcx(CamIndex).ptz_property() = ptztemp
    End Sub

    Private Sub ButtonLocalSaveEmailSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonLocalSaveEmailSend.Click
        Dim locsave As VideoCaptureForm.localsavestruc
        locsave = fvcx(CamIndex).localsave_property()
        Dim frmEmail As frmPicturemail = New frmPicturemail(CamIndex, "Local Save")
        frmEmail.Show()
        frmEmail.BringToFront()
        ' Waits in place until the mail form hides itself, and pumps messages so the UI stays
        ' responsive. Other handlers can run during this wait.
        Do While frmEmail.Visible
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(100)
        Loop
        frmEmail.Close()
    End Sub

    Public Sub init_sizes()
        ' Uses the index bounds of camvideosizes for camoutputsizes as well, so the two arrays
        ' must have matching bounds. Items already in a list are skipped, so the method can be
        ' called again without adding duplicates.
        If fvcx(CamIndex).camvideosizes IsNot Nothing Then
            For i As Integer = fvcx(CamIndex).camvideosizes.GetLowerBound(0) To fvcx(CamIndex).camvideosizes.GetUpperBound(0)
                If comboboxVideoSize.Items.IndexOf(fvcx(CamIndex).camvideosizes(i)) < 0 Then comboboxVideoSize.Items.Add(fvcx(CamIndex).camvideosizes(i))
                If ComboBoxVoutputsize.Items.IndexOf(fvcx(CamIndex).camoutputsizes(i)) < 0 Then ComboBoxVoutputsize.Items.Add(fvcx(CamIndex).camoutputsizes(i))
            Next
        End If
    End Sub

    Public Sub reconnect()
        Me.Cursor = Cursors.WaitCursor

        If debugactive Then logger.write("video device reconnect...")
        fvcx(CamIndex).reconnect(True)
        Thread.Sleep(200)
        If debugactive Then logger.write("video device reconnected")

        ' The device is reconnected even when the camera checkbox is unchecked, and then
        ' disconnected again so its state matches the checkbox.
        If Not (Me.CheckBoxCam.Checked) Then
            fvcx(CamIndex).vcx.Connected = False
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Splits the option group's height into equal slots, four with a tuner and three without.
    ''' Source starts two thirds of a slot down. For example, height 120 without a tuner gives slots
    ''' of 40 and tops of 27, 67 and 107.
    ''' </summary>
    Private Sub arrangeOptionButtons()
        Dim activeheight, buttonheight As Integer
        Dim settunervisib As Boolean
        Dim videoinputselected As String

        GroupBoxDriverOptions.SuspendLayout()
        settunervisib = fvcx(CamIndex).cam_property.isTuner
        activeheight = GroupBoxDriverOptions.Height
        videoinputselected = ""
        ButtonTuner.Visible = settunervisib
        If settunervisib Then
            buttonheight = CInt(activeheight / 4)
            LabelTVTuner.Visible = True
        Else
            buttonheight = CInt(activeheight / 3)
        End If

        ButtonSource.Top = CInt(buttonheight / 3 * 2)
        ButtonFormat.Top = ButtonSource.Top + buttonheight
        ButtonTuner.Top = ButtonSource.Top + (2 * buttonheight)

        GroupBoxDriverOptions.ResumeLayout()

        If fvcx(CamIndex).cam_property.hasVideoInputs Then
            LabelMultiInput.Visible = True
            ComboBoxVideoInputs.Visible = True
            ComboBoxVideoInputs.Items.Clear()
            ' VideoInputsText and videoinputs are parallel arrays. Each non-empty text is listed
            ' by the part after its first colon, or in full if it has no colon, because IndexOf
            ' then returns -1.
            For i As Integer = 0 To fvcx(CamIndex).VideoInputsText.GetLength(0) - 1
                If fvcx(CamIndex).VideoInputsText(i) > "" Then
                    If fvcx(CamIndex).cam_property.selectedVideoInput = fvcx(CamIndex).videoinputs(i) Then videoinputselected = fvcx(CamIndex).VideoInputsText(i).Substring(fvcx(CamIndex).VideoInputsText(i).IndexOf(":") + 1)
                    ComboBoxVideoInputs.Items.Add(fvcx(CamIndex).VideoInputsText(i).Substring(fvcx(CamIndex).VideoInputsText(i).IndexOf(":") + 1))
                End If
            Next
            ' If no input matched the stored selection, IndexOf returns -1 and the list is left
            ' with nothing selected.
            ComboBoxVideoInputs.SelectedIndex = ComboBoxVideoInputs.Items.IndexOf(videoinputselected)
        End If
    End Sub

    ''' <summary>
    ''' Rejects a name that another camera slot already uses. The camera's own slot is skipped, so
    ''' keeping the current name passes. Cancelling keeps focus in the box and leaves the stored
    ''' name unchanged.
    ''' </summary>
    Private Sub TextBoxName_validate(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxName.Validating
        If Not initdone Then Exit Sub
        For i As Integer = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
            If fvcx(i) IsNot Nothing Then
                If fvcx(i).cam_property.name = TextBoxName.Text And Not i = CamIndex Then
                    MsgBox(TextBoxName.Text & " is used for another cam already", MsgBoxStyle.Exclamation, "Illegal Camera Name")
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        Next
        Dim camtemp As VideoCaptureForm.camstruc = fvcx(CamIndex).cam_property()
        camtemp.name = TextBoxName.Text
        fvcx(CamIndex).cam_property() = camtemp
    End Sub

    ''' <summary>
    ''' The frame rate is saved before the dialog opens, so the form's FrameRate box is refreshed
    ''' only when the dialog has changed the rate.
    ''' </summary>
    Private Sub ButtonURL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonURL.Click
        Dim camtemp As VideoCaptureForm.camstruc = fvcx(CamIndex).cam_property()
        Dim saveframerate As Integer = camtemp.framerates

        Me.Cursor = Cursors.WaitCursor
        If WebVideoUrlDialog Is Nothing Then
            WebVideoUrlDialog = New frmWebVideoURL(CamIndex)
            WebVideoUrlDialog.Show()
        End If
        Me.Cursor = Cursors.Default
        WebVideoUrlDialog.Activate()
        ' This blocks until the URL dialog reports closed, while still pumping messages. An
        ' existing dialog is reused rather than opened twice; a click made meanwhile waits for the
        ' same dialog and, ending first, closes it and clears the field.
        Do Until WebVideoUrlDialog Is Nothing OrElse WebVideoUrlDialog.isClosed
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(50)
        Loop
        If WebVideoUrlDialog IsNot Nothing Then WebVideoUrlDialog.Close()
        WebVideoUrlDialog = Nothing
        If saveframerate <> fvcx(CamIndex).cam_property.framerates Then FrameRate.Text = fvcx(CamIndex).cam_property.framerates
    End Sub

    ''' <summary>
    ''' Skips a tick while the previous one is still running. Because the outer Try catches every
    ''' exception, timermanagebusy is cleared after a failing tick too.
    ''' </summary>
    Public Sub TimerManage_Elapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs) Handles TimerManage.Elapsed

        If timermanagebusy Then
            If debugactive Then logger.write("Timer CamForm TimerManage still running?")
            Exit Sub
        End If
        timermanagebusy = True
        Try
            Try
                ' After a reconfiguration, the controls are reloaded with initdone false, so their
                ' change handlers do not write the loaded values back. Setting statechanged
                ' afterwards makes the status displays below redraw.
                If fvcx(CamIndex).Reconfigured AndAlso initdone Then
                    initdone = False
                    If Me.GroupBoxVserver.InvokeRequired Then
                        Dim d As New set_read_valuesCallback(AddressOf set_read_values)
                        Try
                            Me.Invoke(d, New Object() {False})
                        Catch ex As Exception
                            If debugactive Then logger.write("TimerManage error invoking set_read_values: " & ex.Message)
                        End Try
                    Else
                        set_read_values(False)
                    End If
                    initdone = True
                    fvcx(CamIndex).statechanged = True
                End If
            Catch ex As Exception
                If debugactive Then logger.write("TimerManageCamform #1 Error: " & ex.Message)
            End Try

            ' Status displays are redrawn only when statechanged is set, and the flag is then
            ' cleared. PTZ-only devices are handled in the next block instead.
            If Not fvcx(CamIndex).cam_property().camdevice.StartsWith(PTZOnlyDeviceName) And fvcx(CamIndex).statechanged Then
                displaycamrunning()
                displayvserverrunning()
                displayptzrunning()
                fvcx(CamIndex).statechanged = False
            End If

            If fvcx(CamIndex).cam_property().camdevice.StartsWith(PTZOnlyDeviceName) Then
                displayptzrunning()
            Else
                ' Each tick leaves SelectedTabText non-empty through the loop below. This branch
                ' therefore runs only when the text is empty on entry, as before the first full
                ' tick, and then sets the video window's position and adds it to the live
                ' controls.
                If SelectedTabText = "" Then
                    fvcx(CamIndex).vcxSetProperties(PictureBoxDeliver.Left, PictureBoxDeliver.Top, PictureBoxDeliver.Width, PictureBoxDeliver.Height, System.Windows.Forms.DockStyle.None, True)
                    GroupBoxLiveControlsAdd(fvcx(CamIndex).vcx)
                End If
            End If
            SelectedTabText = ""
            GetTabControlSelectedTabText()
            ' Polls every 20 ms until GetTabControlSelectedTabText has filled in the selected
            ' tab's text. The Select Case below depends on that value.
            While SelectedTabText = ""
                System.Threading.Thread.Sleep(20)
            End While

            Select Case SelectedTabText

                Case "PTZ"
                    Try
                        ' Get the value of the Zoom (%)
                        Dim zoomval As Integer = 0
                        ' Gives the zoom as a percent of the range between the limits. For
                        ' example, min 1, max 4 and zoom 2.5 give 50. Equal limits leave 0 so
                        ' there is no division by zero, and the result is clamped to 0 to 100.
                        If Val(TextBoxMaxZoom.Text) <> Val(TextBoxMinZoom.Text) Then
                            zoomval = CInt(100 * (fvcx(CamIndex).zoomer.zoom - Val(TextBoxMinZoom.Text)) / (Val(TextBoxMaxZoom.Text) - Val(TextBoxMinZoom.Text)))
                        End If
                        If zoomval > 100 Then zoomval = 100
                        If zoomval < 0 Then zoomval = 0
                        ProgressBarZoomSetValue(zoomval)

                        If fvcx(CamIndex).ptz_property().active Then
                            LabelHoriztSetText(Str(fvcx(CamIndex).ptzHpos))
                            LabelVerttSetText(Str(fvcx(CamIndex).ptzVpos))
                            PictureBoxAim.SuspendLayout()
                            Dim aimgraphics As System.Drawing.Graphics
                            ' Draws the PTZ rectangle directly on the aim box through a new
                            ' Graphics object, which is disposed once the drawing is done.
                            aimgraphics = PictureBoxAim.CreateGraphics
                            utils.DrawPTZRect(CamIndex, aimgraphics, PictureBoxAim.Width, PictureBoxAim.Height, 6)
                            PictureBoxAim.ResumeLayout()
                            aimgraphics.Dispose()
                            aimgraphics = Nothing
                        Else
                            LabelHoriztSetText("N/A")
                            LabelVerttSetText("N/A")
                        End If
                    Catch ex As Exception
                        If debugactive Then logger.write("TimerManageCamform PTZ Error: " & ex.Message)
                    End Try

                Case "Local Save"
                    ' Shows the current motion level, and the last save time and location once a
                    ' save location has been recorded. The FTP page below follows the same steps.
                    Me.LabelMotionLevelLocalSaveSetText(Trim(Str(fvcx(CamIndex).DetectMotion(True))))
                    If fvcx(CamIndex).localsavelastloc > "" Then Me.LabelLocalSaveLastSaveSetText(fvcx(CamIndex).localsavelastsave.ToShortDateString & " " & fvcx(CamIndex).localsavelastsave.ToLongTimeString & " " & fvcx(CamIndex).localsavelastloc)

                Case "FTP Upload"
                    Me.LabelmotionlevelFTPUploadSetText(Trim(Str(fvcx(CamIndex).DetectMotion(True))))
                    If fvcx(CamIndex).ftplastloc > "" Then Me.LabelFTPLastSaveSetText(fvcx(CamIndex).ftplastsave.ToShortDateString & " " & fvcx(CamIndex).ftplastsave.ToLongTimeString & " " & fvcx(CamIndex).ftplastloc)

                Case "Video Save"

                    If fvcx(CamIndex).videosave_property.active Then
                        ' The recording label changes visibility on every tick while recording is
                        ' active, so it blinks at the timer's interval.
                        recordingblink = Not recordingblink
                        LabelRecordingSetVisible(recordingblink)
                        SetRecordingButton(True)
                    Else
                        SetRecordingButton(False)
                    End If
                    Me.LabelMotionLevelVideoSaveSetText(Trim(Str(fvcx(CamIndex).DetectMotion(True))))

            End Select

        Catch ex As Exception
            If debugactive Then logger.write("Error in CamForm TimerManage_Elapsed: " & ex.Message)
        End Try

        timermanagebusy = False

    End Sub

    ''' <summary>
    ''' Each control is changed only when its current state differs, which avoids repeated
    ''' cross-thread calls on every tick. The comparisons use the exact button captions, including
    ''' the &amp; mnemonic. While the video server is active, the recording button stays disabled.
    ''' </summary>
    Public Sub SetRecordingButton(ByVal active As Boolean)
        If active Then
            If ButtonRecording.Text = "Start &Recording" Then
                ButtonRecordingSetText("Stop &Recording")
                GroupBoxVideoSetEnabled(False)
            End If
        Else
            If Not (GroupBoxVideoFile.Enabled) Then
                GroupBoxVideoSetEnabled(True)
            End If
            If LabelRecording.Visible Then
                LabelRecordingSetVisible(False)
            End If
            If ButtonRecording.Text = "Stop &Recording" Then
                ButtonRecordingSetText("Start &Recording")
            End If
            If fvcx(CamIndex).vserver_property().active Then
                If ButtonRecording.Enabled Then ButtonRecordingSetEnabled(False)
            Else
                If Not (ButtonRecording.Enabled) Then ButtonRecordingSetEnabled(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Skips overlapping ticks in the same way as TimerManage. Pending video-server checks run
    ''' first, then a frame is shown only while the camera is running and PictureMemory has one
    ''' ready.
    ''' </summary>
    Public Sub TimerCamFormFrame_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerCamFormFrame.Elapsed

        If timerframebusy Then
            If debugactive Then logger.write("Timer CamForm TimerCamFormFrame still running? Interval now " & TimerCamFormFrame.Interval.ToString() & "ms")
            Exit Sub
        End If
        timerframebusy = True

        If fvcx(CamIndex).vserver_property.videocheckconditions Then videocheckconditions()

        If Not fvcx(CamIndex).cam_property().camdevice.StartsWith(PTZOnlyDeviceName) Then

            If fvcx(CamIndex).cam_property().camrunning AndAlso fvcx(CamIndex).PictureMemory.ready Then
                ' Only the Capture and PTZ pages show frames. Each has its own picture box, and
                ' any other page leaves both unchanged.
                Select Case SelectedTabText
                    Case "Capture"
                        Try
                            PictureBoxSetImage(PictureBoxDeliver, fvcx(CamIndex).PictureMemory.getimage())
                        Catch ex As Exception
                            If debugactive Then logger.write("camform TimerCamFormFrame Capture Error " & ex.Message)
                        End Try

                    Case "PTZ"
                        Try
                            PictureBoxSetImage(PictureBoxDeliverPTZ, fvcx(CamIndex).PictureMemory.getimage())
                        Catch ex As Exception
                            If debugactive Then logger.write("camform TimerCamFormFrame PTZ Error " & ex.Message)
                        End Try

                End Select
            End If
        End If
        timerframebusy = False
    End Sub

    ''' <summary>
    ''' Shows a frame in box on the form's thread, as the frame timer runs on a pool thread, and
    ''' frees the frame it replaces.
    ''' </summary>
    Private Sub PictureBoxSetImage(ByVal box As PictureBox, ByVal image As Image)
        If Me.InvokeRequired Then
            Dim d As New PictureBoxSetImageCallback(AddressOf PictureBoxSetImage)
            Me.Invoke(d, New Object() {box, image})
        Else
            ' The new image is assigned before the old one is disposed, so the box never holds a
            ' disposed image.
            Dim old As Image = box.Image
            box.Image = image
            If old IsNot Nothing Then old.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Runs on the form's thread, calling itself through Invoke when needed. It enables the server
    ''' group only while the camera is active, and sets whether the server checkbox, audio capture
    ''' and WMV output can be used.
    ''' </summary>
    Public Sub videocheckconditions()
        If Me.GroupBoxVserver.InvokeRequired Then
            Dim d As New VideoCheckConditionsCallback(AddressOf videocheckconditions)
            Try
                Me.Invoke(d, New Object() {})
            Catch ex As Exception
                If debugactive Then logger.write("serious: Invoke VideoCheckConditionsCallback failed Error: " & ex.Message)
            End Try
        Else
            If fvcx(CamIndex).cam_property().active Then
                Dim vserver_temp As VideoCaptureForm.vserverstruc
                vserver_temp = fvcx(CamIndex).vserver_property()
                Dim activeValue As Boolean
                If Not Me.GroupBoxVserver.Enabled Then
                    Me.GroupBoxVserverSetEnabled(True)
                End If
                ' The server checkbox needs an audio device, an audio channel, a profile and noaudio off.
                activeValue = vserver_temp.vaudiodevice > -1 And vserver_temp.vaudiochannel > -1 And vserver_temp.vprofile <> "" And Not noaudio
                If activeValue Then
                    If vserver_temp.vsbroadcast Then
                        If vserver_temp.vsbroadcasturl IsNot Nothing AndAlso vserver_temp.vsbroadcasturl.ToLower.StartsWith("http://") AndAlso vserver_temp.vsbroadcasturl.Length > 8 AndAlso vserver_temp.vsusername > "" AndAlso vserver_temp.vspassword > "" Then
                            'all conditions met: do nothing
                        Else
                            If debugactive Then logger.write("prerequisites for broadcast push not met, disabling vserver checkbox")
                            activeValue = False
                        End If
                    End If
                End If
                If CheckBoxVserver.Enabled <> activeValue Then
                    CheckBoxVserver.Enabled = activeValue
                End If
                ' Without an audio device or channel, audio capture is cleared and disabled, and
                ' WMV falls back to AVI. Audio capture and WMV are enabled again only when the
                ' record type is RealTime.
                If vserver_temp.vaudiochannel < 0 Or vserver_temp.vaudiodevice < 0 Then
                    If CheckBoxCaptureAudio.Checked Then CheckBoxCaptureAudio.Checked = False
                    CheckBoxCaptureAudio.Enabled = False
                    If RadioButtonWMV.Checked Then
                        RadioButtonAVI.Checked = True
                    End If
                    RadioButtonWMV.Enabled = False
                ElseIf fvcx(CamIndex).videosave_property.svrecordtype = "RealTime" Then
                    CheckBoxCaptureAudio.Enabled = True
                    RadioButtonWMV.Enabled = True
                End If
                ' Clearing videocheckconditions stops the frame timer from calling this method
                ' again. Setting statechanged makes TimerManage redraw the status displays.
                vserver_temp.videocheckconditions = False
                fvcx(CamIndex).vserver_property() = vserver_temp
                fvcx(CamIndex).statechanged = True
                If vserver_temp.active Then
                    LabelVideoServerInfoSetText(vserver_temp.vprofile & vbCrLf & "Port:" & Trim(Str(vserver_temp.vport)) & " Audio:" & fvcx(CamIndex).vcx.GetAudioDeviceName(fvcx(CamIndex).vcx.AudioDeviceIndex) & " " & fvcx(CamIndex).vcx.GetAudioInputName(fvcx(CamIndex).vcx.AudioInputIndex))
                Else
                    If Me.LabelVideoServerInfo.Text > "" Then
                        LabelVideoServerInfoSetText("")
                    End If

                End If
            ElseIf Me.GroupBoxVserver.Enabled Then
                Me.GroupBoxVserver.Enabled = False
            End If
            ' Keeps the configure button enabled exactly when the server checkbox is unchecked.
            If Me.CheckBoxVserver.Checked = Me.ButtonConfigureVServer.Enabled Then Me.ButtonConfigureVServer.Enabled = Not Me.CheckBoxVserver.Checked
        End If
    End Sub
End Class
