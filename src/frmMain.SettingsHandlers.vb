' Event handlers for the main form's Server, Settings and Proxy tabs copy control values into the
' shared config object and raise the shared settingschanged flag. Many change handlers do nothing
' until initdone or started is True, so values loaded into the controls at startup are not counted
' as user edits. Commands and proxies live in the CurrentCommands and CurrentProxies arrays, whose
' slots match the list boxes by position. List index i shows slot i, and the number box holds i+1
' or "new". The select, save and delete handlers keep the arrays and lists in step, and several
' handlers use a boolean busy flag to ignore a call made while one is already running.
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Server tab"

    ''' <summary>
    ''' Runs when focus leaves the data directory box. While globals.abort is True, nothing is
    ''' checked, so the box can never hold focus then. An empty or malformed path makes the
    ''' DirectoryInfo constructor throw, and that lands in one of the catch blocks, each of which
    ''' cancels.
    ''' </summary>
    Private Sub TextBoxDir_Validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles TextBoxDir.Validating

        If globals.abort = False Then


            Dim tested As String = TextBoxDir.Text

            Try
                Dim di As System.IO.DirectoryInfo
                ' Setting e.Cancel keeps focus in the box until it holds an existing folder.
                di = New System.IO.DirectoryInfo(tested)
                ' A well-formed path with no folder behind it, such as D:\missing, does not throw.
                ' It reaches this branch instead.
                If di.Exists = False Then
                    MsgBox("Directory " + tested + " does not exist", MsgBoxStyle.Exclamation, "Data Directory")
                    e.Cancel = True
                End If

            Catch argex As ArgumentNullException
                e.Cancel = True
                MsgBox("Please provide a directory", MsgBoxStyle.Exclamation, "Data Directory")
            Catch dirnotfound As DirectoryNotFoundException
                e.Cancel = True
                MsgBox("Could not find directory " + TextBoxDir.Text, MsgBoxStyle.Exclamation, "Data Directory")
            Catch
                e.Cancel = True
                MsgBox(TextBoxDir.Text + " is not a valid directory", MsgBoxStyle.Exclamation, "Data Directory")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' TextChanged fires on every keystroke, so config.DataDir follows the box as it is typed,
    ''' before Validating has accepted the path.
    ''' </summary>
    Private Sub TextBoxDir_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxDir.TextChanged
        If initdone = False Then Exit Sub
        globals.settingschanged = True
        globals.config.DataDir = TextBoxDir.Text
    End Sub

    ''' <summary>
    ''' Same pattern as the data directory box: ignored until initdone, then copied on every
    ''' keystroke.
    ''' </summary>
    Private Sub TextBoxHost_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxHost.TextChanged
        If initdone = False Then Exit Sub
        globals.config.HostName = TextBoxHost.Text
        globals.settingschanged = True
    End Sub

    ''' <summary>
    ''' Rebuilds all three URLs from the host box and the external port box, and overwrites any
    ''' hand-edited values. For host H and port 8080, the base is http plus H:8080. The page and
    ''' picture URLs add /index.html and /current.jpg, and the server URL is the bare base.
    ''' </summary>
    Private Sub ButtonDefaults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonDefaults.Click
        Dim baseurl As String = "http://" + TextBoxHost.Text + ":" + textportexternal.Text
        config.WebCamPage = baseurl + "/index.html"
        tbCURL.Text = config.WebCamPage
        config.WebCamPic = baseurl + "/current.jpg"
        tbPURL.Text = config.WebCamPic
        config.LogiSphereURL = baseurl
        tbURL.Text = config.LogiSphereURL
        settingschanged = True
    End Sub

    ''' <summary>
    ''' A reply from utils.GetPage("ip") of five characters or fewer is dropped without any message.
    ''' Otherwise, each stored URL that contains the current host text has every occurrence of it
    ''' replaced by the new address, and URLs without it stay as they are. With an empty host box,
    ''' IndexOf returns 0 and String.Replace throws on the empty search string, so the catch message
    ''' is shown.
    ''' </summary>
    Private Sub ButtonAutohost_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonAutohost.Click
        Dim ip As String = utils.GetPage("ip")
        If ip.Length > 5 Then
            Try
                If config.WebCamPage.IndexOf(TextBoxHost.Text) > -1 Then
                    config.WebCamPage = config.WebCamPage.Replace(TextBoxHost.Text, ip)
                    tbCURL.Text = config.WebCamPage
                End If
                If config.WebCamPic.IndexOf(TextBoxHost.Text) > -1 Then
                    config.WebCamPic = config.WebCamPic.Replace(TextBoxHost.Text, ip)
                    tbPURL.Text = config.WebCamPic
                End If
                If config.LogiSphereURL.IndexOf(TextBoxHost.Text) > -1 Then
                    config.LogiSphereURL = config.LogiSphereURL.Replace(TextBoxHost.Text, ip)
                    tbURL.Text = config.LogiSphereURL
                End If
                ' The host box changes only after the replacements, because they search for the
                ' old host text.
                TextBoxHost.Text = ip
                settingschanged = True
            Catch
                MsgBox("Could not determine your public IP number", MsgBoxStyle.Critical, "Sphere Autohost")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' GetPath opens at the current directory. config.DataDir and the changed flag are set even
    ''' when nothing is selected, which simply stores the existing text again.
    ''' </summary>
    Private Sub ButtonDataDirBrowse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonDataDirBrowse.Click
        Dim selected As String = GetPath(TextBoxDir.Text, "Select the root folder for the web server")
        If selected <> "" Then TextBoxDir.Text = selected
        config.DataDir = TextBoxDir.Text
        settingschanged = True
    End Sub

    ''' <summary>
    ''' "new" in the number box tells ButtonSaveCommand_Click to append instead of overwrite. The
    ''' edit fields keep whatever they held before.
    ''' </summary>
    Private Sub ButtonNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonNew.Click
        GroupCommandEdit.Enabled = True
        CommandNumber.Text = "new"
    End Sub

    ''' <summary>
    ''' Saves the edit fields into one CurrentCommands slot and keeps the list box item at the same
    ''' index in step.
    ''' </summary>
    Private Sub ButtonSaveCommand_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSaveCommand.Click
        Dim index As Integer = 0
        Dim ok As Boolean = True
        ' Name, address and command are required, and the parameter may be empty.
        If TextBoxCommandName.Text = "" Or TextBoxCommandAddress.Text = "" Or TextBoxCommand.Text = "" Then
            MsgBox("Enter Name, Address and Command before saving", MsgBoxStyle.Exclamation, "More information required")
            Exit Sub
        End If

        ' The loop is a duplicate-name check. Trim(Str(index + 1)) rebuilds the 1-based number
        ' shown in CommandNumber. A name may match its own slot when editing. With "new", no number
        ' matches, so any equal name counts as a duplicate.
        For index = LBound(CurrentCommands) To UBound(CurrentCommands)
            If TextBoxCommandName.Text = CurrentCommands(index).name And Trim(Str(index + 1)) <> CommandNumber.Text Then
                MsgBox("Command name  " + TextBoxCommandName.Text + " already defined", MsgBoxStyle.Exclamation, "Data Directory")
                ' Setting index to UBound ends the loop after this pass, so only the first clash
                ' produces a message.
                index = UBound(CurrentCommands)
                ok = False
            End If
        Next

        If ok = True Then
            Try
                If CommandNumber.Text <> "new" Then
                    ' Val reads the leading number, so "3" selects slot 2.
                    index = CInt(Val(CommandNumber.Text)) - 1
                Else
                    ' A new entry takes the next free position, which equals the current item
                    ' count. An empty placeholder item is added so the RemoveAt and Insert below
                    ' work the same way for new and existing entries. If the count already equals
                    ' the array length, the slot access below throws.
                    index = CommandList.Items.Count
                    CommandList.Items.Add("")
                End If
                CurrentCommands(index).name = TextBoxCommandName.Text
                CurrentCommands(index).address = TextBoxCommandAddress.Text
                CurrentCommands(index).command = TextBoxCommand.Text
                CurrentCommands(index).parameter = TextBoxParameter.Text

                ' If no display option is checked, the slot's previous show value is kept.
                If rbCommandReturn.Checked = True Then
                    CurrentCommands(index).show = "None"
                ElseIf rbCommandText.Checked = True Then
                    CurrentCommands(index).show = "Text"
                ElseIf rbCommandHtml.Checked = True Then
                    CurrentCommands(index).show = "Html"
                End If

                ' The item text is replaced by removing and reinserting it at the same index.
                ' Setting SelectedIndex raises CommandList_SelectedIndexChanged, which reloads the
                ' fields and sets the number box to index+1, so the next save edits this slot
                ' instead of appending another one.
                CommandList.Items.RemoveAt(index)
                CommandList.Items.Insert(index, CurrentCommands(index).name)
                CommandList.SelectedIndex = index
            Catch
                ' Every slot is in use: the placeholder goes again and the user is told.
                If CommandNumber.Text = "new" Then CommandList.Items.RemoveAt(index)
                MsgBox("No more than " & maxcommands & " commands can be saved", MsgBoxStyle.Exclamation, "Commands")
            End Try
        End If
        ' The flag is set even after a duplicate name or a full array; only the missing-field exit
        ' skips it.
        globals.settingschanged = True

    End Sub

    ''' <summary>
    ''' For Text or Html display, the output of command_results is shown in a message box. For no
    ''' display, the command and parameter, joined by one space, are started through Shell without
    ''' waiting. "Test passed" then only means that Shell did not throw.
    ''' </summary>
    Private Sub ButtonCommandTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCommandTest.Click
        Dim OK As Boolean = False

        Try
            If TextBoxCommand.Text = "" Then Exit Sub

            If rbCommandReturn.Checked = False Then
                MsgBox(command_results(TextBoxCommand.Text, TextBoxParameter.Text), MsgBoxStyle.Information, "Command Output")
                Exit Sub
            End If

            Try
                Shell(TextBoxCommand.Text + " " + TextBoxParameter.Text, AppWinStyle.NormalNoFocus)
                OK = True
            Catch ex As Exception
                MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Command Test")
            End Try
            If OK Then
                MsgBox("Test passed", MsgBoxStyle.Information, "Command Test")
            End If
        Catch ex As Exception
            MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Critical, "Command Test")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected slot into the edit fields. A cleared selection gives index -1, so
    ''' CurrentCommands(-1) throws and the catch disables the edit group. A show value matching none
    ''' of the three texts leaves the option buttons as they were.
    ''' </summary>
    Private Sub CommandList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommandList.SelectedIndexChanged
        Try
            Dim index As Integer = CommandList.SelectedIndex
            CommandNumber.Text = Trim(Str(index + 1))
            TextBoxCommandName.Text = CurrentCommands(index).name
            TextBoxCommandAddress.Text = CurrentCommands(index).address
            TextBoxCommand.Text = CurrentCommands(index).command
            TextBoxParameter.Text = CurrentCommands(index).parameter
            If CurrentCommands(index).show = "None" Then rbCommandReturn.Checked = True
            If CurrentCommands(index).show = "Text" Then rbCommandText.Checked = True
            If CurrentCommands(index).show = "Html" Then rbCommandHtml.Checked = True
            GroupCommandEdit.Enabled = True
        Catch
            GroupCommandEdit.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the selected command by shifting the later slots down, then removes the list item at
    ''' the same position.
    ''' </summary>
    Private Sub ButtonCommandDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCommandDelete.Click
        Dim index As Integer
        Dim actindex As Integer
        If CommandList.SelectedIndex < 0 Then Exit Sub
        If MsgBox("delete this command", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "Commands") <> MsgBoxResult.Ok Then Exit Sub

        Try
            actindex = CommandList.SelectedIndex
            ' Each later entry moves down one slot, and the slot it came from is blanked.
            ' The array length never changes.
            For index = actindex To UBound(CurrentCommands) - 1
                ' Each pass copies slot index+1 into slot index and blanks index+1. For slots A,
                ' B, C, deleting A gives B, C and an empty slot.
                Try
                    CurrentCommands(index).name = CurrentCommands(index + 1).name
                    CurrentCommands(index).address = CurrentCommands(index + 1).address
                    CurrentCommands(index).command = CurrentCommands(index + 1).command
                    CurrentCommands(index).parameter = CurrentCommands(index + 1).parameter
                    CurrentCommands(index).show = CurrentCommands(index + 1).show
                Catch ex As Exception
                    If globals.debugactive Then logger.write("delete command prepare exception " + ex.Message + " " + ex.StackTrace)
                End Try
                CurrentCommands(index + 1).name = ""
                CurrentCommands(index + 1).address = ""
                CurrentCommands(index + 1).command = ""
                CurrentCommands(index + 1).parameter = ""
                CurrentCommands(index + 1).show = ""
            Next
            CommandList.Items.RemoveAt(CommandList.SelectedIndex)
            globals.settingschanged = True
        Catch ex As Exception
            If globals.debugactive Then logger.write("delete command exception " + ex.Message + " " + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Process.Start with a URL hands it to the shell, which opens it in the default handler. The
    ''' three test buttons differ only in which stored URL they open.
    ''' </summary>
    Private Sub ButtonTestServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTestServer.Click
        Try
            System.Diagnostics.Process.Start(config.LogiSphereURL)
        Catch ex As Exception
            MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Server Test")
        End Try
    End Sub

    Private Sub ButtonTestPicture_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTestPicture.Click
        Try
            System.Diagnostics.Process.Start(config.WebCamPic)
        Catch ex As Exception
            MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Picture Test")
        End Try
    End Sub

    Private Sub ButtonTestCam_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTestCam.Click
        Try
            System.Diagnostics.Process.Start(config.WebCamPage)
        Catch ex As Exception
            MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Cam Test")
        End Try
    End Sub

    ''' <summary>
    ''' The test buttons are enabled before the initdone check, so they follow the box even while
    ''' settings are loaded at startup.
    ''' </summary>
    Private Sub CheckBoxServer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxServer.CheckedChanged
        ButtonTestServer.Enabled = CheckBoxServer.Checked
        ButtonTestCam.Enabled = CheckBoxServer.Checked
        ButtonTestPicture.Enabled = CheckBoxServer.Checked
        If initdone = False Then Exit Sub

        ' _isServerBoxChanging acts as a busy flag here. Setting CheckBoxServer.Checked below raises
        ' this handler again, and the flag makes that nested call do nothing.
        If _isServerBoxChanging = False Then
            _isServerBoxChanging = True
            Me.Cursor = Cursors.WaitCursor
            ' The change goes through a local copy that is assigned back to config_property, so
            ' the property receives it as one assignment.
            Dim cfg As configstruc = config_property
            cfg.UseServer = CheckBoxServer.Checked
            config_property = cfg
            If debugactive Then logger.write("checkboxserver changed" + CheckBoxServer.Checked.ToString)
            ' Both boxes are reloaded from config_property, so they show what it reports after the
            ' assignment instead of what was clicked.
            CheckBoxListed.Checked = config_property.Listed
            CheckBoxServer.Checked = config_property.UseServer
            settingschanged = True
            Me.Cursor = Cursors.Default
            _isServerBoxChanging = False
        End If

    End Sub


#End Region

#Region "Settings tab"
    ''' <summary>
    ''' The flag is set and cleared within this one call. Each click creates a new frmSecurity, and
    ''' the securityform reference then points to the new one.
    ''' </summary>
    Private Sub ButtonSecurity_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonSecurity.Click
        If _isSecurityOpening = False Then
            _isSecurityOpening = True
            securityform = New frmSecurity
            securityform.Show()
            securityform.BringToFront()
            _isSecurityOpening = False
        End If

    End Sub

    ''' <summary>
    ''' This uses started rather than initdone as its guard, so changes before startup finishes are
    ''' not stored.
    ''' </summary>
    Private Sub CheckBoxLogfile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxLogfile.CheckedChanged
        If started = True Then

            settingschanged = True
            config.LogFileActive = CheckBoxLogfile.Checked
        End If

    End Sub

    ''' <summary>
    ''' This has no guard and does not set settingschanged. It runs runonstartup even when the box
    ''' is set during loading.
    ''' </summary>
    Private Sub CheckBoxRunOnStartUp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxRunOnStartUp.CheckedChanged
        config.AutoStart = CheckBoxRunOnStartUp.Checked
        runonstartup(CheckBoxRunOnStartUp.Checked)
    End Sub

    ''' <summary>
    ''' This only takes effect after started, and it does not raise the changed flag.
    ''' </summary>
    Private Sub CheckBoxTray_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxTray.CheckedChanged
        If started Then
            NotifyIcon1.Visible = CheckBoxTray.Checked
            config.MinimizeToTray = CheckBoxTray.Checked
        End If
    End Sub

    Private Sub CheckBoxAudio_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxAudio.CheckedChanged
        If started Then
            config.AudioFeedback = CheckBoxAudio.Checked
            settingschanged = True
        End If
    End Sub

    ''' <summary>
    ''' Checking creates a new frmChat each time. It is shown, and config.ChatEnabled is set, only
    ''' once initdone is True. During startup the form is created but stays hidden. The chat picture
    ''' box follows the check box in both cases.
    ''' </summary>
    Public Sub CheckBoxChat_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxChat.CheckedChanged
        settingschanged = True
        If CheckBoxChat.Checked Then
            chat = New frmChat
            If initdone Then
                chat.Show()
                chat.BringToFront()
                chat.shift()
                config.ChatEnabled = True
            End If
        Else
            If chat IsNot Nothing Then
                ' The chat form is closed only when its chatdisposed flag is False, and the reference is
                ' released either way.
                If chat.chatdisposed = False Then chat.Close()
            End If
            config.ChatEnabled = False
            chat = Nothing
        End If
        PictureBoxChat.Visible = CheckBoxChat.Checked
    End Sub

    ''' <summary>
    ''' This has no startup guard, so loading the box also marks the settings as changed.
    ''' </summary>
    Private Sub CheckBoxPublicScreen_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxPublicScreen.CheckedChanged
        settingschanged = True
        config.PublicScreen = CheckBoxPublicScreen.Checked
    End Sub

    Private Sub CheckBoxStartMinimized_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxStartMinimized.CheckedChanged
        If started Then
            config.StartMinimized = CheckBoxStartMinimized.Checked
            settingschanged = True

        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a folder and stores that folder plus defaultlogfile as the log file path.
    ''' </summary>
    Private Sub ButtonLogFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonLogFile.Click

        Dim curlogdir As String = TextBoxLogFile.Text
        ' The starting folder is the text before the last backslash, so C:\logs\access.log starts
        ' at C:\logs. A path with no backslash, or one only at position 0, starts at configdir().
        If curlogdir.LastIndexOf("\") > 0 Then
            curlogdir = curlogdir.Substring(0, curlogdir.LastIndexOf("\"))
        Else
            curlogdir = configdir()
        End If

        Dim tboxLogFolder As String = GetPath(curlogdir, "Select the folder for the web access log")
        ' An empty selection (the dialog was cancelled) keeps the configured log file.
        If tboxLogFolder = "" Then Exit Sub
        ' A folder that already ends in a backslash, such as C:\, gets access.log appended
        ' directly.
        If tboxLogFolder.LastIndexOf("\") = tboxLogFolder.Length - 1 Then
            tboxLogFolder = tboxLogFolder + defaultlogfile
        Else
            tboxLogFolder = tboxLogFolder + "\" + defaultlogfile
        End If
        ' Only the box and config.LogFile are updated here; the changed flag is not set.
        TextBoxLogFile.Text = tboxLogFolder
        config.LogFile = tboxLogFolder


    End Sub

    ''' <summary>
    ''' A visible license window is just brought forward. Otherwise Show is tried on the existing
    ''' reference, and if that throws, a new license form is made. The window is placed 40 pixels
    ''' left of the cursor with its bottom edge 40 pixels below it. With the cursor at 500,400 and a
    ''' height of 300, Left is 460 and Top is 140.
    ''' </summary>
    Private Sub ButtonLicense_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonLicense.Click
        Dim p As Point = Cursor.Position
        Try
            If _licenseInfo.Visible = True Then
                _licenseInfo.Activate()
                _licenseInfo.BringToFront()
                Exit Sub
            End If
            _licenseInfo.Show()
            _licenseInfo.Left = p.X - 40
            _licenseInfo.Top = p.Y - _licenseInfo.Height + 40
        Catch ex As Exception
            Try
                _licenseInfo = New license
                _licenseInfo.Show()
                _licenseInfo.Left = p.X - 40
                _licenseInfo.Top = p.Y - _licenseInfo.Height + 40
                _licenseInfo.BringToFront()
            Catch ex2 As Exception
                If debugactive Then logger.write("ButtonLicense_Click error " + ex2.Message)
            End Try

        End Try
    End Sub

    ''' <summary>
    ''' The country lookup control is shown or hidden together with the setting.
    ''' </summary>
    Private Sub CheckBoxOrigin_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxOrigin.CheckedChanged
        config.ShowOrigin = CheckBoxOrigin.Checked
        CountryLookupControl1.Visible = config.ShowOrigin
        settingschanged = True
    End Sub

    ''' <summary>
    ''' configured(currentcamnr).fvcxnr is the index used in both the fvcx and videoform arrays for
    ''' the current camera. The fvcx control is hidden and configuring is set before the camera form
    ''' opens. configuring goes back to False only when creating the new form throws.
    ''' </summary>
    Private Sub ButtonDevice_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonDevice.Click
        Dim reopen As Boolean = False
        ' _isDeviceFormOpening serves as a busy flag, so a second click while the device form is being set
        ' up does nothing.
        If _isDeviceFormOpening = False Then
            _isDeviceFormOpening = True
            Try
                Me.Cursor = Cursors.WaitCursor
                If fvcx(configured(currentcamnr).fvcxnr).Visible Then fvcx(configured(currentcamnr).fvcxnr).Visible = False
                configured(currentcamnr).configuring = True
                ' An existing camera form is reused by making it visible. If that throws, or there
                ' is no form, reopen builds a new one.
                If videoform(configured(currentcamnr).fvcxnr) IsNot Nothing Then
                    Try
                        videoform(configured(currentcamnr).fvcxnr).Visible = True
                        videoform(configured(currentcamnr).fvcxnr).BringToFront()

                    Catch ex As Exception
                        reopen = True
                    End Try
                Else
                    reopen = True
                End If

                If reopen Then
                    Try
                        videoform(configured(currentcamnr).fvcxnr) = New frmCamForm(configured(currentcamnr).device, configured(currentcamnr).fvcxnr)
                        ' A CamIndex of -1 means the device could not be attached, so the form is
                        ' not shown.
                        If videoform(configured(currentcamnr).fvcxnr).CamIndex > -1 Then
                            videoform(configured(currentcamnr).fvcxnr).Show()

                            Dim workingarea As Rectangle = Screen.PrimaryScreen.WorkingArea
                            ' The camera form goes to the right of the main window if it fits
                            ' within the primary screen's working area. Otherwise it goes to the
                            ' left if there is room, and if neither fits it keeps its own position.
                            If (Me.Left + Me.Width) + videoform(configured(currentcamnr).fvcxnr).Width < workingarea.Width Then
                                'plenty of room to right
                                videoform(configured(currentcamnr).fvcxnr).Top = Me.Top
                                ' For example, with the main window at Left 100 and Width 600, a
                                ' 400-wide camera form and a working width of 1280, 700+400=1100
                                ' fits, so the camera form goes at Left 700.
                                videoform(configured(currentcamnr).fvcxnr).Left = Me.Left + Me.Width
                            Else
                                If Me.Left > videoform(configured(currentcamnr).fvcxnr).Width Then
                                    'room to left
                                    videoform(configured(currentcamnr).fvcxnr).Top = Me.Top
                                    videoform(configured(currentcamnr).fvcxnr).Left = Me.Left - videoform(configured(currentcamnr).fvcxnr).Width
                                End If
                            End If
                            videoform(configured(currentcamnr).fvcxnr).BringToFront()
                        Else
                            MsgBox("failed to attach video device", MsgBoxStyle.Critical, "Config Error")
                        End If
                    Catch ex As Exception
                        If debugactive Then logger.write("error in buttondevice_click: " + ex.Message + vbCrLf + ex.StackTrace)
                        configured(currentcamnr).configuring = False
                    End Try
                End If

                ' The cursor is restored on both paths, and the busy flag is cleared after the
                ' outer Try, so neither stays set after an exception.
                Me.Cursor = Cursors.Default
            Catch ex As Exception
                If debugactive Then logger.write("ButtonDevice_Click error " + ex.Message)
                Me.Cursor = Cursors.Default
            End Try
            _isDeviceFormOpening = False
        End If

    End Sub

    ''' <summary>
    ''' Shows Projectinfo, a fixed release line and the capture library version. line2 stays empty
    ''' if reading vcxversion throws.
    ''' </summary>
    Private Sub Labellicense_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Labellicense.Click
        Dim line2 As String = ""
        Try
            line2 = "VideoCapX " + vcxversion
        Catch ex2 As Exception

        End Try

        MsgBox(Projectinfo + vbCrLf + "Release: 2007-01-18" + vbCrLf + line2, MsgBoxStyle.Information, "Version Information")


    End Sub

    ''' <summary>
    ''' The help keyword is the selected tab's caption in lower case plus ".html", so a tab named
    ''' Settings gives settings.html, opened as a topic.
    ''' </summary>
    Private Sub TabControl_HelpRequested(ByVal sender As Object, ByVal hlpevent As System.Windows.Forms.HelpEventArgs) Handles TabControl.HelpRequested
        Dim helptext As String
        helptext = Me.TabControl.SelectedTab.Text.ToLower & ".html"
        Me.HelpProvider1.SetHelpKeyword(TabControl, helptext)
        Me.HelpProvider1.SetHelpNavigator(TabControl, HelpNavigator.Topic)
    End Sub

#End Region

#Region "Globally Numcheck"
    ''' <summary>
    ''' Shared by both port boxes. Control keys such as Backspace, digits and the dot character
    ''' pass, and any other typed key beeps and is discarded. Text pasted in does not go through
    ''' KeyPress.
    ''' </summary>
    Private Sub NumCheck_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles textport.KeyPress, textportexternal.KeyPress
        If Char.IsControl(e.KeyChar) = False And Char.IsDigit(e.KeyChar) = False And e.KeyChar <> dot Then
            Beep()
            e.Handled = True
        End If
    End Sub

#End Region

#Region "Proxy Data"
    ''' <summary>
    ''' The Uri constructor throws for an empty, relative or malformed URL. Its message is shown and
    ''' focus stays in the box.
    ''' </summary>
    Private Sub TextBoxProxyURL_validating(ByVal sender As Object, ByVal e As CancelEventArgs) Handles TextBoxProxyURL.Validating
        Try
            Dim dummy As New Uri(TextBoxProxyURL.Text)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Proxy URL")
            e.Cancel = True
        End Try


    End Sub

    ''' <summary>
    ''' Works like the command list. Index -1 throws on the array access, which disables the proxy
    ''' edit group.
    ''' </summary>
    Private Sub ListBoxProxies_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListBoxProxies.SelectedIndexChanged
        Try
            Dim index As Integer = ListBoxProxies.SelectedIndex
            ProxyNumber.Text = Trim(Str(index + 1))
            TextBoxProxyName.Text = CurrentProxies(index).name
            TextBoxProxyAddress.Text = CurrentProxies(index).address
            TextBoxProxyURL.Text = CurrentProxies(index).URL
            GroupBoxProxyEdit.Enabled = True
        Catch
            GroupBoxProxyEdit.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' "new" makes ButtonProxySave_Click append instead of overwrite.
    ''' </summary>
    Private Sub ButtonProxyNew_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonProxyNew.Click
        GroupBoxProxyEdit.Enabled = True
        ProxyNumber.Text = "new"
    End Sub

    Private Sub ButtonProxyDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonProxyDelete.Click
        Dim index As Integer
        Dim actindex As Integer
        If ListBoxProxies.SelectedIndex < 0 Then Exit Sub
        If MsgBox("delete this proxy", MsgBoxStyle.OkCancel + MsgBoxStyle.Information, "Proxies") <> MsgBoxResult.Ok Then Exit Sub

        Try
            actindex = ListBoxProxies.SelectedIndex
            ' Same shift as the command delete: each later proxy moves down one slot, and the slot
            ' it left is blanked.
            For index = actindex To UBound(CurrentProxies) - 1
                Try
                    CurrentProxies(index).name = CurrentProxies(index + 1).name
                    CurrentProxies(index).address = CurrentProxies(index + 1).address
                    CurrentProxies(index).URL = CurrentProxies(index + 1).URL
                Catch ex As Exception
                    If globals.debugactive Then logger.write("delete command prepare exception " + ex.Message + " " + ex.StackTrace)
                End Try
                CurrentProxies(index + 1).name = ""
                CurrentProxies(index + 1).address = ""
                CurrentProxies(index + 1).URL = ""

            Next
            ListBoxProxies.Items.RemoveAt(ListBoxProxies.SelectedIndex)
            globals.settingschanged = True
        Catch ex As Exception
            If globals.debugactive Then logger.write("delete proxy exception " + ex.Message + " " + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the command save: required fields, a check for a duplicate name except in the slot
    ''' being edited, then writing to the numbered slot or appending after a placeholder item.
    ''' </summary>
    Private Sub ButtonProxySave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonProxySave.Click
        Dim index As Integer = 0
        Dim ok As Boolean = True
        If TextBoxProxyName.Text = "" Or TextBoxProxyAddress.Text = "" Or TextBoxProxyURL.Text = "" Then
            MsgBox("Enter Name, Address and URL before saving", MsgBoxStyle.Exclamation, "More information required")
            Exit Sub
        End If

        For index = LBound(CurrentProxies) To UBound(CurrentProxies)
            If TextBoxProxyName.Text = CurrentProxies(index).name And Trim(Str(index + 1)) <> ProxyNumber.Text Then
                MsgBox("Proxy name  " + TextBoxProxyName.Text + " already defined", MsgBoxStyle.Exclamation, "Data Directory")
                ' This ends the loop, so only the first clash is reported.
                index = UBound(CurrentProxies)
                ok = False
            End If
        Next

        If ok = True Then
            Try
                If ProxyNumber.Text <> "new" Then
                    index = CInt(Val(ProxyNumber.Text)) - 1
                Else
                    index = ListBoxProxies.Items.Count
                    ListBoxProxies.Items.Add("")
                End If
                CurrentProxies(index).name = TextBoxProxyName.Text
                CurrentProxies(index).address = TextBoxProxyAddress.Text
                CurrentProxies(index).URL = TextBoxProxyURL.Text

                ' Reselecting the item runs ListBoxProxies_SelectedIndexChanged, which turns "new"
                ' into the slot number.
                ListBoxProxies.Items.RemoveAt(index)
                ListBoxProxies.Items.Insert(index, CurrentProxies(index).name)
                ListBoxProxies.SelectedIndex = index
            Catch
                ' Every slot is in use: the placeholder goes again and the user is told.
                If ProxyNumber.Text = "new" Then ListBoxProxies.Items.RemoveAt(index)
                MsgBox("No more than " & maxproxies & " proxies can be saved", MsgBoxStyle.Exclamation, "Proxies")
            End Try
        End If
        ' Set even when a duplicate name or a full array prevented the save.
        globals.settingschanged = True
    End Sub


    ''' <summary>
    ''' Opens whatever is in the URL box, not a saved proxy entry, so unsaved edits can be tested.
    ''' </summary>
    Private Sub ButtonProxyTest_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonProxyTest.Click
        Try
            System.Diagnostics.Process.Start(TextBoxProxyURL.Text)
        Catch ex As Exception
            MsgBox("Test failed" + vbCrLf + ex.Message, MsgBoxStyle.Exclamation, "Proxy Test")
        End Try

    End Sub

#End Region
End Class
