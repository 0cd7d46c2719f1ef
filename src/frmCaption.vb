''' <summary>
''' Edits a camera's caption. The picture shows the caption as it is being edited; OK gives it to
''' the camera (and marks its settings for saving to caption.xml). Closing ends the camera's caption
''' preview either way.
''' </summary>
Public Class frmCaption
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Index into fvcx of the camera whose caption is edited; set once in New and used for every
    ''' read and write of the stored caption.
    ''' </summary>
    Private fvcxnr As Integer
    ''' <summary>
    ''' Base frame for the preview; each preview is drawn onto it anew, and Nothing turns the
    ''' preview off.
    ''' </summary>
    Private picture As Image
    ''' <summary>
    ''' Working copy of the caption. Edits change only this field and reach the camera only when OK
    ''' assigns it back.
    ''' </summary>
    Private caption As VideoCaptureForm.CaptionStruc

    Friend WithEvents PictureBoxPreview As New PictureBox
    Friend WithEvents CheckBoxActive As New CheckBox
    Friend WithEvents TextBoxText As New TextBox
    Friend WithEvents CheckBoxFromFile As New CheckBox
    Friend WithEvents ComboBoxPosition As New ComboBox
    Friend WithEvents NumericUpDownSize As New NumericUpDown
    Friend WithEvents ButtonFont As New Button
    Friend WithEvents ButtonColor As New Button
    Friend WithEvents CheckBoxDateShow As New CheckBox
    Friend WithEvents CheckBoxDateFront As New CheckBox
    Friend WithEvents CheckBoxTimeShow As New CheckBox
    Friend WithEvents CheckBoxTimeFront As New CheckBox
    Friend WithEvents CheckBoxShadow As New CheckBox
    Friend WithEvents CheckBoxTransparent As New CheckBox
    Friend WithEvents ButtonOK As New Button
    Friend WithEvents ButtonCancel As New Button

    Public Sub New(ByVal img As Image, ByVal camnr As Integer)
        fvcxnr = camnr
        picture = img
        caption = fvcx(fvcxnr).CaptionInfo_property
        ' A caption without a font gets Arial 12 bold, so the font dialog and the drawing always
        ' have a font to start from.
        If caption.Font Is Nothing Then caption.Font = New Font("Arial", 12, FontStyle.Bold)

        Text = "Caption " & fvcx(fvcxnr).camName
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(560, 270)
        AcceptButton = ButtonOK
        CancelButton = ButtonCancel

        ' The preview fills the left 320 x 240; the controls sit in a column from x = 340, and the
        ' widest (340 + 210 = 550) fits the 560-wide client area.
        PictureBoxPreview.SetBounds(8, 8, 320, 240)
        PictureBoxPreview.SizeMode = PictureBoxSizeMode.Zoom
        PictureBoxPreview.BackColor = Color.Black
        place(CheckBoxActive, "Show caption", 340, 8, 200)
        place(TextBoxText, "", 340, 34, 210)
        place(CheckBoxFromFile, "Text is a file name", 340, 60, 200)
        place(ComboBoxPosition, "", 340, 86, 130)
        ComboBoxPosition.DropDownStyle = ComboBoxStyle.DropDownList
        ' Positions are the names of the ContentAlignment values, so the caption stores its
        ' position as a name such as "BottomCenter".
        ComboBoxPosition.Items.AddRange([Enum].GetNames(GetType(ContentAlignment)))
        place(NumericUpDownSize, "", 480, 86, 70)
        NumericUpDownSize.Minimum = 1
        NumericUpDownSize.Maximum = 50
        place(ButtonFont, "Font...", 340, 114, 100)
        place(ButtonColor, "Color...", 450, 114, 100)
        place(CheckBoxDateShow, "Date", 340, 144, 100)
        place(CheckBoxDateFront, "Date in front", 450, 144, 100)
        place(CheckBoxTimeShow, "Time", 340, 168, 100)
        place(CheckBoxTimeFront, "Time in front", 450, 168, 100)
        place(CheckBoxShadow, "Shadow", 340, 192, 100)
        place(CheckBoxTransparent, "Transparent", 450, 192, 100)
        place(ButtonOK, "OK", 370, 232, 80)
        place(ButtonCancel, "Cancel", 460, 232, 80)
        Controls.Add(PictureBoxPreview)

        CheckBoxActive.Checked = caption.Active
        TextBoxText.Text = caption.Text
        CheckBoxFromFile.Checked = caption.FromFile
        ' A stored position that is not one of those names falls back to BottomCenter.
        ComboBoxPosition.SelectedItem = If(ComboBoxPosition.Items.Contains(caption.Position), caption.Position, ContentAlignment.BottomCenter.ToString)
        ' Clamped into the 1 to 50 range set above, because a value outside it would throw; e.g. 0
        ' gives 1 and 80 gives 50.
        NumericUpDownSize.Value = Math.Min(50, Math.Max(1, caption.Size))
        CheckBoxDateShow.Checked = caption.DateShow
        CheckBoxDateFront.Checked = caption.DateFront
        CheckBoxTimeShow.Checked = caption.TimeShow
        CheckBoxTimeFront.Checked = caption.TimeFront
        CheckBoxShadow.Checked = caption.Shadow
        CheckBoxTransparent.Checked = caption.Transparent
        ' The handlers are attached only after every control is filled. Otherwise each assignment
        ' above would run changed and copy the not-yet-filled controls into caption.
        AddHandler CheckBoxActive.CheckedChanged, AddressOf changed
        AddHandler TextBoxText.TextChanged, AddressOf changed
        AddHandler CheckBoxFromFile.CheckedChanged, AddressOf changed
        AddHandler ComboBoxPosition.SelectedIndexChanged, AddressOf changed
        AddHandler NumericUpDownSize.ValueChanged, AddressOf changed
        AddHandler CheckBoxDateShow.CheckedChanged, AddressOf changed
        AddHandler CheckBoxDateFront.CheckedChanged, AddressOf changed
        AddHandler CheckBoxTimeShow.CheckedChanged, AddressOf changed
        AddHandler CheckBoxTimeFront.CheckedChanged, AddressOf changed
        AddHandler CheckBoxShadow.CheckedChanged, AddressOf changed
        AddHandler CheckBoxTransparent.CheckedChanged, AddressOf changed
        showpreview()
    End Sub

    ''' <summary>
    ''' Sets the text and bounds (always 24 high) and adds the control to the form.
    ''' </summary>
    Private Sub place(ByVal c As Control, ByVal label As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer)
        c.Text = label
        c.SetBounds(x, y, w, 24)
        Controls.Add(c)
    End Sub

    ''' <summary>The caption as the controls show it.</summary>
    Private Sub changed(ByVal sender As Object, ByVal e As EventArgs)
        caption.Active = CheckBoxActive.Checked
        caption.Text = TextBoxText.Text
        caption.FromFile = CheckBoxFromFile.Checked
        ' With DropDownList the selection is always one of the alignment names once loading is
        ' done.
        caption.Position = CStr(ComboBoxPosition.SelectedItem)
        caption.Size = CInt(NumericUpDownSize.Value)
        caption.DateShow = CheckBoxDateShow.Checked
        caption.DateFront = CheckBoxDateFront.Checked
        caption.TimeShow = CheckBoxTimeShow.Checked
        caption.TimeFront = CheckBoxTimeFront.Checked
        caption.Shadow = CheckBoxShadow.Checked
        caption.Transparent = CheckBoxTransparent.Checked
        showpreview()
    End Sub

    Private Sub showpreview()
        If picture Is Nothing Then Exit Sub
        ' The old image is disposed only after the new one is shown, so the box never holds a
        ' disposed image.
        Dim old As Image = PictureBoxPreview.Image
        PictureBoxPreview.Image = (New Overlay).drawText(picture, caption, True)
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub ButtonFont_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonFont.Click
        Using dialog As New FontDialog
            ' The dialog opens on the current font; Cancel leaves caption unchanged.
            dialog.Font = caption.Font
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                caption.Font = dialog.Font
                showpreview()
            End If
        End Using
    End Sub

    Private Sub ButtonColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonColor.Click
        Using dialog As New ColorDialog
            dialog.Color = caption.Color
            If dialog.ShowDialog(Me) = DialogResult.OK Then
                caption.Color = dialog.Color
                showpreview()
            End If
        End Using
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonOK.Click
        ' Preview is cleared in the copy before it is stored.
        caption.Preview = False
        fvcx(fvcxnr).CaptionInfo_property = caption
        ' This flag makes the camera form's Closing ask whether to save the settings.
        fvcx(fvcxnr).settingschanged = True
        ' Close also raises FormClosed, which clears Preview once more on the stored caption.
        Close()
    End Sub

    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonCancel.Click
        ' The working copy is dropped; nothing is stored apart from what FormClosed does.
        Close()
    End Sub

    Private Sub frmCaption_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        ' Reads the stored caption, not the working copy. After Cancel the edits stay out of it;
        ' after OK it sees what OK has just stored.
        Dim current As VideoCaptureForm.CaptionStruc = fvcx(fvcxnr).CaptionInfo_property
        current.Preview = False
        fvcx(fvcxnr).CaptionInfo_property = current
    End Sub
End Class
