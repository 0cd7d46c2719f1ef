' Sets up a settings form for one camera slot, chosen by CamIndex in globals.fvcx. The constructor
' shows or hides controls and tab pages by device type, hides the camera's own form and video
' control, fills the pan-tilt device list, loads the stored values and starts two timers. The
' Closing handler undoes this: it stops the timers, offers to save changed settings, docks the
' video control back into the camera form, and clears the configuring flag and handle on the
' matching globals.configured entry. OptionsVideoSave copies the stored recording settings into
' the recording controls.
Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shared across all instances. New sets it True before it is tested, so the read_config and
    ''' set_read_values call in New never runs.
    ''' </summary>
    Private Shared set_existing As Boolean = False

    ''' <summary>
    ''' The form attaches its own OnCamOnOff to this event as the last step of New, so any raise
    ''' before then reaches no handler of this form.
    ''' </summary>
    Public Event CamOnOff As CamOnOffEventHandler

    ''' <summary>
    ''' Shadows the base Close so the form can be closed from any thread. Off the UI thread it calls
    ''' itself again through Invoke, and any exception from Invoke is swallowed.
    ''' </summary>
    Public Shadows Sub close()
        If Me.InvokeRequired Then
            Dim callback As New CloseCallback(AddressOf close)
            Try
                Me.Invoke(callback, New Object() {})
            Catch ex As Exception
            End Try
        Else
            Dim i As Integer
            Try
                ' Clears only the first entry bound to this camera slot. MyBase.Close then raises
                ' the Closing handler, which clears the same entry again.
                For i = globals.configured.GetLowerBound(0) To globals.configured.GetUpperBound(0)
                    If globals.configured(i).fvcxnr = CamIndex Then
                        globals.configured(i).configuring = False
                        globals.configured(i).CamFormHandle = 0
                        Exit For
                    End If
                Next
            Catch ex As Exception
                If debugactive Then logger.write("Camform_Close Error " + ex.Message)
            End Try
            MyBase.Close()
        End If
    End Sub

    Private Sub CamForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Both timers stop before the modal save prompt, so their ticks no longer run while the
        ' form is closing.
        TimerCamFormFrame.Stop()
        TimerManage.Stop()
        ' New resets settingschanged to False after loading values, so the prompt appears only
        ' when something has changed since the form opened.
        If globals.fvcx(CamIndex).settingschanged Then
            If MsgBox("Save settings?", MsgBoxStyle.YesNo, globals.fvcx(CamIndex).cam_property.camdevice) = MsgBoxResult.Yes Then
                globals.fvcx(CamIndex).write_config()
            End If
        End If
        Dim i As Integer
        Try
            ' Gives the video control back to the camera form, which the constructor hid.
            globals.fvcx(CamIndex).vcx.Dock = DockStyle.Fill
            globals.fvcx(CamIndex).Controls.Add(globals.fvcx(CamIndex).vcx)
            For i = globals.configured.GetLowerBound(0) To globals.configured.GetUpperBound(0)
                If globals.configured(i).fvcxnr = CamIndex Then
                    globals.configured(i).configuring = False
                    globals.configured(i).CamFormHandle = 0
                    ' Leaves after the first match. e.Cancel is never set, so closing always goes
                    ' ahead.
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            If debugactive Then logger.write("Camform_Closing Error " + ex.Message)
        End Try
    End Sub

    Public Sub New(ByVal devicestr As String, ByVal fvcxnrin As Integer)
        InitializeComponent()
        devicestring = devicestr
        TimerCamFormFrame = New System.Timers.Timer()
        TimerManage = New System.Timers.Timer()
        CamIndex = fvcxnrin
        ' The web-device test comes first, so a device string that contains both names takes the
        ' web branch.
        If devicestring.IndexOf(WebVideoDeviceName) > -1 Then
            GroupBoxDriverOptions.Visible = False
            GroupBoxVserver.Visible = False
            VideoSave.Visible = False
            ButtonURL.Visible = True
            CheckBoxPreviewAudio.Visible = False
            CheckBoxEnableHighres.Visible = False
        ElseIf devicestring.IndexOf(PTZOnlyDeviceName) > -1 Then
            GroupBoxLivePTZ.Visible = False
            ' Removes the last three pages before page 0, so the indexes stay valid. With pages A
            ' to F, the three removals drop F, E and D, then RemoveAt(0) drops A, leaving B and C.
            TabControl.Controls.RemoveAt(TabControl.Controls.Count - 1)
            TabControl.Controls.RemoveAt(TabControl.Controls.Count - 1)
            TabControl.Controls.RemoveAt(TabControl.Controls.Count - 1)
            TabControl.Controls.RemoveAt(0)
        Else
            GroupBoxDriverOptions.Visible = True
            ButtonURL.Visible = False
            GroupBoxVserver.Visible = True
            VideoSave.Visible = True
            CheckBoxSphere.Visible = True
            ComboBoxSphere.Visible = True
            CheckBoxInvertLeftRight.Visible = True
            CheckBoxInvertUpDown.Visible = True
            Me.Text = globals.fvcx(CamIndex).camName()
        End If
        Dim vserverData As VideoCaptureForm.vserverstruc
        Dim i, count As Integer
        Dim ptzDevice, prefix, deviceName As String
        ' The sphere and invert controls stay visible unless the camera name avoids all three
        ' prefixes, contains no "Orbit", and haveTrackerPod is False.
        If Not globals.fvcx(CamIndex).cam_property.camdevice.StartsWith("Creative") Then
            If Not globals.fvcx(CamIndex).cam_property.camdevice.StartsWith("Logitech") Then
                If Not globals.fvcx(CamIndex).cam_property.camdevice.StartsWith(PTZOnlyDeviceName) Then
                    If globals.fvcx(CamIndex).cam_property.camdevice.IndexOf("Orbit") <= -1 AndAlso Not haveTrackerPod Then
                        CheckBoxSphere.Visible = False
                        ComboBoxSphere.Visible = False
                        CheckBoxInvertLeftRight.Visible = False
                        CheckBoxInvertUpDown.Visible = False
                        TabControl.SelectedIndex = 0
                        DevicePage.Controls.Remove(GroupBoxSphereTest)
                        GroupBoxPosition.Visible = False
                        GroupBoxSphereTest.Visible = False
                        ' Centres the zoom group, e.g. widths 400 and 200 give Left = 100.
                        GroupBoxZoom.Left = CInt((GroupBoxptz.Width - GroupBoxZoom.Width) / 2)
                    End If
                End If
            End If
        End If
        If globals.fvcx(CamIndex) Is Nothing Then
            If debugactive Then logger.write("Camform New - SetDevice - Should not have reached here...")
        Else
            set_existing = True
        End If
        If debugactive Then logger.write("new form for " & globals.fvcx(CamIndex).cam_property.camdevice)
        If ProgressBarZoom IsNot Nothing Then
            ProgressBarZoom.Minimum = 0
            ProgressBarZoom.Maximum = 100
            ProgressBarZoom.Value = 0
            ProgressBarZoom.Step = 1
        End If
        arrangeOptionButtons()
        ComboBoxVoutputsize.Items.Add(defaultoutputsize)
        ToolTip1.SetToolTip(ComboBoxSphere, "available devices - select the correct one ;-)")
        GroupBoxDelivered.Controls.Add(PictureBoxDeliver)
        GroupBoxLivePTZ.Controls.Add(PictureBoxDeliverPTZ)
        ' The video control is hidden here and given back to the camera form in the Closing
        ' handler.
        globals.fvcx(CamIndex).Hide()
        globals.fvcx(CamIndex).vcx.Visible = False
        globals.fvcx(CamIndex).vcx.BringToFront()
        ButtonSaveDevices.BringToFront()
        If Not set_existing Then
            globals.fvcx(CamIndex).read_config()
            globals.fvcx(CamIndex).set_read_values()
        End If
        Try
            ptzDevice = globals.fvcx(CamIndex).ptz_property.devicename
            ComboBoxSphere.Items.Clear()
            ' The prefix picks which pan-tilt devices are listed. A Logitech Orbit camera with no
            ' pan-tilt name gets "Log". A name shorter than three characters makes Substring
            ' throw, and the outer Catch then skips the whole list fill.
            prefix = "XX"
            If globals.fvcx(CamIndex).ptz_property.devicename IsNot Nothing Then
                prefix = globals.fvcx(CamIndex).ptz_property.devicename.Substring(0, 3)
            ElseIf globals.fvcx(CamIndex).cam_property.camdevice.IndexOf("Orbit") > -1 Then
                prefix = "Log"
            Else
                prefix = globals.fvcx(CamIndex).cam_property.camdevice.Substring(0, 3)
            End If
            count = 0
            ' TPdevicesnames is indexed with TPdeviceslist bounds. The first Nothing name ends the
            ' scan by moving i to the upper bound. A name is listed if it starts with the prefix
            ' or with "TrackerP", or for any name when the camera is PTZ-only. An exception on one
            ' item skips only that item.
            For i = globals.TPdeviceslist.GetLowerBound(0) To globals.TPdeviceslist.GetUpperBound(0)
                Try
                    If globals.TPdevicesnames(i) Is Nothing Then
                        i = globals.TPdeviceslist.GetUpperBound(0)
                    ElseIf globals.TPdevicesnames(i).IndexOf(prefix) = 0 Or globals.fvcx(CamIndex).cam_property.camdevice.StartsWith(PTZOnlyDeviceName) Or globals.TPdevicesnames(i).StartsWith("TrackerP") Then
                        count = count + 1
                        deviceName = globals.TPdevicesnames(i)
                        If debugactive Then logger.write("tp device #" & Trim(Str(count)) & " " & globals.TPdeviceslist(i))
                        ComboBoxSphere.Items.Add(deviceName)
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            If debugactive Then logger.write("GetSphereString error  " & vbCrLf & ex.Message & " " & ex.StackTrace)
        End Try
        set_read_values(True)
        If globals.fvcx(CamIndex).cam_property.active Then
            TimerCamFormFrame.Start()
            System.Threading.Thread.Sleep(200)
        End If
        ' The structure is read into a local, changed and written back through the property. If
        ' vserverstruc is a value type, setting the field through the property directly would
        ' change only a copy.
        vserverData = globals.fvcx(CamIndex).vserver_property
        vserverData.videocheckconditions = True
        globals.fvcx(CamIndex).vserver_property = vserverData
        displaycamrunning()
        displayvserverrunning()
        displayptzrunning()
        ' System.Timers.Timer raises Elapsed on a thread-pool thread unless a SynchronizingObject
        ' is set. Code reached from these ticks must marshal to the UI thread, as close does.
        TimerManage.Interval = 500
        TimerManage.AutoReset = True
        TimerManage.Start()
        initdone = True
        ' Resets the flag after set_read_values(True) and the display calls, so loading the
        ' controls is not counted as a user change.
        globals.fvcx(CamIndex).settingschanged = False
        AddHandler CamOnOff, AddressOf OnCamOnOff
    End Sub

    Public Sub OptionsVideoSave()
        Dim videosavetemp As VideoCaptureForm.videosavestruc
        Try
            videosavetemp = globals.fvcx(CamIndex).videosave_property
            TextBoxVideoSaveDir.Text = videosavetemp.svdirectory
            TextBoxVideoFilename.Text = videosavetemp.svfilename
            CheckBoxTimeLimit.Checked = videosavetemp.svtimelimitactive
            CheckBoxSizeLimit.Checked = videosavetemp.svsizelimitactive
            ' Str adds a leading space for non-negative numbers, so 30 shows as " 30". The later
            ' fields wrap Str in Trim.
            TextBoxVideoSeconds.Text = Str(videosavetemp.svtimelimit)
            TextBoxVideoSizeLimit.Text = Str(videosavetemp.svsizelimit)
            If videosavetemp.svfiletype = "AVI" Then
                RadioButtonAVI.Checked = True
                ' Codecs are loaded only the first time an AVI setting is shown with an empty
                ' codec list.
                If ComboBoxVideoCodec.Items.Count < 1 Then
                    Call InitCodecs(CamIndex)
                End If
            ElseIf videosavetemp.svfiletype = "WMV" Then
                RadioButtonWMV.Checked = True
            End If
            TextBoxVideoCaptureRate.Text = Str(videosavetemp.svframerate)
            ' An unknown record type leaves the radio buttons and the caption checkbox as they
            ' were. Only SingleFrameMotion fills the motion trigger box.
            If videosavetemp.svrecordtype = "RealTime" Then
                CheckBoxVideoSaveCaption.Enabled = False
                RadioButtonRealtime.Checked = True
            ElseIf videosavetemp.svrecordtype = "SingleFrameWeb" Then
                RadioButtonSingleWeb.Checked = True
                CheckBoxVideoSaveCaption.Enabled = True
            ElseIf videosavetemp.svrecordtype = "SingleFrameMotion" Then
                RadioButtonSingleMotion.Checked = True
                CheckBoxVideoSaveCaption.Enabled = True
                TextBoxVideoSaveMotionTrigger.Text = Str(videosavetemp.svmotiontrigger)
            End If
            CheckBoxVideoSaveAutoTrigger.Checked = videosavetemp.svautotrigger
            CheckBoxVideoSaveCaption.Checked = videosavetemp.svstorecaption
            Dim pos As Integer
            ' IndexOf returns -1 for a codec not in the list, and SelectedIndex -1 clears the
            ' selection.
            pos = ComboBoxAudioCodec.Items.IndexOf(videosavetemp.svaudiocodec)
            ComboBoxAudioCodec.SelectedIndex = pos
            pos = ComboBoxVideoCodec.Items.IndexOf(videosavetemp.svvideocodec)
            ComboBoxVideoCodec.SelectedIndex = pos
            CheckBoxCaptureAudio.Checked = videosavetemp.svrecordaudio
            ' A stored quality outside the scroll bar's Minimum and Maximum throws. The Catch then
            ' skips every assignment after this one.
            HScrollBarVideoQuality.Value = videosavetemp.svcodecquality
            LabelQualityValue.Text = Trim(Str(videosavetemp.svcodecquality))
            TextBoxVideoKeepRecording.Text = Trim(Str(videosavetemp.svkeeprecording))
            CheckBoxTimeFile.Checked = videosavetemp.svfilenametimebased
            TextBoxVideoFilename.Enabled = Not (CheckBoxTimeFile.Checked)
            LabelVideoSaveFileName.Enabled = Not (CheckBoxTimeFile.Checked)
        Catch e As Exception
            If debugactive Then logger.write("Record Video Error " + e.Message)
        End Try
        ' The recording button should be enabled only while the video server is not running. When
        ' Enabled equals vserverrunning, the two are out of step and the button is flipped. For
        ' example, running True with the button enabled sets the button to disabled.
        If ButtonRecording.Enabled = globals.fvcx(CamIndex).vserver_property.vserverrunning Then
            ButtonRecordingSetEnabled(Not globals.fvcx(CamIndex).vserver_property.vserverrunning)
        End If

    End Sub

End Class
