' Runs a periodic self-check of the active cameras and the built-in web server, and handles the
' main form's device list, camera status labels and settings fields. The check timer is stopped
' while a pass runs and re-armed at its end. Static arrays keep each camera's last good frame and
' last result between passes, so a camera that fails is restarted once and, if it fails again on
' the next pass, deactivated with an optional mail. The device handlers share currentcamnr and the
' configured table, whose entries point into fvcx through fvcxnr: a list selection sets
' currentcamnr, and removing a camera and the status-label toggles act on it. Most settings
' handlers copy a field into config and set settingschanged, and do nothing until initdone is set.
Option Strict On
Imports System.IO
Imports System.Net
Imports System.Threading

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form
    'Manage selfcheck timer events
    Private Sub TimerSelfCheck_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerSelfCheck.Elapsed
        'check for imagechange
        Dim selfcheck_ok As Boolean = True
        Dim initial_selfcheck As Boolean = False
        ' Only assigned here, so every pass that reaches the end of this handler re-arms the
        ' timer.
        Dim restart_selfcheck_timer As Boolean = True
        ' Starts True but is set to False for each active camera before that camera is checked.
        Dim camfailed As Boolean = True
        ' Indexed like fvcx, these keep across passes the last frame accepted as good for each
        ' camera and whether its last check passed; both arrays cover indices 0 to 10.
        Static _referenceImages(10) As System.Drawing.Image
        Static _checkPassed(10) As Boolean
        Dim i As Int32
        Dim newimage As System.Drawing.Image = Nothing
        ' Static, so one value is shared by all calls of this handler: while a pass is still
        ' running, a new Elapsed event logs and returns at once instead of checking the cameras a
        ' second time.
        Static _isSelfCheckBusy As Boolean = False
        Dim retstring As String

        If _isSelfCheckBusy Then
            'prevent simultanious selfcheck events
            If globals.debugactive Then
                logger.write("Timer Main TimerSelfCheck still running?")
            End If
            Exit Sub
        End If
        ' The call below stops the timer for the length of the pass, and the matching call at the
        ' end re-arms it, so a pass that waits up to 20 seconds per restarting camera does not
        ' pile up further Elapsed events.
        _isSelfCheckBusy = True

        'perform a selfcheck on the web server
        ' camera check
        manage_selfcheck(False)

        ' Each fvcx slot that holds an active camera is checked; empty slots and inactive cameras
        ' are skipped, including cameras this handler deactivated on an earlier pass.
        For i = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
            If Not fvcx(i) Is Nothing Then
                If fvcx(i).cam_property.active Then
                    ' camfailed True means this camera failed the pass: either the grab threw
                    ' or ImageDifferent returned False for the new frame.
                    camfailed = False
                    ' On a camera's first pass there is nothing to compare against yet, so the
                    ' frame is only stored as the reference and the camera cannot fail on an
                    ' unchanged image here.
                    If _referenceImages(i) Is Nothing Then
                        Try
                            _checkPassed(i) = True
                            _referenceImages(i) = fvcx(i).getCurrentImage
                        Catch ex As Exception
                            If debugactive Then logger.write("error on grabbing frame " & ex.Message)
                            UpdateServerLog = fvcx(i).camName & " SelfCheck grabbed image"
                            ' After a failed first grab the reference stays Nothing, so the next
                            ' pass tries this branch again rather than comparing.
                            _checkPassed(i) = False
                            camfailed = True
                        End Try
                    Else
                        Try
                            newimage = fvcx(i).getCurrentImage
                        Catch ex As Exception
                            If debugactive Then logger.write("error on grabbing frame " & ex.Message)
                            UpdateServerLog = fvcx(i).camName & " SelfCheck error on image"
                            ' A failed grab skips the comparison below and goes straight to the
                            ' failure handling.
                            camfailed = True
                        End Try
                        If Not camfailed Then
                            Try
                                ' A frame that does not differ from the reference counts as a
                                ' failure, so a camera that keeps delivering the same still image
                                ' is treated like one whose grab throws.
                                camfailed = Not ImageDifferent(_referenceImages(i), newimage)
                            Catch ex As Exception
                                ' An exception inside the comparison counts as a pass, so
                                ' comparison errors never lead to a restart.
                                camfailed = False
                                If debugactive Then logger.write("Timerselfcheck camrestart error " & ex.Message)
                            End Try
                        End If
                        If Not camfailed Then
                            ' Only a passing frame replaces the reference; after a failure the
                            ' next pass compares against the older frame again.
                            _referenceImages(i) = newimage
                            If debugactive Then logger.write("SelfTest Cam" & Str(i) & " ok")
                            UpdateServerLog = "SelfCheck Cam" & fvcx(i).camName & " ok"
                            ' Setting the flag back to True after any passing check means a later
                            ' failure starts with a restart again, not with deactivation.
                            _checkPassed(i) = True
                        Else
                            ' camera not working
                            retstring = ""
                            ' _referenceImages(i) is never Nothing here, so a False flag means the
                            ' previous pass already restarted this camera. Mail and deactivate
                            ' instead of restarting again.
                            If Not _referenceImages(i) Is Nothing AndAlso Not _checkPassed(i) Then
                                ' if mailing set then send email
                                Dim ftpstr As VideoCaptureForm.ftpstruc = fvcx(i).ftp_property
                                Dim lstr As VideoCaptureForm.localsavestruc = fvcx(i).localsave_property
                                ' Mail is sent through the FTP motion settings and then through
                                ' the local-save motion settings, each only when its own
                                ' motionemailonnomotion option is set.
                                If ftpstr.motion.motionemailonnomotion Then
                                    ' retstring keeps the address already mailed, so the
                                    ' local-save mail below is skipped when it would go to the
                                    ' same address.
                                    retstring = ftpstr.motion.motionemail
                                    fvcx(i).motionemail_send("", ftpstr.motion, False, "LogiSphere: " & fvcx(i).camName & " failed", _
                                                       "at " & TimeString & ", SelfCheck noticed a camera failure and stopped it." & ControlChars.CrLf & _
                                                       "Previous restart attempt did not succeed...")
                                End If
                                If lstr.motion.motionemailonnomotion AndAlso retstring <> lstr.motion.motionemail Then
                                    fvcx(i).motionemail_send("", lstr.motion, False, "LogiSphere: " & fvcx(i).camName & " failed", _
                                                       "at " & TimeString & ", SelfCheck noticed a camera failure and stopped it." & ControlChars.CrLf & _
                                                       "Previous restart attempt did not succeed...")
                                End If
                                WarningServerLog = "SelfCheck Cam " & fvcx(i).camName & " still not ok, deactivating"
                                Dim struc As VideoCaptureForm.camstruc = fvcx(i).cam_property
                                ' The camera stays in fvcx, and later passes skip it until it is reactivated.
                                struc.active = False
                                ' The changed value is assigned back through cam_property so the
                                ' property setter sees the deactivation.
                                fvcx(i).cam_property = struc
                            Else
                                'restart required
                                _checkPassed(i) = False
                                ' Marking the camera as failed before restarting it makes a second
                                ' failure in a row take the deactivate-and-mail branch above
                                ' instead of restarting again.
                                WarningServerLog = "SelfCheck Cam " & fvcx(i).camName & " failed, restarting"
                                Dim struc As VideoCaptureForm.camstruc = fvcx(i).cam_property
                                struc.active = False
                                fvcx(i).cam_property = struc
                                'wait for camera to be detected as inactive
                                Dim k As Int32 = 50
                                While fvcx(i).cam_property.camrunning AndAlso k > 0
                                    Application.DoEvents()
                                    Thread.Sleep(200)
                                    k -= 1
                                End While
                                'restart camera
                                If Not fvcx(i).cam_property.camrunning Then
                                    ' The camera is reactivated only after camrunning has dropped,
                                    ' and k is reset so it gets another 10 seconds to report
                                    ' running again.
                                    k = 50
                                    struc.active = True
                                    fvcx(i).cam_property = struc
                                    'wait (max 10 sec) for camera to be detected as active
                                    While Not fvcx(i).cam_property.camrunning AndAlso k > 0
                                        Application.DoEvents()
                                        Thread.Sleep(200)
                                        k -= 1
                                    End While
                                    ' Logged whether or not camrunning came back within the wait;
                                    ' the next pass's frame comparison decides whether the restart
                                    ' worked.
                                    UpdateServerLog = "SelfCheck Cam" & fvcx(i).camName & " restarted"
                                Else
                                    ' If the camera never reported stopped it keeps active False,
                                    ' so later passes skip it until it is reactivated.
                                    WarningServerLog = "SelfCheck Cam " & fvcx(i).camName & " failed to stop camera"
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Next
        ' web server check
        If serverrunning Then
            ' Probed only while serverrunning is set, by fetching the server's SelfTest page over
            ' localhost on the port typed into textport.
            Dim request As WebRequest
            Dim response As WebResponse = Nothing
            If debugactive Then logger.write("SelfTest webserver")
            Try
                Dim pageurl As String = "http://localhost:" & Trim(textport.Text) & "/" & "SelfTest"
                request = System.Net.WebRequest.Create(pageurl)
                ' The timeout is in milliseconds, so the server gets one second to answer; a
                ' timeout raises a WebException and counts as a failed check.
                request.Timeout = 1000

                response = request.GetResponse()
                Dim sr As StreamReader = New StreamReader(response.GetResponseStream(), System.Text.Encoding.ASCII)
                ' The body is read to the end and then discarded; all that matters is reaching
                ' this point without an exception.
                sr.ReadToEnd()
                sr.Close()
            Catch ex As WebException
                If debugactive Then logger.write("selftest error 2 " & ex.Message & " " & ex.StackTrace)
                selfcheck_ok = False
            Catch ex As Exception
                If debugactive Then logger.write("selftest error 2 " & ex.Message & " " & ex.StackTrace)
                selfcheck_ok = False
            Finally
                ' Closing the response also closes its stream when reading it failed.
                If response IsNot Nothing Then response.Close()
            End Try
            ' A failed probe replaces the listener with a new one on config.Port; errors while
            ' stopping the old one are logged and ignored so the new listener still starts.
            If Not selfcheck_ok Then
                If debugactive Then logger.write("SelfTest webserver restart")
                Try
                    ws.StopWebServer()
                Catch ex As Exception
                    If debugactive Then logger.write("selftest error 3 on restart " & ex.Message & " " & ex.StackTrace)
                End Try

                ws = Nothing
                ws = New AsynchronousSocketListener
                If debugactive Then logger.write("SelfTest starting web server")
                ws.StartListening(config.Port, config.ThreadSleepTime)
            Else
                UpdateServerLog = "SelfCheck Web Server ok"
            End If
        End If
        ' The timer was disabled at the start of the pass, so this goes through
        ' start_TimerSelfCheck, which also applies the interval from config again.
        manage_selfcheck(restart_selfcheck_timer)
        ' Cleared only here, at the end of a completed pass.
        _isSelfCheckBusy = False
    End Sub

    ''' <summary>
    ''' Arms the self-check timer only when timerselfcheckinterval is positive, so a value of 0
    ''' keeps the check off. A positive config.SelfCheckInterval overrides the field; otherwise the
    ''' field's value is copied into config. Both are in seconds: 60 gives an Interval of 60000 ms.
    ''' </summary>
    Public Sub start_TimerSelfCheck()
        If timerselfcheckinterval > 0 Then
            TimerSelfCheck.Enabled = True
            If config.SelfCheckInterval > 0 Then
                timerselfcheckinterval = config.SelfCheckInterval
            Else
                config.SelfCheckInterval = timerselfcheckinterval
            End If
            TimerSelfCheck.Interval = timerselfcheckinterval * 1000
        End If
    End Sub

    ''' <summary>
    ''' Starts or stops the timer only when its Enabled state differs from the request, so repeated
    ''' calls with the same argument only log.
    ''' </summary>
    Private Sub manage_selfcheck(ByVal start As Boolean)
        If debugactive Then
            logger.write("SelfCheck " & start.ToString)
        End If
        If start Then
            If Not TimerSelfCheck.Enabled Then start_TimerSelfCheck()
        Else
            'on enters true, on leave false
            If TimerSelfCheck.Enabled Then stop_TimerSelfCheck()
        End If
    End Sub

    ''' <summary>
    ''' Only disables the timer; a pass already running in TimerSelfCheck_Elapsed still re-arms it
    ''' when that pass ends.
    ''' </summary>
    Public Sub stop_TimerSelfCheck()
        If debugactive Then
            logger.write("stop selfcheck timer")
        End If
        TimerSelfCheck.Enabled = False
    End Sub

    Private Sub CheckBoxDebug_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxDebug.CheckedChanged
        'set flag on debugmode
        If started Then
            ' Applied only once started is set, unlike the other settings handlers, which wait for
            ' initdone; set_debug then applies the new flag.
            config.Debug = CheckBoxDebug.Checked
            set_debug()
        End If
    End Sub

    ''' <summary>
    ''' Copies the checkbox into config and marks the settings as changed; changes made while the
    ''' form is still being set up are ignored.
    ''' </summary>
    Private Sub CheckBoxAutoUpdateListed_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxAutoUpdateListed.CheckedChanged
        'set flag on Auto Update Listed setting
        If Not initdone Then Exit Sub
        config.AutoUpdateListed = CheckBoxAutoUpdateListed.Checked
        settingschanged = True
    End Sub

    ''' <summary>
    ''' Validates and applies the Listed checkbox. Listing is refused by unchecking the box when the
    ''' description has fewer than 10 characters, the server is protected, or the name has fewer
    ''' than 5 characters; before the server has started, the user must also confirm a popup. The
    ''' final value goes through config_property and is then read back into the checkboxes.
    ''' </summary>
    Private Sub CheckBoxListed_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxListed.CheckedChanged
        'set flag on listed server
        Dim bchanged As Boolean = CheckBoxListed.Checked
        If Not initdone Then Exit Sub
        ' Setting CheckBoxListed.Checked below raises this event again. _isListedChanging makes those
        ' nested calls return at once.
        If _isListedChanging Then Exit Sub
        ' Set only after the initdone check and cleared at the end, so every nested change of the
        ' box made inside this handler returns at once.
        _isListedChanging = True
        'if listed, then changed
        settingschanged = True

        ' The checks run in order and only the first failing one shows a message; for example a
        ' protected server with a 12-character description gets the protected-server refusal.
        If CheckBoxListed.Checked Then
            'if not started get confirmation
            If Len(config.WebCamText) < 10 Then
                MsgBox("please provide a description" & ControlChars.CrLf & "(at lest 10 characters)", MsgBoxStyle.Exclamation, "Description")
                CheckBoxListed.Checked = False
            ElseIf config.ServerProtected Then
                MsgBox("cannot list a protected server " & ControlChars.CrLf & "uncheck 'Protected' in 'Password ", MsgBoxStyle.Exclamation, "Protected Listed refused")
                CheckBoxListed.Checked = False
            ElseIf Len(config.WebCamName) < 5 Then
                MsgBox("please provide a name for your camera" & ControlChars.CrLf & "(at lest 5 characters)", MsgBoxStyle.Exclamation, "Camera Name")
                CheckBoxListed.Checked = False
            ElseIf Not started Then
                ' Asked only while the server is not started; anything but OK unchecks the box.
                If MsgBox(listedpopup, MsgBoxStyle.Information Or MsgBoxStyle.OkCancel, "get listed on www.webcam-directory.example") _
                     <> MsgBoxResult.Ok Then
                    CheckBoxListed.Checked = False
                End If
            End If
        End If

        'register change if server is already started (newly registered or unregistered)
        Cursor = Cursors.WaitCursor

        ' The change is made by reading config_property, setting Listed and assigning the whole
        ' configuration back, so it passes through the property setter.
        Dim cfg As configstruc = config_property
        cfg.Listed = CheckBoxListed.Checked
        config_property = cfg
        'set back to formcheckbox to check change or not
        CheckBoxListed.Checked = config_property.Listed
        ' Both boxes are refreshed from config_property after the assignment, so they show what
        ' the setter kept rather than what was clicked.
        CheckBoxServer.Checked = config_property.UseServer

        Cursor = Cursors.Default
        _isListedChanging = False
    End Sub

    ''' <summary>
    ''' Stores the server URL and marks the LogiSphere group as modified, so
    ''' GroupBoxLogisphere_Validating checks the URLs when focus leaves the group.
    ''' </summary>
    Private Sub tbURL_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbURL.TextChanged
        'set flag on webserver url (for listing)
        If Not initdone Then Exit Sub
        groupboxlogisphere_modified = True
        config.LogiSphereURL = tbURL.Text
        settingschanged = True
    End Sub

    ''' <summary>
    ''' Runs when focus leaves the LogiSphere group, and only after one of its URL or port fields
    ''' changed.
    ''' </summary>
    Private Sub GroupBoxLogisphere_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles GroupBoxLogisphere.Validating
        'check cam/picture url works
        If abort OrElse Not initdone OrElse Not groupboxlogisphere_modified Then Exit Sub
        Try
            Dim message As String = ""
            Dim tempwuri As Uri = New Uri("http://localhost/")
            Dim wuricam As Uri = tempwuri
            Dim wuripic As Uri = tempwuri
            Try
                message = "Server URL"
                tempwuri = New Uri(tbURL.Text)
            Catch ex As Exception
                MsgBox("not a valid URL " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Exclamation, "Server URL")
                ' Setting e.Cancel keeps focus in the group; all three fields are still checked,
                ' and each invalid one shows its own message.
                e.Cancel = True
            End Try
            Try
                message = "Cam URL"
                wuricam = New Uri(tbCURL.Text)
            Catch ex As Exception
                MsgBox("not a valid URL " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Exclamation, "Cam URL")
                e.Cancel = True
            End Try
            Try
                message = "Picture URL"
                wuripic = New Uri(tbPURL.Text)
            Catch ex As Exception
                MsgBox("not a valid URL " & ControlChars.CrLf & ex.Message, MsgBoxStyle.Exclamation, "Picture URL")
                e.Cancel = True
            End Try
            If tempwuri.Port <> wuricam.Port Or tempwuri.Port <> wuripic.Port Then
                MsgBox("The URLs use  different ports" & ControlChars.CrLf & "this might be intentional, but it is unusual" _
                        , MsgBoxStyle.Exclamation, "Server Port")
            End If
        Catch exp As Exception
            ' Unexpected errors show a general message but do not set e.Cancel, so focus can still
            ' leave the group.
            MsgBox("Error on validation, please verify your entries", MsgBoxStyle.Critical, "Form validation failed")
            If debugactive Then logger.write("GroupBoxLogisphere validation error " & ControlChars.CrLf & exp.Message & " " & exp.StackTrace)
        End Try
    End Sub

    Private Sub LinkLabelProgramDir_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelProgramDir.LinkClicked
        'open program dir in explorer
        System.Diagnostics.Process.Start(startpath)
    End Sub

    ''' <summary>
    ''' Process.Start with a folder path opens that folder in Explorer, as the program-directory
    ''' link above does with startpath.
    ''' </summary>
    Private Sub LinkLabelConfigDir_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabelConfigDir.LinkClicked
        System.Diagnostics.Process.Start(configdir)
    End Sub

    ''' <summary>
    ''' Removes the selected camera: its capture form is halted and closed, its fvcx slot is
    ''' cleared, and the configured table is compacted. If the server is listed and no camera is
    ''' left online, it is unlisted as well.
    ''' </summary>
    Private Sub ButtonRemoveCam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRemoveCam.Click
        Dim nocamonline As Boolean
        Me.Cursor = Cursors.WaitCursor
        ButtonRemoveCam.Enabled = False
        Try
            LabelCamrunning.BackColor = GroupBoxCamControls.BackColor
            LabelVserverRunning.BackColor = GroupBoxCamControls.BackColor
            Labelptzrunning.BackColor = GroupBoxCamControls.BackColor

            LabelVserverRunning.Visible = True
            Labelptzrunning.Visible = True

            ' Works on currentcamnr, which the list selection sets; failures anywhere in the
            ' removal are only logged by the Catch below.
            Dim currentdevice As Int32
            ' remove current cam from the list
            If Not fvcx(configured(currentcamnr).fvcxnr) Is Nothing Then
                ' close the videoform if the config form is open
                If configured(currentcamnr).configuring AndAlso Not videoform(configured(currentcamnr).fvcxnr) Is Nothing Then
                    ' The open config video form is closed and disposed first, and any error there
                    ' is ignored so the removal goes on.
                    Try
                        With videoform(configured(currentcamnr).fvcxnr)
                            .close()
                            .Dispose()
                        End With
                        videoform(configured(currentcamnr).fvcxnr) = Nothing
                    Catch ex As Exception
                    End Try
                End If
                'remove the camera 
                fvcx(configured(currentcamnr).fvcxnr).halt()
                ' After halt and Close the fvcx slot is set to Nothing, which frees that index.
                fvcx(configured(currentcamnr).fvcxnr).Close()
                fvcx(configured(currentcamnr).fvcxnr) = Nothing
                'compress the configured tables
                For currentdevice = currentcamnr To configured.GetUpperBound(0) - 1
                    configured(currentdevice) = configured(currentdevice + 1)
                Next
                ' The last slot is then cleared: an empty device marks it unused, as the
                ' status-label handlers test, and fvcxnr -1 points at no capture form.
                configured(configured.GetUpperBound(0)).device = ""
                configured(configured.GetUpperBound(0)).configuring = False
                configured(configured.GetUpperBound(0)).fvcxnr = -1
                ' No camera stays selected, so the status labels act on nothing until a list row
                ' is chosen again.
                currentcamnr = -1

            End If
            rebuildListViewDevices = True
        Catch ex As Exception
            If debugactive Then logger.write("ButtonRemoveCam Error " & ex.Message & ControlChars.CrLf & ex.StackTrace)
        End Try
        If config.Listed Then
            ' When OnlineCamCounter returns 0, unchecking Listed raises
            ' CheckBoxListed_CheckedChanged, which stores the unlisted state through
            ' config_property.
            nocamonline = OnlineCamCounter(-1, True) = 0
            If nocamonline Then
                WarningServerLog = "no more cams active, unlist"
                CheckBoxListed.Checked = False
            End If
        End If
        Me.Cursor = Cursors.Default
        ButtonRemoveCam.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens the device search form if none is open, then waits for it to close while pumping
    ''' messages.
    ''' </summary>
    Private Sub ButtonAddCam_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAddCam.Click
        Try
            ButtonAddCam.Enabled = False
            Me.Cursor = Cursors.WaitCursor
            If _addFvcxForm Is Nothing Then
                UpdateServerLog = "Searching for devices..."
                ' The button is re-enabled during the wait only while the list holds fewer items
                ' than fvcx.Length - 1; a click then re-enters this handler, finds _addFvcxForm
                ' already set and only brings the existing form to the front.
                If ListViewDevices.Items.Count < fvcx.Length - 1 Then
                    ButtonAddCam.Enabled = True
                End If
                _addFvcxForm = New frmAddFvcx
                _addFvcxForm.Show()
            End If
            'wait for searcher result
            Me.Cursor = Cursors.Default
            _addFvcxForm.Activate()
            ' Polling every 50 ms with DoEvents keeps both forms responsive; the loop also ends
            ' when abort is set.
            While Not _addFvcxForm.isClosed And Not abort
                Application.DoEvents()
                System.Threading.Thread.Sleep(50)
            End While
            ListViewDevices.Focus()
            ' Cleared so that the next click creates a new search form.
            _addFvcxForm = Nothing
        Catch ex As Exception
            If debugactive Then logger.write("ButtonAddCam Error " & ex.Message & ControlChars.CrLf & ex.StackTrace)
            Me.Cursor = Cursors.Default
        End Try
        ButtonAddCam.Enabled = True
    End Sub

    ''' <summary>
    ''' Toggles the selected camera's active flag when a used slot is selected.
    ''' </summary>
    Private Sub LabelCamrunning_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelCamrunning.Click
        Dim cams As VideoCaptureForm.camstruc
        Me.Cursor = Cursors.WaitCursor
        ' An empty device name marks an unused slot; -1 means no camera is selected.
        If currentcamnr > -1 AndAlso configured(currentcamnr).device > "" Then
            Try
                ' The flag is read, inverted and assigned back through cam_property, and
                ' Reconfigured is then set on the capture form.
                cams = fvcx(configured(currentcamnr).fvcxnr).cam_property
                cams.active = Not cams.active
                fvcx(configured(currentcamnr).fvcxnr).cam_property = cams
                fvcx(configured(currentcamnr).fvcxnr).Reconfigured = True
            Catch ex As Exception
                If debugactive Then logger.write("LabelCamrunning Error " & ex.Message)
            End Try
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Toggles the selected camera's PTZ flag the same way, through ptz_property and Reconfigured,
    ''' but without a Try, so errors reach the caller.
    ''' </summary>
    Private Sub Labelptzrunning_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Labelptzrunning.Click
        Dim ptzs As VideoCaptureForm.PtzSettings

        Me.Cursor = Cursors.WaitCursor
        If currentcamnr > -1 AndAlso configured(currentcamnr).device > "" Then
            ptzs = fvcx(configured(currentcamnr).fvcxnr).ptz_property
            ptzs.active = Not ptzs.active
            fvcx(configured(currentcamnr).fvcxnr).ptz_property = ptzs
            fvcx(configured(currentcamnr).fvcxnr).Reconfigured = True
        End If
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Toggles the selected camera's Video Server flag through vserver_property and Reconfigured,
    ''' in the same way as the camera and PTZ labels.
    ''' </summary>
    Private Sub LabelVserverRunning_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelVserverRunning.Click
        Dim vsrs As VideoCaptureForm.vserverstruc

        Me.Cursor = Cursors.WaitCursor
        If currentcamnr > -1 AndAlso configured(currentcamnr).device > "" Then
            If fvcx(configured(currentcamnr).fvcxnr).videosave_property.active Then
                MsgBox("You can't start the Video Server while Video Save is active", MsgBoxStyle.Information, "Video Server can't start")
            End If
            vsrs = fvcx(configured(currentcamnr).fvcxnr).vserver_property
            vsrs.active = Not vsrs.active
            fvcx(configured(currentcamnr).fvcxnr).vserver_property = vsrs
            fvcx(configured(currentcamnr).fvcxnr).Reconfigured = True
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub PictureBoxPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PictureBoxPreview.Click
        ' display videoform popup
        Try
            ' Exceptions from the popup, for example when no list row is selected, are logged
            ' here.
            liveview_popup()
        Catch ex As Exception
            If debugactive Then logger.write("Error in PictureBoxPreview_Click: " & ex.Message)
        End Try
    End Sub

    Private Sub ListViewDevices_Doubleclick(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewDevices.DoubleClick
        liveview_popup()
    End Sub

    ''' <summary>
    ''' Shows the selected camera's capture form as a live view window next to the main form, or
    ''' hides it if it is already visible. It needs a selected row, a frame rate of at least 1, no
    ''' open config form and an active camera.
    ''' </summary>
    Public Sub liveview_popup()
        Dim k As Int32
        Dim deviceindex As Int32
        Dim device As String
        Dim e1 As Int32
        Dim s1 As Int32
        Dim devicename As String

        With ListViewDevices.SelectedIndices
            'get the name of the selected camera in listview 
            devicename = ListViewDevices.SelectedItems(0).ToString
            'take the text between the braces
            s1 = devicename.IndexOf("{") + 1
            ' ListViewItem.ToString gives text like "ListViewItem: {Cam 1}", so s1 is just past
            ' the opening brace and e1 at the closing one, leaving "Cam 1"; without braces e1 is
            ' -1 and the text is kept as it is.
            e1 = devicename.IndexOf("}")
            If e1 > s1 Then
                devicename = devicename.Substring(s1, e1 - s1)
            End If
            ' The list row index is first used directly as an index into configured.
            deviceindex = .Item(0)

        End With

        'get name for the VideoForm Text
        device = configured(deviceindex).device
        ' The slot is then found again by device name across entries 0 to 10, taking the first
        ' match; with no match the method ends.
        deviceindex = -1
        For k = 0 To 10
            If configured(k).device = device Then
                deviceindex = k
                Exit For
            End If
        Next
        If deviceindex < 0 Then Exit Sub
        'display live image only if fps rate >= 1
        If Val(fvcx(configured(deviceindex).fvcxnr).cam_property.framerates) < 1 Then
            ' Val reads the leading number of framerates, so "0.5" blocks the live view while "15"
            ' lets it through.
            MsgBox("Live View only available for framerates >= 1", MsgBoxStyle.Information, fvcx(configured(deviceindex).fvcxnr).camName & " Live View")
            Exit Sub
        End If
        If configured(deviceindex).configuring Then
            WarningServerLog = fvcx(configured(deviceindex).fvcxnr).camName & " Live View not available while Config Form is open"
            Exit Sub
        End If
        Try
            ' An already visible form is hidden, so repeating the action toggles the live view.
            If fvcx(configured(deviceindex).fvcxnr).Visible Then
                fvcx(configured(deviceindex).fvcxnr).Visible = False
                Exit Sub
            End If
            If fvcx(configured(deviceindex).fvcxnr).cam_property.active Then
                'change location to avoid programmatic resize 
                fvcx(configured(deviceindex).fvcxnr).Top = Me.Top
                ' Places the window at the main form's right edge, aligned with its top.
                fvcx(configured(deviceindex).fvcxnr).Left = Me.Left + Me.Width

                'set size to videosize
                fvcx(configured(deviceindex).fvcxnr).Width = fvcx(configured(deviceindex).fvcxnr).vcx.VideoWidth
                ' The window gets the video's width and its height plus 16 pixels, and vcx is then
                ' docked to fill it.
                fvcx(configured(deviceindex).fvcxnr).Height = fvcx(configured(deviceindex).fvcxnr).vcx.VideoHeight + 16

                fvcx(configured(deviceindex).fvcxnr).FormBorderStyle = Windows.Forms.FormBorderStyle.SizableToolWindow
                fvcx(configured(deviceindex).fvcxnr).vcx.Dock = Windows.Forms.DockStyle.Fill
                ' A WinForms control has one parent, so adding vcx here moves it into this form if
                ' another parent held it.
                fvcx(configured(deviceindex).fvcxnr).Controls.Add(fvcx(configured(deviceindex).fvcxnr).vcx)
                'set the name
                fvcx(configured(deviceindex).fvcxnr).Text = devicename

                fvcx(configured(deviceindex).fvcxnr).Show()
            End If

        Catch ex As Exception
            If debugactive Then logger.write("ListViewDevices_Doubleclick error: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Maps the selected list row to currentcamnr and enables the status group and the remove
    ''' button for it.
    ''' </summary>
    Private Sub ListViewDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListViewDevices.SelectedIndexChanged
        Dim i As Int32
        Dim device As String
        Dim deviceindex As Int32

        With ListViewDevices.SelectedIndices
            Try
                ' The event also fires when the selection is cleared; Item(0) then throws, the
                ' Catch logs it, and currentcamnr keeps its previous value.
                deviceindex = .Item(0)
                device = configured(deviceindex).device
                currentcamnr = -1
                ' Takes the first entry from 0 to 10 with the same device name, and manage_display
                ' then refreshes the status controls for it.
                For i = 0 To 10
                    If configured(i).device = device Then
                        currentcamnr = i
                        Exit For
                    End If
                Next
                If currentcamnr > -1 Then
                    ButtonRemoveCam.Enabled = True
                    GroupBoxFvcxStatus.Enabled = True
                    manage_display()
                Else
                    GroupBoxFvcxStatus.Enabled = False
                    ButtonRemoveCam.Enabled = False
                End If
                ' Uses the row index; removal is blocked while that camera's config form is open,
                ' overriding the enable above.
                If configured(deviceindex).configuring Then
                    'disable removing of a cam if we are configuring
                    ButtonRemoveCam.Enabled = False
                Else
                    ButtonRemoveCam.Enabled = True
                End If
            Catch ex As Exception
                If debugactive Then logger.write("Error in ListViewDevices_SelectedChanged: " & ex.Message)
            End Try
        End With
        'always enable Fvcx selection
        If currentcamnr > -1 Then GroupBoxFvcxStatus.Enabled = True
    End Sub

    Private Sub textport_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles textport.TextChanged
        'set flag on port nr change
        If Not initdone Then Exit Sub
        ' Val reads leading digits, so "8081" and "8081x" pass while "abc" gives 0 and is
        ' rejected; myCint then converts the text, with 8080 as its second argument.
        If Val(textport.Text) > 0 Then
            config.Port = myCint(textport.Text, 8080)
            groupboxlogisphere_modified = True
            'everything changed by (indirectly) calling setserer
            settingschanged = True
        Else
            MsgBox("Port for web server must be > 0", MsgBoxStyle.Exclamation, "Web Server Port")
            ' Setting the text raises this handler again, now with defaultport.
            textport.Text = defaultport
        End If
    End Sub

    ''' <summary>
    ''' Same rules for the external port, which is stored in config.ExternalPort.
    ''' </summary>
    Private Sub textportexternal_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles textportexternal.TextChanged
        'set flag on port nr change
        If Not initdone Then Exit Sub
        If Val(textportexternal.Text) > 0 Then
            config.ExternalPort = myCint(textportexternal.Text, 8080)
            groupboxlogisphere_modified = True
            'everything changed by (indirectly) calling setserer
            settingschanged = True
        Else
            MsgBox("Port for web server must be > 0", MsgBoxStyle.Exclamation, "Web Server Port")
            textportexternal.Text = defaultport
        End If
    End Sub

    Private Sub TextBoxName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxName.TextChanged
        'set flag on servername change
        If Not initdone Then Exit Sub
        ' CheckBoxListed_CheckedChanged refuses listing while this name has fewer than 5
        ' characters.
        config.WebCamName = TextBoxName.Text
        settingschanged = True
    End Sub

    Private Sub TextBoxText_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxText.TextChanged
        'set flag on webcam text change
        If Not initdone Then Exit Sub
        settingschanged = True
        ' CheckBoxListed_CheckedChanged refuses listing while this description has fewer than 10
        ' characters.
        config.WebCamText = TextBoxText.Text
    End Sub

    ''' <summary>
    ''' Shared by four save buttons, and each of them writes the whole configuration through
    ''' write_config.
    ''' </summary>
    Private Sub SaveConfig_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveMain.Click, ButtonSaveProxy.Click, ButtonSaveCommandPage.Click, ButtonSaveServer.Click
        'save the configuration to file
        write_config()
    End Sub

    Private Sub ButtonSaveMessages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveMessages.Click
        Dim filesave As New SaveFileDialog
        filesave.Filter = "Text files|*.txt"
        filesave.Title = "Save messages to file"
        ' The dialog result is not checked; the log is written as plain text only when a file name
        ' was chosen.
        filesave.ShowDialog()
        If debugactive Then
            logger.write("save server messages: " & filesave.FileName)
        End If
        If filesave.FileName > "" Then
            ServerLog.SaveFile(filesave.FileName, RichTextBoxStreamType.PlainText)
        End If
    End Sub

    ''' <summary>
    ''' Stores the cam URL and marks the group as modified so the validation handler checks it.
    ''' </summary>
    Private Sub tbCURL_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbCURL.TextChanged
        If Not initdone Then Exit Sub
        groupboxlogisphere_modified = True
        config.WebCamPage = tbCURL.Text
        settingschanged = True
    End Sub

    ''' <summary>
    ''' Stores the picture URL and marks the group as modified so the validation handler checks it.
    ''' </summary>
    Private Sub tbPURL_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tbPURL.TextChanged
        If Not initdone Then Exit Sub
        groupboxlogisphere_modified = True
        config.WebCamPic = tbPURL.Text
        settingschanged = True
    End Sub
End Class
