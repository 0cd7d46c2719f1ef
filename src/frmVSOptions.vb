' Lets the user edit the video server settings of one capture entry, fvcx(fvcxnr): port, client
' limit, WMT version and profile, audio device and channel, server mode, and broadcast URL and
' login. init fills the controls from the stored vserver_property and sets initdone only at the
' end, so the change handlers ignore the selections it makes. After that, each handler reads
' vserver_property, changes one field, sets videocheckconditions and writes the whole value back
' to fvcx(fvcxnr). Some handlers also set settingschanged or push the value straight to vcx.
' init_audio builds the device list and init_audioC builds the channel list for the current
' device.
Option Strict Off
Option Explicit On
Public Class frmVSOptions
	Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' initdone stays False until init finishes; every handler that must not store values during
    ''' setup checks it first.
    ''' </summary>
    Private cancel As Boolean = False, initdone As Boolean = False
    Private cam As VideoCaptureForm.camstruc
    ''' <summary>
    ''' Index into the shared fvcx array; every read and write of settings in this form goes through
    ''' this entry.
    ''' </summary>
    Private fvcxnr As Integer
    ''' <summary>
    ''' Set by the cancel handler, which hides the form rather than closing it.
    ''' </summary>
    Public isClosed As Boolean = False

	Public Sub New(ByVal fvcxnrin As Integer)
		MyBase.New()

		InitializeComponent()
		' fvcxnr has to be set before anything reads fvcx, so these steps follow
		' InitializeComponent in this order.
		fvcxnr = fvcxnrin
		cam = fvcx(fvcxnr).cam_property
		Me.Text = Me.Text + " " + cam.name
        Me.init()

	End Sub

    ''' <summary>
    ''' Order matters here: the profile list is filled before the stored profile name is looked up,
    ''' and init_audio runs before the stored audio device is selected. Without that, the selections
    ''' would find empty lists.
    ''' </summary>
    Public Sub init()
        Dim i As Integer
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property

        Me.TextBoxVserverPort.Text = vserver_property.vport
        Me.TextBoxMaxClients.Text = vserver_property.vclients

        Me.ComboBoxVprofile.Items.Clear()
        ' The WMT version goes to vcx before the profiles are listed, so GetProfileCount and
        ' GetProfileName work with the stored version.
        fvcx(fvcxnr).vcx.WMTVersion = vserver_property.vwmtversion
        ' A stored version not in the list gives -1, which leaves nothing selected.
        Me.ComboBoxWMT.SelectedIndex = Me.ComboBoxWMT.FindString(Trim(Str(vserver_property.vwmtversion)))

        Try
            For i = 0 To fvcx(fvcxnr).vcx.GetProfileCount - 1
                Me.ComboBoxVprofile.Items.Add(fvcx(fvcxnr).vcx.GetProfileName(i))
            Next i
        Catch
            If debugactive Then logger.write("wmvcore.dll not found - install Media Player")
        End Try

        init_audio()

        ' Profile and audio selections are restored only when a profile name has been stored.
        If vserver_property.vprofile > "" Then
            Try
                ' FindString matches by prefix, so the first profile whose name starts with the
                ' stored text is chosen; with no match, -1 is stored and nothing is selected.
                vserver_property.currentvsprofile = Me.ComboBoxVprofile.FindString(vserver_property.vprofile)
                Me.ComboBoxVprofile.SelectedIndex = vserver_property.currentvsprofile
                vserver_property.videocheckconditions = True
                fvcx(fvcxnr).vserver_property = vserver_property
            Catch ex As Exception
                If debugactive Then logger.write("Problems activating selected video profile " + ex.Message)
            End Try
            Try
                ' Item 0 of ComboBoxAudio is "(no audio)", so device n sits at n+1. For example, a
                ' stored vaudiodevice of -1 selects item 0. An index outside the list raises an
                ' exception, which is caught and logged.
                Me.ComboBoxAudio.SelectedIndex = vserver_property.vaudiodevice + 1
                Me.ComboBoxAudioC.SelectedIndex = vserver_property.vaudiochannel
            Catch ex As Exception
                If debugactive Then logger.write("Problems activating selected audio device" + ex.Message)
            End Try

        End If
        ' vsbroadcast wins over vsondemand when both are set. Setting the index here runs the mode
        ' handler, which at this stage only enables or disables controls.
        If vserver_property.vsbroadcast Then
            Me.ComboBoxVSMode.SelectedIndex = 2
        ElseIf vserver_property.vsondemand Then
            Me.ComboBoxVSMode.SelectedIndex = 1
        Else
            Me.ComboBoxVSMode.SelectedIndex = 0
        End If

        initdone = True
    End Sub

    ''' <summary>
    ''' Always leaves "(no audio)" as item 0. When noaudio is set, no devices are listed and the
    ''' channel list is not built.
    ''' </summary>
    Public Sub init_audio()
        Dim audioDeviceIndex As Integer
        Dim iindex As Integer

        Me.ComboBoxAudio.Items.Clear()
        Activity = "check for audio devices"
        Me.ComboBoxAudio.Items.Add("(no audio)")
        If noaudio Then Exit Sub
        audioDeviceIndex = 0

        For iindex = 0 To fvcx(fvcxnr).vcx.GetAudioDeviceCount - 1
            Me.ComboBoxAudio.Items.Add(fvcx(fvcxnr).vcx.GetAudioDeviceName(iindex))
        Next
        Me.ComboBoxAudio.SelectedIndex = 0
        init_audioC(True)

    End Sub
    ''' <summary>
    ''' Lets init_audioC call itself again on the form's UI thread.
    ''' </summary>
    Delegate Sub init_audioCCallback(ByVal init As Boolean)

    ''' <summary>
    ''' Builds the channel list for vcx's current audio device. When init is True, or when no stored
    ''' channel could be selected, the resulting selection is written back as vaudiochannel.
    ''' </summary>
    Sub init_audioC(ByVal init As Boolean)
        Dim iindex As Integer
        If noaudio Then Exit Sub
        ' When called from another thread, the call is re-run through Invoke with the same
        ' argument, and this call does nothing more.
        If Me.ComboBoxAudioC.InvokeRequired Then

            Dim d As New init_audioCCallback(AddressOf init_audioC)
            Me.Invoke(d, New Object() {init})

        Else
            Try
                Me.ComboBoxAudioC.Items.Clear()

                ' Channels are listed only when vcx is connected and has a device. Otherwise the
                ' list stays empty, and with init True a SelectedIndex of -1 is stored.
                If fvcx(fvcxnr).vcx.Connected AndAlso fvcx(fvcxnr).vcx.AudioDeviceIndex > -1 Then
                    If debugactive Then logger.write("Audio Device is  " & fvcx(fvcxnr).vcx.GetAudioDeviceName(fvcx(fvcxnr).vcx.AudioDeviceIndex))
                    If debugactive AndAlso fvcx(fvcxnr).vcx.AudioDeviceIndex <> Me.ComboBoxAudio.SelectedIndex - 1 Then
                        logger.write("?? AudioDeviceIndex = " & Str(fvcx(fvcxnr).vcx.AudioDeviceIndex) & ", ComboBoxAudio = " & Str(Me.ComboBoxAudio.SelectedIndex - 1) & "??")
                        logger.write("?? fvcx(fvcxnr).vserver_property.vaudiodevice = " & Str(fvcx(fvcxnr).vserver_property.vaudiodevice) & " ??")
                    End If
                    For iindex = 0 To fvcx(fvcxnr).vcx.GetAudioInputCount - 1
                        Me.ComboBoxAudioC.Items.Add(fvcx(fvcxnr).vcx.GetAudioInputName(iindex))
                        If debugactive Then logger.write("found Audio Channel " & fvcx(fvcxnr).vcx.GetAudioInputName(iindex))
                    Next
                    ' If the stored channel index is out of range or -1, the first input whose
                    ' name begins with "Mi" is chosen instead. init is then forced True so that
                    ' this choice is stored.
                    If fvcx(fvcxnr).vserver.vaudiochannel > -1 Then
                        Try
                            Me.ComboBoxAudioC.SelectedIndex = fvcx(fvcxnr).vserver.vaudiochannel
                        Catch ex As Exception
                            Me.ComboBoxAudioC.SelectedIndex = Me.ComboBoxAudioC.FindString("Mi")
                            init = True
                        End Try
                    Else
                        Me.ComboBoxAudioC.SelectedIndex = Me.ComboBoxAudioC.FindString("Mi")
                        init = True
                    End If
                End If
                If init Then
                    Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
                    vserver_property.vaudiochannel = Me.ComboBoxAudioC.SelectedIndex
                    vserver_property.videocheckconditions = True
                    fvcx(fvcxnr).vserver_property = vserver_property
                End If
            Catch ex As Exception
                If debugactive Then logger.write("init_audioC Error: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub ComboBoxWMT_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxWMT.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Dim z As Integer
        ' The selected text is compared as an integer, so the profile list is reloaded only when
        ' the version really changes.
        If CInt(ComboBoxWMT.Text) <> fvcx(fvcxnr).vserver_property.vwmtversion Then
            Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
            vserver_property.vwmtversion = CInt(ComboBoxWMT.Text)
            fvcx(fvcxnr).vcx.WMTVersion = vserver_property.vwmtversion
            ComboBoxVprofile.Items.Clear()
            ComboBoxVprofile.Text = "select profile"
            ' The profile list is rebuilt for the new version, so the old index is reset to -1
            ' until the user picks again.
            vserver_property.currentvsprofile = -1
            vserver_property.videocheckconditions = True
            fvcx(fvcxnr).vserver_property = vserver_property
            Try
                For z = 0 To fvcx(fvcxnr).vcx.GetProfileCount - 1
                    ComboBoxVprofile.Items.Add(fvcx(fvcxnr).vcx.GetProfileName(z))
                Next z
            Catch
                If debugactive Then logger.write("wmvcore.dll not found - install Media Player")
            End Try
            ComboBoxVprofile.Focus()
        End If
    End Sub

    Private Sub ComboBoxAudioC_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxAudioC.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        ' An unchanged index is ignored. A new one is stored, marks the settings as changed and is
        ' applied to vcx.AudioInputIndex at once.
        If vserver_property.vaudiochannel <> ComboBoxAudioC.SelectedIndex Then
            vserver_property.vaudiochannel = ComboBoxAudioC.SelectedIndex
            fvcx(fvcxnr).settingschanged = True
            fvcx(fvcxnr).vcx.AudioInputIndex = vserver_property.vaudiochannel
            vserver_property.videocheckconditions = True
            fvcx(fvcxnr).vserver_property = vserver_property
        End If
    End Sub

    ''' <summary>
    ''' ComboBoxAudio indexes are one higher than device indexes. For example, SelectedIndex 2
    ''' stores device 1, and SelectedIndex 0 ("(no audio)") stores -1.
    ''' </summary>
    Private Sub ComboboxAudio_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles ComboBoxAudio.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Me.Cursor = Cursors.WaitCursor
        ComboBoxAudio.Refresh()
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        If vserver_property.vaudiodevice <> ComboBoxAudio.SelectedIndex - 1 Then
            vserver_property.vaudiodevice = ComboBoxAudio.SelectedIndex - 1
            vserver_property.videocheckconditions = True
            fvcx(fvcxnr).vserver_property = vserver_property
            ' Changing the device rebuilds the channel list but passes init False, so a stored
            ' channel that still fits is kept.
            init_audioC(False)
        End If
        ' Channel selection is enabled only when a real device is selected, not "(no audio)".
        If ComboBoxAudio.SelectedIndex > 0 Then
            ComboBoxAudioC.Enabled = True
        Else
            ComboBoxAudioC.Enabled = False
        End If
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub ComboBoxVprofile_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxVprofile.SelectedIndexChanged
        If Not initdone Then Exit Sub
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        ' Both the profile name and its index are stored. init uses the name to find the profile
        ' again later.
        vserver_property.vprofile = CStr(Me.ComboBoxVprofile.SelectedItem)
        vserver_property.currentvsprofile = ComboBoxVprofile.SelectedIndex
        vserver_property.videocheckconditions = True
        fvcx(fvcxnr).vserver_property = vserver_property
    End Sub

    ''' <summary>
    ''' Setting e.Cancel keeps focus in the box until the port is valid. The port is checked in this
    ''' order: it must be in range, must differ from config.Port, and must not be used by any other
    ''' non-empty fvcx entry.
    ''' </summary>
    Private Sub TextBoxVserverPort_validate(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxVserverPort.Validating
        If Not initdone Then Exit Sub
        Dim i As Integer
        ' myCint is given -1 here as its default, so text that yields a negative value is
        ' rejected. Val catches values above 65535. For example, "70000" fails the second test.
        If myCint(TextBoxVserverPort.Text, -1) < 0 Or Val(TextBoxVserverPort.Text) > 65535 Then
            MsgBox("please enter a number between 0 and 65535", MsgBoxStyle.Exclamation, "Video Server Port")
            e.Cancel = True
            Exit Sub
        End If
        If CInt(TextBoxVserverPort.Text) = config.Port Then
            MsgBox("Port " & TextBoxVserverPort.Text & " is used for the web server already", MsgBoxStyle.Exclamation, "Illegal Port Number")
            e.Cancel = True
            Exit Sub
        End If
        For i = fvcx.GetLowerBound(0) To fvcx.GetUpperBound(0)
            If fvcx(i) IsNot Nothing Then
                ' Only other cams are checked (i <> fvcxnr), so keeping this cam's own port
                ' passes.
                If fvcx(i).vserver_property.vport = TextBoxVserverPort.Text And i <> fvcxnr Then
                    MsgBox("Port " & TextBoxVserverPort.Text & " is used for cam " & fvcx(i).camName & " " & fvcx(i).cam_property.name & " already", MsgBoxStyle.Exclamation, "Illegal Port Number")
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        Next i
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        vserver_property.vport = TextBoxVserverPort.Text
        fvcx(fvcxnr).settingschanged = True
        vserver_property.videocheckconditions = True
        fvcx(fvcxnr).vserver_property = vserver_property
    End Sub
    Private Sub TextBoxMaxClients_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxMaxClients.Leave
        Dim clients As Integer
        If Not initdone Then Exit Sub
        ' Empty text is ignored and leaves the stored client count as it was. Any other text is
        ' stored exactly as typed.
        If TextBoxMaxClients.Text.Length > 0 Then
            Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
            clients = myCint(TextBoxMaxClients.Text, 2)
            vserver_property.vclients = TextBoxMaxClients.Text
            fvcx(fvcxnr).settingschanged = True
            vserver_property.videocheckconditions = True
            fvcx(fvcxnr).vserver_property = vserver_property
        End If
    End Sub
    Private Sub ButtonSave_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Hides the form rather than closing it and signals this through isClosed.
        cam = fvcx(fvcxnr).cam_property
        Me.Visible = False
        isClosed = True
    End Sub

	Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        cancel = True
        Me.Visible = False
        isClosed = True
	End Sub

    ''' <summary>
    ''' This handler has no initdone guard at the top. It runs during init to enable or disable
    ''' controls, but it stores values only once initdone is set.
    ''' </summary>
    Private Sub ComboBoxVSMode_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBoxVSMode.SelectedIndexChanged
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        If debugactive Then logger.write("Combobox Video Server Mode: " & ComboBoxVSMode.SelectedText)

        ' Matches on the exact item text. An item that fits none of the cases leaves both flags
        ' unchanged. Broadcast push turns off the port and client fields, since only the broadcast
        ' group applies in that mode.
        Select Case ComboBoxVSMode.SelectedItem
			Case "Always On"
				vserver_property.vsbroadcast = False
				vserver_property.vsondemand = False
				GroupBoxBroadCast.Enabled = False
                TextBoxVserverPort.Enabled = True
                TextBoxMaxClients.Enabled = True
            Case "On Demand"
                vserver_property.vsbroadcast = False
                vserver_property.vsondemand = True
                GroupBoxBroadCast.Enabled = False
                TextBoxVserverPort.Enabled = True
                TextBoxMaxClients.Enabled = True
            Case "BroadCast Push"
				vserver_property.vsbroadcast = True
                vserver_property.vsondemand = False
                GroupBoxBroadCast.Enabled = True
                TextBoxVserverPort.Enabled = False
                TextBoxMaxClients.Enabled = False
		End Select
        GroupBoxBroadCast.Refresh()
        If initdone Then
            vserver_property.videocheckconditions = True
            fvcx(fvcxnr).vserver_property = vserver_property
            fvcx(fvcxnr).settingschanged = True
        End If

    End Sub

    Private Sub TextBoxBroadCastUrl_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxBroadCastUrl.Validating
        If sender Is TextBoxBroadCastUrl Then
            If TextBoxBroadCastUrl.Text.ToLower.StartsWith("http://") = False Then
                MsgBox("BroadCast URL has to start with" & vbNewLine & "http://", MsgBoxStyle.Critical, "BroadCast URL")
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub TextBoxBroadCastUrl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxBroadCastUrl.TextChanged
        If Not initdone Then Exit Sub
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        ' Stored on every change to the text, before Validating has checked the prefix.
        vserver_property.vsbroadcasturl = TextBoxBroadCastUrl.Text
        vserver_property.videocheckconditions = True
        fvcx(fvcxnr).vserver_property = vserver_property
    End Sub

    Private Sub TextBoxUserName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxUserName.TextChanged
        If Not initdone Then Exit Sub
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        ' Stored on every keystroke once init is done, like the password below.
        vserver_property.vsusername = TextBoxUserName.Text
        vserver_property.videocheckconditions = True
        fvcx(fvcxnr).vserver_property = vserver_property
    End Sub

    Private Sub TextBoxPassWord_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxPassWord.TextChanged
        If Not initdone Then Exit Sub
        Dim vserver_property As VideoCaptureForm.vserverstruc = fvcx(fvcxnr).vserver_property
        vserver_property.vspassword = TextBoxPassWord.Text
        vserver_property.videocheckconditions = True
        fvcx(fvcxnr).vserver_property = vserver_property
    End Sub
End Class
