''' <summary>
''' Edits the motion mail settings of a camera's Local Save or FTP target. OK stores them through
''' the target's property (which checks the mail server) and hides the form; Cancel only hides it.
''' </summary>
Public Class frmPicturemail
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Index into fvcx of the camera whose settings are edited; it is used on every read and on
    ''' every write-back.
    ''' </summary>
    Private fvcxnr As Integer
    ''' <summary>
    ''' Only the exact string "FTP" selects ftp_property; any other value, including "Local Save" or
    ''' an empty string, selects localsave_property.
    ''' </summary>
    Private target As String

    Friend WithEvents TextBoxReceiver As New TextBox
    Friend WithEvents TextBoxServer As New TextBox
    Friend WithEvents TextBoxUser As New TextBox
    Friend WithEvents TextBoxPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend WithEvents TextBoxHours As New TextBox
    Friend WithEvents CheckBoxOnMotion As New CheckBox With {.Text = "Send mail on &motion", .AutoSize = True}
    Friend WithEvents CheckBoxOnNoMotion As New CheckBox With {.Text = "Send mail when the device is &lost", .AutoSize = True}
    Friend WithEvents CheckBoxPicture As New CheckBox With {.Text = "&Attach the picture", .AutoSize = True}
    Friend WithEvents ButtonOK As New Button With {.Text = "&OK"}
    Friend WithEvents ButtonCancel As New Button With {.Text = "&Cancel"}

    Public Sub New(ByVal camnr As Integer, ByVal target As String)
        fvcxnr = camnr
        Me.target = target
        Text = target & " Motion Email " & fvcx(camnr).camName()
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(400, 270)
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel
        AddRow("E&mail to", TextBoxReceiver, 12)
        AddRow("SMTP &server[:port]", TextBoxServer, 40)
        AddRow("SMTP &user", TextBoxUser, 68)
        AddRow("SMTP &password", TextBoxPassword, 96)
        AddRow("At most one mail every (&hours)", TextBoxHours, 124)
        ' The five text rows sit 28 px apart from 12 to 124, so the check boxes start one step
        ' lower at 152 and stack 24 px apart; after three boxes y is 224.
        Dim y As Integer = 152
        For Each box As CheckBox In New CheckBox() {CheckBoxOnMotion, CheckBoxOnNoMotion, CheckBoxPicture}
            box.Location = New Point(12, y)
            Controls.Add(box)
            y += 24
        Next
        ' The buttons go 8 px below the last check box, at 232, which fits inside the 270 px
        ' client height.
        ButtonOK.Location = New Point(232, y + 8)
        ButtonCancel.Location = New Point(313, y + 8)
        Controls.Add(ButtonOK)
        Controls.Add(ButtonCancel)

        Dim motion As VideoCaptureForm.motionstruc = currentmotion()
        TextBoxReceiver.Text = motion.motionemail
        TextBoxServer.Text = motion.emailserver
        TextBoxUser.Text = motion.emailuser
        TextBoxPassword.Text = motion.emailpassword
        TextBoxHours.Text = CStr(motion.motionemailhours)
        CheckBoxOnMotion.Checked = motion.motionemailonmotion
        CheckBoxOnNoMotion.Checked = motion.motionemailonnomotion
        CheckBoxPicture.Checked = motion.motionemailpicture
    End Sub

    ''' <summary>
    ''' The label is offset 3 px down so its text lines up with the box. The box spans x 200 to 388,
    ''' leaving a 12 px right margin in the 400 px client area.
    ''' </summary>
    Private Sub AddRow(ByVal text As String, ByVal box As TextBox, ByVal y As Integer)
        Dim label As New Label
        label.Text = text
        label.Location = New Point(12, y + 3)
        label.AutoSize = True
        Controls.Add(label)
        box.SetBounds(200, y, 188, 20)
        Controls.Add(box)
    End Sub

    ''' <summary>
    ''' Holds the same target test as ButtonOK_Click, so the values loaded and the values stored
    ''' always come from the same property.
    ''' </summary>
    Private Function currentmotion() As VideoCaptureForm.motionstruc
        If target = "FTP" Then Return fvcx(fvcxnr).ftp_property.motion
        Return fvcx(fvcxnr).localsave_property.motion
    End Function

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        Dim motion As VideoCaptureForm.motionstruc = currentmotion()
        ' Only the address and the server are trimmed; the user and password are kept exactly as
        ' typed.
        motion.motionemail = TextBoxReceiver.Text.Trim
        motion.emailserver = TextBoxServer.Text.Trim
        motion.emailuser = TextBoxUser.Text
        motion.emailpassword = TextBoxPassword.Text
        ' Val reads only the leading number, so "abc" gives 0 and "2.5h" gives 2.5. Math.Max turns
        ' negatives such as "-3" into 0.
        motion.motionemailhours = Math.Max(0, Val(TextBoxHours.Text))
        motion.motionemailonmotion = CheckBoxOnMotion.Checked
        motion.motionemailonnomotion = CheckBoxOnNoMotion.Checked
        motion.motionemailpicture = CheckBoxPicture.Checked
        ' The whole target structure is read, its motion part is replaced, and the structure is
        ' assigned back, so the property setter runs and sees the new values.
        If target = "FTP" Then
            Dim x As VideoCaptureForm.ftpstruc = fvcx(fvcxnr).ftp_property
            x.motion = motion
            fvcx(fvcxnr).ftp_property = x
        Else
            Dim x As VideoCaptureForm.localsavestruc = fvcx(fvcxnr).localsave_property
            x.motion = motion
            fvcx(fvcxnr).localsave_property = x
        End If
        ' Hide keeps this instance and its fields alive, so the caller can show it again.
        Hide()
    End Sub

    ''' <summary>
    ''' Nothing is written back, so edits made in the boxes go nowhere.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        Hide()
    End Sub
End Class
