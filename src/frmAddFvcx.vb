''' <summary>
''' Adds a camera for one of the devices found that is not configured yet, or another web video or
''' pan/tilt-only camera: the camera gets the first free entry of configured and the first free
''' capture form slot of fvcx.
''' </summary>
Public Class frmAddFvcx
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Set only when the form closes, so code holding this form can check whether the dialog has
    ''' finished.
    ''' </summary>
    Public isClosed As Boolean = False

    Friend WithEvents ListBoxDevices As New ListBox
    Friend WithEvents ButtonAdd As New Button
    Friend WithEvents ButtonCancel As New Button

    Public Sub New()
        Text = "Add Camera"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        BackColor = SystemColors.Window
        ClientSize = New Size(300, 200)
        Dim l As New Label
        l.Text = "Devices found that are not in use:"
        l.SetBounds(10, 8, 280, 20)
        ListBoxDevices.SetBounds(10, 30, 280, 125)
        ButtonAdd.Text = "&Add"
        ButtonAdd.SetBounds(130, 165, 75, 25)
        ButtonAdd.Enabled = False
        ButtonCancel.Text = "Cancel"
        ButtonCancel.SetBounds(215, 165, 75, 25)
        Controls.AddRange(New Control() {l, ListBoxDevices, ButtonAdd, ButtonCancel})
        AcceptButton = ButtonAdd
        CancelButton = ButtonCancel

        ' Look again for capture devices; the list found at start stays if that fails.
        Try
            frmMain.init_capture_devices()
        Catch ex As Exception
            If debugactive Then logger.write("frmAddFvcx device search " & ex.Message)
        End Try
        For Each device As String In devicelist
            If device = WebVideoDeviceName OrElse device = PTZOnlyDeviceName Then
                ' Any number of these; each gets its own "-N" name as real devices have.
                ListBoxDevices.Items.Add(device)
            ElseIf device > "" AndAlso Not IsConfigured(device) Then
                ' Any non-empty name that no configured camera already uses is listed, so devices
                ' in use are left out.
                ListBoxDevices.Items.Add(device)
            End If
        Next
        ' Selecting the first entry raises SelectedIndexChanged, which enables Add; with an empty
        ' list Add stays disabled.
        If ListBoxDevices.Items.Count > 0 Then ListBoxDevices.SelectedIndex = 0
        ' The count includes the web video and pan/tilt-only entries.
        UpdateServerLog = Trim(Str(ListBoxDevices.Items.Count)) & " devices available"
    End Sub

    Private Sub ListBoxDevices_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ListBoxDevices.SelectedIndexChanged
        ButtonAdd.Enabled = ListBoxDevices.SelectedIndex > -1
    End Sub

    ''' <summary>
    ''' A double-click on an empty part of the list can arrive with no selection, which the guard
    ''' below ignores.
    ''' </summary>
    Private Sub ButtonAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonAdd.Click, ListBoxDevices.DoubleClick
        If ListBoxDevices.SelectedIndex < 0 Then Exit Sub
        Dim device As String = CStr(ListBoxDevices.SelectedItem)
        If device = WebVideoDeviceName OrElse device = PTZOnlyDeviceName Then
            ' Counts up from 1 to the first unused suffix. For example, if name-1 and name-2 are
            ' configured, the new camera becomes name-3.
            Dim n As Integer = 1
            While IsConfigured(device & "-" & Trim(Str(n)))
                n += 1
            End While
            device = device & "-" & Trim(Str(n))
        End If
        ' An entry whose device name is empty counts as free.
        Dim slot As Integer = -1
        For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            If Not configured(i).device > "" Then
                slot = i
                Exit For
            End If
        Next
        Dim nr As Integer = -1
        ' A capture form slot is free only when it holds no form and no configured camera points
        ' to it by fvcxnr.
        For j As Integer = 0 To fvcx.Length - 1
            Dim used As Boolean = fvcx(j) IsNot Nothing
            For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
                If configured(i).device > "" AndAlso configured(i).fvcxnr = j Then used = True
            Next
            If Not used Then
                nr = j
                Exit For
            End If
        Next
        ' If either search found nothing, the dialog stays open and nothing has been changed.
        If slot < 0 Or nr < 0 Then
            MsgBox("No more cameras can be added", MsgBoxStyle.Exclamation, "Add Camera")
            Exit Sub
        End If
        ' The entry is claimed before the form is built, so it stays set even if creating the form
        ' fails below.
        configured(slot).device = device
        configured(slot).fvcxnr = nr
        configured(slot).configuring = False
        Try
            fvcx(nr) = New VideoCaptureForm
            ' Reading Handle makes the form create its window before setDevice is called.
            Dim handle As IntPtr = fvcx(nr).Handle
            fvcx(nr).setDevice(device, nr, nr + 1)
            UpdateServerLog = "Camera " & device & " added"
        Catch ex As Exception
            WarningServerLog = "Camera " & device & " could not be added: " & ex.Message
        End Try
        ' These flags are set whether or not the form was created.
        rebuildListViewDevices = True
        settingschanged = True
        Close()
    End Sub

    ''' <summary>True when a configured camera has this device name.</summary>
    Private Function IsConfigured(ByVal device As String) As Boolean
        For i As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            If configured(i).device = device Then Return True
        Next
        Return False
    End Function

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        Close()
    End Sub

    Private Sub frmAddFvcx_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        isClosed = True
    End Sub
End Class
