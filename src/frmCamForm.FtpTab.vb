' Handles the FTP upload, motion, e-mail and camera on/off controls of a settings form for one
' camera, fvcx(CamIndex). Most handlers return until initdone is true, then copy the camera's
' ftp_property, change one field from their control and assign the whole value back. Validating
' handlers keep the upload file name ending in .jpg and motion triggers within 1 to 100, and a
' shared KeyPress filter lets numeric boxes take only digits, control keys and FormMain.dot. The
' test button checks required fields, tries a login and a directory change on a short-lived
' connection, then starts a real upload on a background thread. The e-mail and video server option
' windows are shown modelessly and waited on with a DoEvents loop.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Threading
Imports System.Reflection

Imports System.Net.Sockets


Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

    Private WebVideoUrlDialog As frmWebVideoURL

#Region "ftp"
    ''' <summary>
    ''' Checks every required field first and reports all missing fields in one box, so no connection is tried
    ''' with incomplete settings. Then it logs in and changes directory on a clsFTP connection,
    ''' closes it, and starts a real test upload only if neither step failed.
    ''' </summary>
    Private Sub ButtonFTPTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFTPTest.Click
        Dim missingfields As String
        Dim ErrorFound As Boolean
        Dim testfile As String
        missingfields = ""
        ErrorFound = False
        testfile = TextBoxFTPfile.Text

        If ftphost.Text = "" Then
            missingfields = "FTP Host must be a valid ftp server..." & vbCrLf
        End If
        If ftpport.Text = "" Then
            missingfields = missingfields & "FTP Port must be a numeric, default is 21" & vbCrLf
        End If
        If ftpuser.Text = "" Then
            missingfields = missingfields & "FTP User required" & vbCrLf
        End If
        If ftppassword.Text = "" Then
            missingfields = missingfields & "FTP password required" & vbCrLf
        End If

        If TextBoxFTPfile.Text = "" Then
            If CheckBoxFTPTimeFile.Checked = False Then
                missingfields = missingfields & "FTP filename required" & vbCrLf
            Else
                ' With time-based names the file box may be empty, so the test upload still gets a
                ' fixed name. Without that option an empty box counts as a missing field.
                testfile = "test.jpg"
            End If
        End If
        If TextBoxFTPSaveInterval.Text = "" Then
            missingfields = missingfields & "FTP Upload interval required" & vbCrLf
        End If

        ' missingfields gains one line per failed check, so any non-empty text means at least one field
        ' is missing.
        If missingfields > "" Then
            MsgBox(missingfields, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, GroupBoxFTP.Text & "FTP Test failed")
            Return
        End If

        ' This clsFTP connection only tries the host, port, user, password and directory. It is
        ' closed before the upload starts, and the upload makes its own connection through
        ' ftpworker.
        Dim myftp As clsFTP = New clsFTP
        myftp.RemoteHostFTPServer = ftphost.Text
        myftp.RemotePassword = ftppassword.Text
        myftp.RemoteUser = ftpuser.Text
        myftp.RemotePath = TextBoxFtpdir.Text
        myftp.RemotePort = CInt(ftpport.Text)
        Try
            ' A successful login does nothing here. A failed one is recorded, but ChangeDirectory
            ' is still tried, so two message boxes can appear.
            If myftp.Login Then

            Else
                MsgBox("FTP Login failed" & vbCrLf & myftp.MessageString, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, GroupBoxFTP.Text & " Test 2 failed")
                ErrorFound = True
            End If
            If Not myftp.ChangeDirectory(TextBoxFtpdir.Text) Then
                MsgBox("FTP Change Directory failed" & vbCrLf & myftp.MessageString, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, GroupBoxFTP.Text & " Test 3 failed")
                ErrorFound = True
            End If
        Catch
            ' Any exception from login or directory change ends here and also counts as a failure.
            ' MessageString is shown as it stands when the exception occurred.
            MsgBox("FTP Login failed" & vbCrLf & myftp.MessageString, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, GroupBoxFTP.Text & " Test 4 failed")
            ErrorFound = True
        End Try
        ' Runs on every path after the Try, whether the steps worked or not.
        myftp.CloseConnection()
        If ErrorFound = False Then
            ' The upload runs on its own thread at below-normal priority, named with the current
            ' time. This handler neither waits for it nor reports its result.
            Dim testftp As ftpworker = New ftpworker(ftphost.Text, ftpuser.Text, ftppassword.Text, TextBoxFtpdir.Text, testfile, CInt(ftpport.Text), CInt(picturequality.Text), CamIndex, True)
            Dim uploadthread As System.Threading.Thread = New System.Threading.Thread(AddressOf testftp.upload)
            uploadthread.Priority = ThreadPriority.BelowNormal
            uploadthread.Name = "ftpworker " & TimeString
            uploadthread.Start()
        End If
    End Sub

    Private Sub ftphost_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ftphost.TextChanged

        ' Until initdone is true this handler changes nothing, so text put into the control before
        ' then never reaches fvcx(CamIndex).
        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ' The whole ftp_property is read into a local, one field is changed in the copy, and the
        ' whole value is assigned back. The same read, change and assign pattern in the handlers
        ' below is what passes each change through the property setter.
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.ftphost = ftphost.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub ftpuser_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ftpuser.TextChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.ftpuser = ftpuser.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub ftppassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ftppassword.TextChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.ftppassword = ftppassword.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub ftpport_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ftpport.Validated

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ' Stored on Validated, once focus leaves the box and validation was not cancelled, not on
        ' every keystroke. myCint gets 21 as its second argument, the port the test's message
        ' calls the default.
        ftptemp.ftpport = myCint(ftpport.Text, 21)
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFtpdir_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFtpdir.TextChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.ftpdir = TextBoxFtpdir.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFTPfile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFTPfile.TextChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.ftpfile = TextBoxFTPfile.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Function checkFTPFilename() As Boolean
        Dim ret As Boolean
        ret = True
        ' A name shorter than five characters cannot hold one character plus .jpg; for example,
        ' a.jpg has exactly five. The rule is waived when time-based names are on, and And
        ' evaluates both sides.
        If TextBoxFTPfile.Text.Length < 5 And CheckBoxFTPTimeFile.Checked = False Then
            MsgBox("File name for ftp upload should be a .jpg file or a time based file name", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "missing or invalid file name")
            ret = False
        End If
        Return ret
    End Function
    Private Sub TextBoxFtpFile_validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxFTPfile.Validating

        ' Cases: "cam.JPG" passes because of ToLower, "cam.png" has a dot and is refused with
        ' focus kept, "cam" becomes "cam.jpg", and an empty box falls through to checkFTPFilename.
        If Not TextBoxFTPfile.Text.ToLower.EndsWith(".jpg") Then
            If TextBoxFTPfile.Text.IndexOf(".") > -1 Then
                MsgBox("the file should be a .jpg file", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Local save file name")
                e.Cancel = True
            Else
                If TextBoxFTPfile.Text.Length > 0 Then
                    ' Setting Text raises TextChanged, so once initdone is true the name with .jpg
                    ' added is also stored in ftpfile.
                    TextBoxFTPfile.Text = TextBoxFTPfile.Text & ".jpg"
                Else
                    If checkFTPFilename() = False Then
                        e.Cancel = True
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub CheckBoxFTPTimeFile_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPTimeFile.CheckedChanged

        ' Enabled is set before the initdone check, so the file box follows the option even while
        ' initdone is false.
        TextBoxFTPfile.Enabled = Not CheckBoxFTPTimeFile.Checked
        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.FTPTimeFile = CheckBoxFTPTimeFile.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFTPSaveInterval_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFTPSaveInterval.Validated

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.saveinterval = myCint(TextBoxFTPSaveInterval.Text, 60)
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPSaveCaption_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPSaveCaption.CheckedChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.SaveCaption = CheckBoxFTPSaveCaption.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPMotionDetection_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPMotionDetection.CheckedChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.motioncheck = CheckBoxFTPMotionDetection.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFTPMOtionTrigger_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFTPMOtionTrigger.Validated

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ' By the time Validated runs, MotionTrigger_Validating has already held this box to 1 to
        ' 100, because Validated follows only a Validating that was not cancelled.
        ftptemp.motion.MotionTrigger = myCint(TextBoxFTPMOtionTrigger.Text, 20)
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPAutoTrigger_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPAutoTrigger.CheckedChanged

        ' As with the time-file option, the trigger box is enabled or disabled before the initdone
        ' check, so it always matches the auto-trigger setting.
        TextBoxFTPMOtionTrigger.Enabled = Not CheckBoxFTPAutoTrigger.Checked
        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.AutoTrigger = CheckBoxFTPAutoTrigger.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFTPMotionIgnoreFirst_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFTPMotionIgnoreFirst.Validated

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.MotionIgnoreFirst = myCint(TextBoxFTPMotionIgnoreFirst.Text, 0)
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPSupressMotionDetection_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPSupressMotionDetection.CheckedChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.motionnomove = CheckBoxFTPSupressMotionDetection.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPUserIdle_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPUserIdle.CheckedChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.motiondetectidleuser = CheckBoxFTPUserIdle.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub TextBoxFTPUserIdleTime_validated(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxFTPUserIdleTime.Validated

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.motionidleuserminutes = myCint(TextBoxFTPUserIdleTime.Text, 5)
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub CheckBoxFTPmotionSound_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxFTPmotionSound.CheckedChanged

        If Not initdone Then Return
        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.motionbeep = CheckBoxFTPmotionSound.Checked
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub FTPmusicfile_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FTPmusicfile.TextChanged

        If Not initdone Then Return

        Dim ftptemp As VideoCaptureForm.ftpstruc
        ftptemp = fvcx(CamIndex).ftp_property
        ftptemp.motion.musicfile = FTPmusicfile.Text
        fvcx(CamIndex).ftp_property = ftptemp
    End Sub

    Private Sub ButtonFTPBrowseMusic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFTPBrowseMusic.Click

        Dim f As New OpenFileDialog()

        f.Filter = "Wave files|*.wav"
        f.Title = "Select Wave File"
        f.ShowDialog()

        If debugactive Then logger.write("chose ftp audio: " & f.ToString)
        ' Cancelling the dialog leaves FileName empty, so the music box keeps its current path.
        If f.FileName > "" Then
            FTPmusicfile.Text = f.FileName
        End If

    End Sub

    Private Sub ButtonFTPSoundTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFTPSoundTest.Click

        ' Plays whatever path the box holds now through this camera's motionsound.
        fvcx(CamIndex).motionsound(FTPmusicfile.Text)
    End Sub

    Private Sub ButtonFTPEmailSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonFTPEmailSend.Click
        Dim myx As VideoCaptureForm.ftpstruc
        myx = fvcx(CamIndex).ftp_property
        ' The e-mail form is shown modelessly. The loop below pumps messages every 100 ms until it
        ' is hidden, so this handler waits for it while other form events keep running, then
        ' closes it.
        Dim frmEmail As New frmPicturemail(CamIndex, "FTP")
        frmEmail.Show()
        frmEmail.BringToFront()
        While frmEmail.Visible

            Application.DoEvents()
            System.Threading.Thread.Sleep(100)
        End While

        frmEmail.Close()

    End Sub

    Public Sub MotionTrigger_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxFTPMOtionTrigger.Validating, TextBoxLocalSaveMotionTrigger.Validating, TextBoxVideoSaveMotionTrigger.Validating
        Dim trigger As Integer
        ' trigger stays 0 if the sender is none of the three boxes, and 0 fails the range check
        ' below.
        If sender Is TextBoxFTPMOtionTrigger Then
            trigger = myCint(TextBoxFTPMOtionTrigger.Text, 20)
        ElseIf sender Is TextBoxLocalSaveMotionTrigger Then
            trigger = myCint(TextBoxLocalSaveMotionTrigger.Text, 20)
        ElseIf sender Is TextBoxVideoSaveMotionTrigger Then
            trigger = myCint(TextBoxVideoSaveMotionTrigger.Text, 20)
        End If

        ' Both ends are allowed. For example, 1 and 100 pass, while 0 or 101 shows the message and
        ' sets Cancel, which keeps focus in the box.
        If trigger < 1 Or trigger > 100 Then
            MsgBox("Motion Trigger has to be between 1 and 100", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Illegal value " & trigger.ToString)
            e.Cancel = True
        End If
    End Sub

    Private Sub NumCheck_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles TextBoxLocalSaveUserIdleTime.KeyPress, TextBoxFTPUserIdleTime.KeyPress, FrameRate.KeyPress, ftpport.KeyPress, TextBoxVideoSizeLimit.KeyPress, TextBoxVideoSeconds.KeyPress, TextBoxVideoKeepRecording.KeyPress, TextBoxVideoCaptureRate.KeyPress, TextBoxLocalSaveInterval.KeyPress, TextBoxFTPSaveInterval.KeyPress, LocalSaveReplayFramerate.KeyPress, TextBoxVideoSaveMotionTrigger.KeyPress

        ' Control characters such as Backspace pass so editing still works. Digits and
        ' FormMain.dot also pass. Any other key beeps, and Handled = True drops it from the box.
        If Char.IsControl(e.KeyChar) Then Return
        If Char.IsDigit(e.KeyChar) Then Return
        If e.KeyChar = CChar(FormMain.dot) Then Return
        Beep()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The Static flag makes nested calls return at once, for example one raised when
    ''' CheckBoxCam.Checked is set at the end.
    ''' </summary>
    Public Sub OnCamOnOff()
        Static camonoffbusy As Boolean
        If camonoffbusy Then Return
        camonoffbusy = True
        Dim vservertemp As VideoCaptureForm.vserverstruc
        ' vservertemp is copied before the camera state changes and written back at the end with
        ' videocheckconditions set.
        vservertemp = fvcx(CamIndex).vserver_property

        If debugactive Then logger.write("checkboxcam changed " & CheckBoxCam.Checked.ToString)

        ' Any exception while updating the camera's active flag or the server log text is
        ' swallowed, and the steps below still run.
        Try
            Dim camtemp As VideoCaptureForm.camstruc = fvcx(CamIndex).cam_property
            camtemp.active = CheckBoxCam.Checked
            If camtemp.active Then
                UpdateServerLog = fvcx(CamIndex).camName & " Start"
            Else
                UpdateServerLog = fvcx(CamIndex).camName & " Stop"
            End If
            fvcx(CamIndex).cam_property = camtemp
        Catch ex As Exception

        End Try

        ' Uses the stored active flag, not the check box, so the live view follows what the camera
        ' property actually holds.
        If fvcx(CamIndex).cam_property.active Then
            Try
                fvcx(CamIndex).vcx.BringToFront()
            Catch ex As Exception
                If debugactive Then logger.write("Error showing live view " & ex.Message)
            End Try
        Else
            fvcx(CamIndex).vcx.SendToBack()
        End If

        ' vservertemp was copied at the start and is written back only here. Setting videocheckconditions
        ' together with settingschanged marks the camera's conditions for another check.
        fvcx(CamIndex).settingschanged = True
        vservertemp.videocheckconditions = True
        fvcx(CamIndex).vserver_property = vservertemp
        ' Sets the check box back to the stored state, so the box shows what cam_property now
        ' holds even if the update above failed.
        CheckBoxCam.Checked = fvcx(CamIndex).cam_property.active
        CheckBoxCam.Enabled = True
        camonoffbusy = False
    End Sub

#End Region


#Region "Vserver options"
    ''' <summary>
    ''' Nothing while no options window is open from this form; set by the click handler and cleared
    ''' when its wait ends.
    ''' </summary>
    Dim VserverOptionsForm As frmVSOptions

    Private Sub ButtonConfigureVServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonConfigureVServer.Click
        ' The wait cursor shows only while the form is created and shown; it is reset before the
        ' wait loop starts.
        Me.Cursor = Cursors.WaitCursor
        If debugactive Then logger.write("opening Video Server Options")
        ' A form still open from an earlier click is reused and brought forward instead of a
        ' second one being created.
        If VserverOptionsForm Is Nothing Then
            VserverOptionsForm = New frmVSOptions(CamIndex)
            VserverOptionsForm.Show()
        End If
        Me.Cursor = Cursors.Default
        VserverOptionsForm.Activate()
        Try
            ' Pumps messages every 50 ms until the options form reports isClosed. Any exception in
            ' the loop or in Close is only logged when debugactive.
            While VserverOptionsForm.isClosed = False
                Application.DoEvents()
                System.Threading.Thread.Sleep(50)
            End While
            VserverOptionsForm.Close()
        Catch ex As Exception
            If debugactive Then logger.write("Video Server Options closed")
        End Try
        ' Cleared on every path, so the next click creates a fresh options form.
        VserverOptionsForm = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Each delegate type below takes only the value its control update needs: a Boolean for
    ''' Enabled, Checked or Visible, a String for Text, a Color for BackColor, or a control or image
    ''' to add or set.
    ''' </summary>
    Public Delegate Sub ButtonRecordingSetEnabledCallback(ByVal enabled As Boolean)
    Public Delegate Sub ButtonRecordingSetTextCallback(ByVal text As String)
    Public Delegate Sub CamOnOffEventHandler()
    Public Delegate Sub CheckBoxCamSetBackColorCallback(ByVal Color As System.Drawing.Color)
    Public Delegate Sub CheckBoxCamSetCheckedCallback(ByVal enabled As Boolean)
    Public Delegate Sub CheckBoxSphereSetBackColorCallback(ByVal Color As System.Drawing.Color)
    Public Delegate Sub CheckBoxSphereSetCheckedCallback(ByVal enabled As Boolean)
    Public Delegate Sub CheckBoxVserverSetBackColorCallback(ByVal Color As System.Drawing.Color)
    Public Delegate Sub CheckBoxVserverSetCheckedCallback(ByVal enabled As Boolean)
    Public Delegate Sub CheckBoxVserverSetEnabledCallback(ByVal enabled As Boolean)
    Public Delegate Sub CloseCallback()

    ''' <summary>
    ''' Holds video and audio codec names as two string arrays, which are Nothing until assigned.
    ''' </summary>
    Public Structure Codecs
        Dim VideoCodecs() As String
        Dim AudioCodecs() As String

    End Structure

    Public Delegate Sub GetTabControlSelectedTabTextCallback()
    Public Delegate Sub GroupBoxLiveControlsAddCallback(ByVal control As System.Windows.Forms.Control)
    Public Delegate Sub GroupBoxLivePTZControlsAddCallback(ByVal control As System.Windows.Forms.Control)
    Public Delegate Sub GroupBoxVideoSetEnabledCallback(ByVal enabled As Boolean)
    Public Delegate Sub GroupBoxVserverSetEnabledCallback(ByVal enabled As Boolean)
    Public Delegate Sub HScrollBarZoomSetValueCallback(ByVal Value As Integer)
    Public Delegate Sub LabelFTPLastSaveSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelHoriztSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelLocalSaveLastSaveSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelMotionLevelFTPUploadSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelMotionLevelLocalSaveSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelMotionLevelVideoSaveSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelRecordingSetVisibleCallback(ByVal visible As Boolean)
    Public Delegate Sub LabelVerttSetTextCallback(ByVal text As String)
    Public Delegate Sub LabelVideoServerInfoSetTextCallback(ByVal text As String)
    Public Delegate Sub PictureBoxSetImageCallback(ByVal box As PictureBox, ByVal image As Image)
    Public Delegate Sub ProgressBarZoomSetValueCallback(ByVal Value As Integer)
    Public Delegate Sub VideoCheckConditionsCallback()
    Public Delegate Sub VserverOptionsSetEnabledCallback(ByVal enabled As Boolean)
    Public Delegate Sub displayAudioStuffCallback()
    Public Delegate Sub set_read_valuesCallback(ByVal firstinit As Boolean)
End Class
