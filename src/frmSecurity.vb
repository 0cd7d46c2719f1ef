''' <summary>
''' Edits the web server's protection switch and passwords. OK stores them in config (saved with
''' the configuration); Cancel leaves config as it was.
''' </summary>
Public Class frmSecurity
    Inherits System.Windows.Forms.Form

    Friend WithEvents CheckBoxProtected As New CheckBox
    ''' <summary>
    ''' ReadOnly only fixes which TextBox each field refers to; the boxes themselves stay editable.
    ''' </summary>
    Friend ReadOnly TextBoxServerPassword As New TextBox
    Friend ReadOnly TextBoxCameraPassword As New TextBox
    Friend ReadOnly TextBoxScreenPassword As New TextBox
    Friend ReadOnly TextBoxReplayPassword As New TextBox
    Friend ReadOnly TextBoxPTZPassword As New TextBox
    Friend ReadOnly TextBoxAdminPassword As New TextBox
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button

    Public Sub New()
        Text = "Passwords"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        BackColor = SystemColors.Window
        ClientSize = New Size(330, 250)

        CheckBoxProtected.Text = "&Protected (web pages need a password)"
        CheckBoxProtected.SetBounds(10, 8, 310, 22)
        Controls.Add(CheckBoxProtected)
        AddPasswordRow("&Server", TextBoxServerPassword, 36)
        AddPasswordRow("&Camera", TextBoxCameraPassword, 64)
        AddPasswordRow("Sc&reen", TextBoxScreenPassword, 92)
        AddPasswordRow("R&eplay", TextBoxReplayPassword, 120)
        AddPasswordRow("P&TZ", TextBoxPTZPassword, 148)
        AddPasswordRow("A&dmin", TextBoxAdminPassword, 176)
        ' Starts one 28 px step after the last password row at 176; the buttons land at 212 within
        ' the 250 px client height.
        Dim y As Integer = 204
        ButtonOK.Text = "OK"
        ButtonOK.SetBounds(160, y + 8, 75, 25)
        ButtonCancel.Text = "Cancel"
        ButtonCancel.SetBounds(245, y + 8, 75, 25)
        Controls.Add(ButtonOK)
        Controls.Add(ButtonCancel)
        ' Enter triggers OK and Esc triggers Cancel.
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel

        ' Loading every current value means that pressing OK without editing writes the same
        ' values back.
        CheckBoxProtected.Checked = config.ServerProtected
        TextBoxServerPassword.Text = config.ServerPassword
        TextBoxCameraPassword.Text = config.CameraPassword
        TextBoxScreenPassword.Text = config.ScreenPassword
        TextBoxReplayPassword.Text = config.ReplayPassword
        TextBoxPTZPassword.Text = config.PTZPassword
        TextBoxAdminPassword.Text = config.AdminPassword
    End Sub

    ''' <summary>
    ''' Masks the input with '*'. The 90 px label ends at x 100, and the box runs from 105 to 320,
    ''' leaving a 10 px margin.
    ''' </summary>
    Private Sub AddPasswordRow(ByVal text As String, ByVal box As TextBox, ByVal y As Integer)
        Dim l As New Label
        l.Text = text
        l.SetBounds(10, y + 3, 90, 20)
        Controls.Add(l)
        box.PasswordChar = "*"c
        box.SetBounds(105, y, 215, 20)
        Controls.Add(box)
    End Sub

    ''' <summary>
    ''' All seven values are overwritten whether edited or not. settingschanged is the same flag the
    ''' main form clears at the end of startup.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        config.ServerProtected = CheckBoxProtected.Checked
        config.ServerPassword = TextBoxServerPassword.Text
        config.CameraPassword = TextBoxCameraPassword.Text
        config.ScreenPassword = TextBoxScreenPassword.Text
        config.ReplayPassword = TextBoxReplayPassword.Text
        config.PTZPassword = TextBoxPTZPassword.Text
        config.AdminPassword = TextBoxAdminPassword.Text
        settingschanged = True
        Close()
    End Sub

    ''' <summary>
    ''' Leaves both config and settingschanged untouched.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        Close()
    End Sub
End Class
