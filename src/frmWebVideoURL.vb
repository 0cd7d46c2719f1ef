''' <summary>
''' Edits the address, user and password of a web video camera.
''' </summary>
Public Class frmWebVideoURL
    Inherits System.Windows.Forms.Form
    Private fvcxnr As Integer
    Public isClosed As Boolean = False
    Friend WithEvents TextBoxURL As New TextBox
    Friend WithEvents TextBoxUser As New TextBox
    Friend WithEvents TextBoxPassword As New TextBox
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button

    Public Sub New(ByVal camnr As Integer)
        fvcxnr = camnr
        Dim cam As VideoCaptureForm.camstruc = fvcx(fvcxnr).cam_property
        Me.Text = "Web Video URL " & cam.name
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Size(400, 130)
        Dim labels() As String = {"URL (http://...)", "User", "Password"}
        Dim boxes() As TextBox = {TextBoxURL, TextBoxUser, TextBoxPassword}
        For i As Integer = 0 To 2
            Me.Controls.Add(New Label With {.Text = labels(i), .Location = New Point(8, 12 + i * 28), .Size = New Size(100, 20)})
            boxes(i).Location = New Point(110, 10 + i * 28)
            boxes(i).Width = 280
            Me.Controls.Add(boxes(i))
        Next
        TextBoxPassword.PasswordChar = "*"c
        TextBoxURL.Text = cam.camurl
        TextBoxUser.Text = cam.camuser
        TextBoxPassword.Text = cam.campw
        ButtonOK.Text = "&OK"
        ButtonOK.Location = New Point(234, 96)
        ButtonCancel.Text = "&Cancel"
        ButtonCancel.Location = New Point(316, 96)
        Me.Controls.Add(ButtonOK)
        Me.Controls.Add(ButtonCancel)
        Me.AcceptButton = ButtonOK
        Me.CancelButton = ButtonCancel
    End Sub

    ''' <summary>
    ''' Stores the three values through cam_property, whose setter points the capture control at the
    ''' URL. The URL must start with http://.
    ''' </summary>
    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        If Not TextBoxURL.Text.ToLower.StartsWith("http://") Then
            MsgBox("The URL has to start with" & vbNewLine & "http://", MsgBoxStyle.Exclamation, "Web Video URL")
            Exit Sub
        End If
        Dim cam As VideoCaptureForm.camstruc = fvcx(fvcxnr).cam_property
        cam.camurl = TextBoxURL.Text
        cam.camuser = TextBoxUser.Text
        cam.campw = TextBoxPassword.Text
        fvcx(fvcxnr).cam_property = cam
        fvcx(fvcxnr).settingschanged = True
        Me.Visible = False
        isClosed = True
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        Me.Visible = False
        isClosed = True
    End Sub

    ''' <summary>
    ''' The close box only hides the window and reports it closed, like Cancel; the owner's Close
    ''' then really closes it.
    ''' </summary>
    Private Sub frmWebVideoURL_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If isClosed Then Exit Sub
        e.Cancel = True
        Me.Visible = False
        isClosed = True
    End Sub
End Class
