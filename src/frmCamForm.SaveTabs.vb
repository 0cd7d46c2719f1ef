' Event handlers for the camera form's recording, local-save, motion-detection and FTP tabs copy
' control values into the per-camera settings held by fvcx(CamIndex). Nearly every handler reads a
' settings record through videosave_property, localsave_property or ftp_property into a local,
' changes one field, and assigns the record back. The shared initdone flag keeps the setup of
' controls from writing stored settings. The busy flags make a handler ignore the nested event it
' raises when it changes its own control. Handlers also drive each other by setting Text or
' Checked: for example, the video folder button sets a text box whose TextChanged handler stores
' the path, and the single-frame modes check the AVI button so its handler stores the file type.
' Option Strict Off allows numbers to be assigned to Text, and combo items to be assigned to
' string fields, without explicit conversions.
Option Strict Off
Option Explicit On
Imports LogiSphere.globals
Imports LogiSphere.utils
Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

#Region "RecordingTab"
#Region "display video recording"
#Region "video recording save to disk"

    ''' <summary>
    ''' Validating cancels the focus change while the text names no existing directory, which keeps
    ''' the user in the box. It stores nothing itself, because TextBoxVideoSaveDir_textchanged
    ''' already stores each edit.
    ''' </summary>
    Private Sub TextBoxVideoSaveDir_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxVideoSaveDir.Validating
        If Not System.IO.Directory.Exists(TextBoxVideoSaveDir.Text) Then
            MsgBox("Directory " & TextBoxVideoSaveDir.Text & " not found, please correct", vbCritical, "Video Save Directory")
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Converts the entered rate with myCint, passing 2 as the second argument, and stores it in
    ''' svframerate. It then writes the converted number back into the box, so the box shows the
    ''' stored value rather than the raw typing. An exception in the conversion or the property
    ''' write is discarded, and the box keeps the typed text.
    ''' </summary>
    Private Sub TextBoxVideoCaptureRate_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoCaptureRate.Validated
        ' captureratebusy blocks a nested run while the frame rate is being written back.
        If Not captureratebusy Then
            captureratebusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            Try
                videosavetemp.svframerate = myCint(TextBoxVideoCaptureRate.Text, 2)
                fvcx(CamIndex).videosave_property = videosavetemp

                TextBoxVideoCaptureRate.Text = videosavetemp.svframerate
            Catch ex As Exception

            End Try
            ' The flag is cleared outside the Try, so a failed conversion cannot leave it stuck at
            ' True and block later runs.
            captureratebusy = False
        End If
    End Sub
    ''' <summary>
    ''' Once initdone is set, this stores the directory on every keystroke, independently of the
    ''' Validating check. The record can therefore hold a partly typed path until the user finishes.
    ''' </summary>
    Private Sub TextBoxVideoSaveDir_textchanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoSaveDir.TextChanged
        If Not initdone Then Exit Sub
        If Not videosavedirbusy Then
            videosavedirbusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svdirectory = TextBoxVideoSaveDir.Text
            fvcx(CamIndex).videosave_property = videosavetemp
            videosavedirbusy = False
        End If
    End Sub
    Private Sub ButtonVideoSaveDir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonVideoSaveDir.Click
        Dim foldername As String
        foldername = GetPath()

        ' Comparing with > "" is true for any non-empty string, so an empty result leaves the box
        ' unchanged. A non-empty result sets Text and so raises TextBoxVideoSaveDir_textchanged,
        ' which stores the path.
        If foldername > "" Then TextBoxVideoSaveDir.Text = foldername

    End Sub
    ''' <summary>
    ''' There is no initdone test here, unlike the directory handler. Filling this box during setup
    ''' therefore writes svfilename, and so does the extension rewrite in
    ''' RadioButtonAVI_CheckedChanged.
    ''' </summary>
    Private Sub TextBoxVideoFilename_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoFilename.TextChanged
        If Not videofilenamebusy Then
            videofilenamebusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svfilename = TextBoxVideoFilename.Text
            fvcx(CamIndex).videosave_property = videosavetemp
            videofilenamebusy = False
        End If
    End Sub

    Private Sub CheckBoxTimeFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxTimeFile.CheckedChanged
        ' The fixed-name box is greyed out while time-based names are on, and
        ' ButtonRecording_Click skips its overwrite prompt when svfilenametimebased is set. This
        ' handler has no initdone test, so it also stores during setup.
        TextBoxVideoFilename.Enabled = Not CheckBoxTimeFile.Checked
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svfilenametimebased = CheckBoxTimeFile.Checked
        fvcx(CamIndex).videosave_property = videosavetemp
    End Sub

    ''' <summary>
    ''' Only the on/off flag is stored here. The limit amounts are written separately by the
    ''' TextBoxVideoSeconds and TextBoxVideoSizeLimit handlers.
    ''' </summary>
    Private Sub CheckBoxTimeLimit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxTimeLimit.CheckedChanged
        If Not timelimitbusy Then
            timelimitbusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svtimelimitactive = CheckBoxTimeLimit.Checked
            fvcx(CamIndex).videosave_property = videosavetemp
            timelimitbusy = False
        End If
    End Sub

    Private Sub CheckBoxSizeLimit_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxSizeLimit.CheckedChanged
        If Not sizelimitbusy Then
            sizelimitbusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svsizelimitactive = CheckBoxSizeLimit.Checked
            fvcx(CamIndex).videosave_property = videosavetemp
            sizelimitbusy = False
        End If
    End Sub
    Private Sub TextBoxVideoSeconds_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoSeconds.Validated
        If Not videosecondsbusy Then
            videosecondsbusy = True
            ' An empty box is skipped, so clearing the field keeps the previous svtimelimit. Any
            ' other text goes through myCint with 60 as the second argument.
            If TextBoxVideoSeconds.Text > "" Then
                Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
                videosavetemp.svtimelimit = myCint(TextBoxVideoSeconds.Text, 60)
                fvcx(CamIndex).videosave_property = videosavetemp
            End If
            videosecondsbusy = False
        End If

    End Sub
    ''' <summary>
    ''' Uses Leave rather than Validated, so the value is stored as soon as focus leaves, before any
    ''' validation events. The empty-text skip matches the seconds handler, and myCint gets 5 as the
    ''' second argument.
    ''' </summary>
    Private Sub TextBoxVideoSizeLimit_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoSizeLimit.Leave
        If Not videosizelimitbusy Then
            videosizelimitbusy = True
            If TextBoxVideoSizeLimit.Text > "" Then
                Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
                videosavetemp.svsizelimit = myCint(TextBoxVideoSizeLimit.Text, 5)
                fvcx(CamIndex).videosave_property = videosavetemp
            End If
            videosizelimitbusy = False
        End If
    End Sub

    Private Sub TextBoxVideoKeepRecording_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoKeepRecording.Validated
        If Not keeprecordingbusy Then
            keeprecordingbusy = True
            ' Same rule as the other numeric boxes: empty text keeps the stored svkeeprecording,
            ' and other text is converted with myCint and 0. Of the three record-type handlers,
            ' only the SingleFrameMotion one enables this box.
            If TextBoxVideoKeepRecording.Text > "" Then
                Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
                videosavetemp.svkeeprecording = myCint(TextBoxVideoKeepRecording.Text, 0)
                fvcx(CamIndex).videosave_property = videosavetemp
            End If
            keeprecordingbusy = False
        End If
    End Sub

    Private Sub CheckBoxVideoSaveCaption_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxVideoSaveCaption.CheckedChanged
        ' Returning before initdone means that setting the box during setup does not write the
        ' record.
        If initdone = False Then Exit Sub
        If Not videocaptionbusy Then
            videocaptionbusy = True
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svstorecaption = CheckBoxVideoSaveCaption.Checked
            fvcx(CamIndex).videosave_property = videosavetemp
            videocaptionbusy = False
        End If
    End Sub

    Private Sub RadioButtonRealtime_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonRealtime.CheckedChanged
        ' CheckedChanged is raised for a button being cleared as well as for the one being set, so
        ' the work is done only by the button that became checked.
        If RadioButtonRealtime.Checked Then
            TextBoxVideoCaptureRate.Enabled = False
            TextBoxVideoKeepRecording.Enabled = False
            CheckBoxVideoSaveCaption.Enabled = False
            TextBoxVideoSaveMotionTrigger.Enabled = False

            ' WMV output and audio capture are re-enabled only when vaudiochannel or vaudiodevice
            ' is negative. Otherwise they keep the disabled state the single-frame handlers gave
            ' them.
            If fvcx(CamIndex).vserver.vaudiochannel < 0 Or fvcx(CamIndex).vserver.vaudiodevice < 0 Then
                RadioButtonWMV.Enabled = True
                CheckBoxCaptureAudio.Enabled = True
            End If
            ' The control states above are applied during setup too; only storing svrecordtype
            ' waits for initdone.
            If initdone = False Then Exit Sub
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svrecordtype = "RealTime"
            fvcx(CamIndex).videosave_property = videosavetemp


        End If
    End Sub

    Private Sub RadioButtonSingleWeb_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonSingleWeb.CheckedChanged
        ' Single-frame web recording enables the frame rate and captions, and switches audio and
        ' WMV off.
        If RadioButtonSingleWeb.Checked Then
            TextBoxVideoCaptureRate.Enabled = True
            CheckBoxCaptureAudio.Enabled = False
            TextBoxVideoKeepRecording.Enabled = False
            CheckBoxVideoSaveCaption.Enabled = True
            TextBoxVideoSaveMotionTrigger.Enabled = False

            RadioButtonWMV.Enabled = False
            ' Checking the AVI button raises RadioButtonAVI_CheckedChanged, which sets svfiletype
            ' to AVI and renames a .wmv file name. This leaves single-frame modes on the AVI
            ' format.
            RadioButtonAVI.Checked = True
            If initdone = False Then Exit Sub
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svrecordtype = "SingleFrameWeb"
            fvcx(CamIndex).videosave_property = videosavetemp


        End If
    End Sub

    ''' <summary>
    ''' Works like the web variant, but also enables the keep-recording time and the motion trigger;
    ''' no other record type here enables them.
    ''' </summary>
    Private Sub RadioButtonSingleMotion_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonSingleMotion.CheckedChanged
        If RadioButtonSingleMotion.Checked Then
            TextBoxVideoCaptureRate.Enabled = True
            CheckBoxCaptureAudio.Enabled = False
            TextBoxVideoKeepRecording.Enabled = True
            CheckBoxVideoSaveCaption.Enabled = True
            TextBoxVideoSaveMotionTrigger.Enabled = True

            RadioButtonWMV.Enabled = False
            RadioButtonAVI.Checked = True

            If initdone = False Then Exit Sub
            Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
            videosavetemp.svrecordtype = "SingleFrameMotion"
            fvcx(CamIndex).videosave_property = videosavetemp

        End If
    End Sub
    ''' <summary>
    ''' Handles changes of both AVI and WMV and reads both buttons' current state, so the outcome is
    ''' the same whichever button raised the event.
    ''' </summary>
    Private Sub RadioButtonAVI_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles RadioButtonAVI.CheckedChanged, RadioButtonWMV.CheckedChanged
        LabelWMV.Visible = RadioButtonWMV.Checked
        GroupBoxAvi.Visible = RadioButtonAVI.Checked
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        ' The codec list is filled lazily, only when the AVI options are visible, the tab titled
        ' "Video Save" is selected and the combo is still empty. InitCodecs is therefore not
        ' repeated while the combo already has items.
        If GroupBoxAvi.Visible And TabControl.SelectedTab.Text = "Video Save" Then
            If ComboBoxVideoCodec.Items.Count < 1 Then
                InitCodecs(CamIndex)
            End If
        End If
        If RadioButtonAVI.Checked Then
            videosavetemp.svfiletype = "AVI"
            ' The replacement lowercases the whole name; for example, "Clip.WMV" becomes
            ' "clip.avi". Setting Text raises TextBoxVideoFilename_TextChanged, which stores the
            ' new name even before initdone.
            If TextBoxVideoFilename.Text.ToLower.IndexOf(".wmv") > -1 Then TextBoxVideoFilename.Text = TextBoxVideoFilename.Text.ToLower.Replace(".wmv", ".avi")
        Else
            videosavetemp.svfiletype = "WMV"
            If TextBoxVideoFilename.Text.ToLower.IndexOf(".avi") > -1 Then TextBoxVideoFilename.Text = TextBoxVideoFilename.Text.ToLower.Replace(".avi", ".wmv")
        End If
        ' The visibility changes, codec loading and file name rewrite above also happen during
        ' setup; only the svfiletype write waits for initdone.
        If Not initdone Then Exit Sub
        fvcx(CamIndex).videosave_property = videosavetemp


    End Sub

    Private Sub CheckBoxCaptureAudio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCaptureAudio.CheckedChanged
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svrecordaudio = CheckBoxCaptureAudio.Checked
        fvcx(CamIndex).videosave_property = videosavetemp
    End Sub

    Private Sub ComboBoxAudioCodec_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAudioCodec.SelectedIndexChanged
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svaudiocodec = ComboBoxAudioCodec.SelectedItem
        ' Unlike most handlers here, this assigns the record to the videosave member rather than
        ' to videosave_property.
        fvcx(CamIndex).videosave = videosavetemp
        fvcx(CamIndex).vcx.AudioCodecIndex = ComboBoxAudioCodec.SelectedIndex

    End Sub

    Private Sub ComboBoxVideoCodec_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxVideoCodec.SelectedIndexChanged
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svvideocodec = ComboBoxVideoCodec.SelectedItem
        ' Same split as the audio codec handler: the name goes into the record through videosave,
        ' and the index goes to vcx.
        fvcx(CamIndex).videosave = videosavetemp
        fvcx(CamIndex).vcx.VideoCodecIndex = ComboBoxVideoCodec.SelectedIndex
    End Sub


    Private Sub LabelQualityValue_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelQualityValue.Validated

        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        ' The quality is converted with myCint, passing 40 as the second argument, and stored in
        ' svcodecquality. It is then copied from the same local into vcx.VideoCodecQuality, so the
        ' record and vcx receive an identical number.
        videosavetemp.svcodecquality = myCint(LabelQualityValue.Text, 40)
        fvcx(CamIndex).videosave = videosavetemp
        fvcx(CamIndex).vcx.VideoCodecQuality = videosavetemp.svcodecquality

    End Sub

    Private Sub ButtonAudioCodec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAudioCodec.Click
        Try
            ' Any exception from the dialog call is discarded without a message.
            fvcx(CamIndex).vcx.ShowAudioCodecDlg()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub ButtonVideoCodec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonVideoCodec.Click
        Try
            fvcx(CamIndex).vcx.ShowVideoCodecDlg()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Toggles recording. An active record is stopped at once, while an inactive one is started
    ''' only after the overwrite check below. The wait cursor covers the prompt and the property
    ''' write.
    ''' </summary>
    Private Sub ButtonRecording_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonRecording.Click
        If Not initdone Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        If videosavetemp.active Then
            videosavetemp.active = False
        Else
            ' The overwrite prompt appears only for a fixed file name that already exists. Cancel
            ' leaves videosavetemp.active False, so recording does not start.
            If Not videosavetemp.svfilenametimebased And System.IO.File.Exists(TextBoxVideoSaveDir.Text & "\" & TextBoxVideoFilename.Text) Then
                If MsgBox("Do you want to overwrite " & TextBoxVideoFilename.Text & "?", MsgBoxStyle.OkCancel Or MsgBoxStyle.MsgBoxSetForeground Or MsgBoxStyle.Question, "Video Save") = MsgBoxResult.Ok Then
                    videosavetemp.active = True
                End If
            Else
                videosavetemp.active = True
            End If
        End If
        ' The write also happens when the prompt was cancelled, in which case active is stored as
        ' False.
        fvcx(CamIndex).videosave_property = videosavetemp

        ' The record is read again after the write, and the button is set from svactive rather
        ' than the local active flag. The button therefore shows the state the property reports
        ' after its setter has run.
        videosavetemp = fvcx(CamIndex).videosave_property
        SetRecordingButton(videosavetemp.svactive)
        Me.Cursor = Cursors.Default

    End Sub

#End Region
#Region "Trigger setting Video files"
    Private Sub TextBoxVideoSaveMotionTrigger_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxVideoSaveMotionTrigger.Validated
        If Not initdone Then Exit Sub
        ' An empty box returns early and keeps the stored svmotiontrigger; other text is converted
        ' with myCint and 50.
        If TextBoxVideoSaveMotionTrigger.Text = "" Then Exit Sub
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svmotiontrigger = myCint(TextBoxVideoSaveMotionTrigger.Text, 50)
        fvcx(CamIndex).videosave_property = videosavetemp
    End Sub
    Private Sub CheckBoxVideoSaveAutoTrigger_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxVideoSaveAutoTrigger.CheckedChanged
        ' Auto trigger greys out the manual threshold box. This UI change is made during setup
        ' too; the stored flag is written only after initdone.
        TextBoxVideoSaveMotionTrigger.Enabled = Not CheckBoxVideoSaveAutoTrigger.Checked
        If Not initdone Then Exit Sub
        Dim videosavetemp As VideoCaptureForm.videosavestruc = fvcx(CamIndex).videosave_property
        videosavetemp.svautotrigger = CheckBoxVideoSaveAutoTrigger.Checked
        fvcx(CamIndex).videosave_property = videosavetemp
    End Sub
#End Region

#End Region
#Region "Display local saving"

    Private Sub TextBoxLocalSaveReplay_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveReplay.Validated
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        ' Uses defaultmotionreplay as myCint's second argument. This handler sets settingschanged,
        ' as do the interval, directory-button, replay-rate and FTP handlers; the other local-save
        ' handlers leave it alone.
        localsavetemp.motion.motionreplaycount = myCint(TextBoxLocalSaveReplay.Text, defaultmotionreplay)
        fvcx(CamIndex).localsave_property = localsavetemp
        fvcx(CamIndex).settingschanged = True
    End Sub

    Private Sub TextBoxLocalSaveInterval_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveInterval.Validated
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        ' The interval goes through myCint with 60. Unlike the motion trigger boxes, empty text is
        ' not skipped.
        localsavetemp.saveinterval = myCint(TextBoxLocalSaveInterval.Text, 60)
        fvcx(CamIndex).localsave_property = localsavetemp
        fvcx(CamIndex).settingschanged = True
    End Sub
    Private Sub ButtonSaveDir_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveDir.Click
        ' The record is read before the folder dialog opens. The directory is then stored from the
        ' text box whether or not a folder was chosen, so cancelling writes back the current text
        ' unchanged.
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        Dim foldername As String
        foldername = GetPath()

        If foldername > "" Then TextBoxLocalSaveDir.Text = foldername
        fvcx(CamIndex).settingschanged = True
        localsavetemp.LocalSaveDir = TextBoxLocalSaveDir.Text
        fvcx(CamIndex).localsave_property = localsavetemp

    End Sub
    Private Sub CheckBoxLocalSave_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSave.CheckedChanged
        If CheckBoxLocalSave.Checked Then
            ' Green marks local saving as on and light yellow as off. The colour is set even
            ' during setup, before the initdone test.
            CheckBoxLocalSave.BackColor = Color.LightGreen
        Else
            CheckBoxLocalSave.BackColor = Color.LightYellow
        End If
        If Not initdone Then Exit Sub
        If Not localsavebusy Then
            localsavebusy = True

            ' Unchecking here raises CheckedChanged again. localsavebusy makes that nested run do
            ' nothing, and this run then stores False.
            If CheckBoxLocalSave.Checked Then
                ' The file name check applies only when switching on; switching off never prompts.
                If Not checkLocalSaveFilename() Then
                    CheckBoxLocalSave.Checked = False
                End If
            End If
            Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
            localsavetemp.active = CheckBoxLocalSave.Checked

            fvcx(CamIndex).localsave_property = localsavetemp
            localsavebusy = False
        End If
    End Sub
    Private Function checkLocalSaveFilename() As Boolean
        ' Passes when the file box holds five or more characters, for example "a.jpg", or when
        ' time-based names are on. With time-based names off, "x.jp" fails and shows the message.
        checkLocalSaveFilename = True
        If TextBoxLocalSaveFile.Text.Length < 5 And Not CheckBoxLocalSaveTimeFile.Checked Then
            MsgBox("File name for local save should be a .jpg file or a time based file name", MsgBoxStyle.Exclamation, "missing or invalid file name")
            checkLocalSaveFilename = False
        End If
    End Function

    ' control.validating seem to loose focus when repainting due to a new alertmessage
    Private Sub LocalSaveReplayFrameRate_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocalSaveReplayFramerate.Validated
        ' Static keeps the flag between calls on this form instance, doing the job the shared busy
        ' fields do for the other handlers.
        Static replayratebusy As Boolean = False
        If Not replayratebusy Then
            replayratebusy = True
            ' settingschanged is set before the validity test, so even a rejected rate marks the
            ' settings as changed.
            fvcx(CamIndex).settingschanged = True
            Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
            ' When FramerateIsValid rejects the text, the box is reset to the stored
            ' motionreplayframerate instead of keeping the rejected entry.
            If FramerateIsValid(sender, "Replay Frame Rate") Then
                localsavetemp.motion.motionreplayframerate = myCint(LocalSaveReplayFramerate.Text, 3)
                fvcx(CamIndex).localsave_property = localsavetemp
            Else
                LocalSaveReplayFramerate.Text = fvcx(CamIndex).localsave_property.motion.motionreplayframerate
            End If
            replayratebusy = False
        End If
    End Sub

    Private Sub CheckBoxLocalSaveSaveOnWeb_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveSaveOnWeb.CheckedChanged
        If Not initdone Then Exit Sub
        If Not saveonwebbusy Then
            saveonwebbusy = True
            ' The file name check runs, and can show its message, whether the box is being checked
            ' or unchecked, but only a checked box is reverted. The nested event from that revert
            ' is ignored through saveonwebbusy.
            If Not checkLocalSaveFilename() Then
                If CheckBoxLocalSaveSaveOnWeb.Checked Then
                    CheckBoxLocalSaveSaveOnWeb.Checked = False
                End If
            End If
            Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
            localsavetemp.saveonwebaccess = CheckBoxLocalSaveSaveOnWeb.Checked
            fvcx(CamIndex).localsave_property = localsavetemp
            saveonwebbusy = False
        End If
    End Sub

    Private Sub CheckBoxLocalSaveCaption_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveCaption.CheckedChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.SaveCaption = CheckBoxLocalSaveCaption.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

    Private Sub TextBoxLocalSaveFile_validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxLocalSaveFile.Validating
        ' "snap.JPG" passes because of ToLower. "snap.png" contains a dot, so it shows the message
        ' and cancels. "snap" becomes "snap.jpg", and that Text change raises
        ' TextBoxLocalSaveFile_TextChanged, which stores it. An empty name is left to
        ' checkLocalSaveFilename, which allows it only with time-based names.
        If Not TextBoxLocalSaveFile.Text.ToLower.EndsWith(".jpg") Then
            If TextBoxLocalSaveFile.Text.IndexOf(".") > -1 Then
                MsgBox("the file should be a .jpg file", MsgBoxStyle.Exclamation, "Local save file name")
                e.Cancel = True
            Else
                If TextBoxLocalSaveFile.Text.Length > 0 Then
                    TextBoxLocalSaveFile.Text = TextBoxLocalSaveFile.Text & ".jpg"
                Else
                    If Not checkLocalSaveFilename() Then e.Cancel = True
                End If
            End If
        End If
    End Sub
    Private Sub CheckBoxLocalSaveTimeFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveTimeFile.CheckedChanged
        If Not localsavetimefilebusy Then
            localsavetimefilebusy = True
            ' The check sees the new Checked state, so turning time-based names off with a short
            ' file name moves focus to the file box. The flag is stored either way.
            If Not checkLocalSaveFilename() Then
                TextBoxLocalSaveFile.Focus()
            End If
            Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
            localsavetemp.LocalSaveTimeFile = CheckBoxLocalSaveTimeFile.Checked
            fvcx(CamIndex).localsave_property = localsavetemp
            ' The file box is disabled after the store while time-based names are on, matching the
            ' video side.
            TextBoxLocalSaveFile.Enabled = Not CheckBoxLocalSaveTimeFile.Checked
            localsavetimefilebusy = False
        End If
    End Sub

    Private Sub TextBoxLocalSaveDir_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxLocalSaveDir.Validating
        ' The local directory is stored only after it passes the existence check, or by
        ' ButtonSaveDir_Click; typing alone does not change LocalSaveDir, unlike the video
        ' directory.
        If Not System.IO.Directory.Exists(TextBoxLocalSaveDir.Text) Then
            MsgBox("Directory " & TextBoxLocalSaveDir.Text & " not found, please correct", vbCritical, "Local Save Directory")
            e.Cancel = True
        Else
            Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
            localsavetemp.LocalSaveDir = TextBoxLocalSaveDir.Text
            fvcx(CamIndex).localsave_property = localsavetemp
        End If
    End Sub

    Private Sub TextBoxLocalSaveFile_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveFile.TextChanged
        ' Once initdone is set, this stores every keystroke, including the ".jpg" appended by the
        ' Validating handler.
        If Not initdone Then Exit Sub

        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.localsavefile = TextBoxLocalSaveFile.Text
        fvcx(CamIndex).localsave_property = localsavetemp

    End Sub

    Private Sub CheckBoxLocalSaveMotionDetection_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveMotionDetection.CheckedChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.motioncheck = CheckBoxLocalSaveMotionDetection.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

#Region "local save trigger, replay and startmotion detection"

    ''' <summary>
    ''' Empty text exits early and keeps the stored MotionTrigger; other text is converted with
    ''' myCint and 20.
    ''' </summary>
    Private Sub TextBoxLocalSaveMotionTrigger_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveMotionTrigger.Validated
        If Not initdone Then Exit Sub
        If TextBoxLocalSaveMotionTrigger.Text = "" Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.MotionTrigger = myCint(TextBoxLocalSaveMotionTrigger.Text, 20)
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

    Private Sub CheckBoxLocalSaveAutoTrigger_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveAutoTrigger.CheckedChanged
        TextBoxLocalSaveMotionTrigger.Enabled = Not CheckBoxLocalSaveAutoTrigger.Checked
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.AutoTrigger = CheckBoxLocalSaveAutoTrigger.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

#End Region
#End Region
#Region "motion detection tab"
#Region "Auto trigger"
    Private Sub TextBoxLocalSaveMotionIgnoreFirst_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveMotionIgnoreFirst.Validated
        If Not initdone Then Exit Sub
        ' Same empty-text rule; MotionIgnoreFirst is converted with myCint and 0.
        If TextBoxLocalSaveMotionIgnoreFirst.Text = "" Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.MotionIgnoreFirst = myCint(TextBoxLocalSaveMotionIgnoreFirst.Text, 0)
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub
#End Region
#Region "No move"
    Private Sub CheckBoxLocalSaveSupressMotionDetection_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveSupressMotionDetection.CheckedChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.motionnomove = CheckBoxLocalSaveSupressMotionDetection.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub
#End Region

#Region "user idle time"

    Private Sub CheckBoxLocalSaveUserIdle_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveUserIdle.CheckedChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.motiondetectidleuser = CheckBoxLocalSaveUserIdle.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub


    Private Sub TextBoxLocalSaveUserIdleTime_validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxLocalSaveUserIdleTime.Validated
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        ' There is no empty-text skip here, so a cleared box is passed to myCint as an empty
        ' string, with 5 as the second argument.
        localsavetemp.motion.motionidleuserminutes = myCint(TextBoxLocalSaveUserIdleTime.Text, 5)
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

#End Region
#Region "sound settings"
    Private Sub CheckBoxLocalSavemotionbeep_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLocalSaveMotionBeep.CheckedChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        localsavetemp.motion.motionbeep = CheckBoxLocalSaveMotionBeep.Checked
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

    Private Sub LocalSavemusicfile_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LocalSavemusicfile.TextChanged
        If Not initdone Then Exit Sub
        Dim localsavetemp As VideoCaptureForm.localsavestruc = fvcx(CamIndex).localsave_property
        ' This also receives the path set by ButtonLocalSaveBrowseMusic_Click and stores it once
        ' initdone is set.
        localsavetemp.motion.musicfile = LocalSavemusicfile.Text
        fvcx(CamIndex).localsave_property = localsavetemp
    End Sub

    Private Sub ButtonLocalSaveBrowseMusic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonLocalSaveBrowseMusic.Click
        Dim wavedialog As New System.Windows.Forms.OpenFileDialog
        wavedialog.Filter = "Wave files|*.wav"
        wavedialog.Title = "Select Wave File"
        wavedialog.ShowDialog()
        If debugactive Then logger.write("chose LocalSave audio: " & wavedialog.ToString)
        ' The dialog's return value is not used. A cancelled dialog leaves FileName empty, and the
        ' > "" test then keeps the previous music file.
        If wavedialog.FileName > "" Then
            LocalSavemusicfile.Text = wavedialog.FileName
        End If
    End Sub

    Private Sub ButtonLocalSaveSoundTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonLocalSaveSoundTest.Click
        ' Passes the current box text, not the stored musicfile.
        fvcx(CamIndex).motionsound(LocalSavemusicfile.Text)
    End Sub

#End Region
#End Region
    Private Sub CheckBoxFTP_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxFTP.CheckedChanged
        If Not initdone Then Exit Sub
        ' The record is read before the busy test, but only the outer run writes it back.
        Dim ftptemp As VideoCaptureForm.ftpstruc = fvcx(CamIndex).ftp_property
        ' ftpbusy stops the nested CheckedChanged raised by the Checked = False lines below,
        ' so only this outer run writes ftptemp.
        If Not ftpbusy Then
            ftpbusy = True
            If CheckBoxFTP.Checked = True Then
                ' Same five-character rule as checkLocalSaveFilename, applied to the FTP file box
                ' and CheckBoxFTPTimeFile.
                If TextBoxFTPfile.Text.Length < 5 And Not CheckBoxFTPTimeFile.Checked Then
                    MsgBox("you have to provide a file name for ftp upload", MsgBoxStyle.Exclamation, "missing file name")
                    CheckBoxFTP.Checked = False
                End If
            End If
            ' Checked is tested again because the file name check may have just cleared it. The
            ' test login happens only if the box is still on.
            If CheckBoxFTP.Checked = True Then
                Dim ftp As New clsFTP
                ftp.RemoteHostFTPServer = ftphost.Text
                ftp.RemotePassword = ftppassword.Text
                ftp.RemoteUser = ftpuser.Text
                ftp.RemotePath = TextBoxFtpdir.Text
                ftp.RemotePort = ftpport.Text
                Try
                    ' A False result and an exception both clear the box, so FTP stays on only
                    ' after a successful test login.
                    If ftp.Login = False Then
                        MsgBox("FTP Login failed (start 1)", MsgBoxStyle.Exclamation, GroupBoxFTP.Text)
                        CheckBoxFTP.Checked = False
                    End If
                Catch ex As Exception
                    If debugactive Then logger.write("ftp login error  " & vbNewLine & ex.Message)
                    MsgBox("FTP Login failed (start 2)" & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, GroupBoxFTP.Text)
                    CheckBoxFTP.Checked = False
                End Try
                ' Runs after both outcomes. This clsFTP instance is local to the handler and is
                ' used only for the test login.
                ftp.CloseConnection()
            End If
            ' The final Checked state sets both the colour and ftptemp.active, so every failure
            ' path above is stored as inactive.
            If CheckBoxFTP.Checked = True Then
                CheckBoxFTP.BackColor = Color.LightGreen
                ftptemp.active = True
            Else
                CheckBoxFTP.BackColor = Color.LightYellow
                ftptemp.active = False
            End If
            fvcx(CamIndex).ftp_property = ftptemp
            fvcx(CamIndex).settingschanged = True
            ftpbusy = False
        End If

    End Sub
#End Region
End Class
