' Runs a license dialog that loads the stored name, email, update and registration choices and
' key, then shows or hides buttons depending on the key's length. Name and email pass through
' validating_entries before anything is saved, bought or sent. With messages on, it is called by
' the Save, Buy and Send Request handlers; silently, by the Validating handlers, to re-enable
' controls the constructor disabled. Save writes a dash-formatted key to a text file, while Send
' Request stores the settings, calls the licenser and reports its result code.
Option Strict On
Option Explicit On 
Imports System.Text.RegularExpressions
Public Class license
	''' <summary>
	''' Set False in the constructor and True only by the Buy button while its caption reads
	''' "Cancel".
	''' </summary>
	Private cancel As Boolean
	Dim Key As String
	''' <summary>
	''' Shown instead of the real key. At 9 characters it fails the length &gt; 10 test in
	''' ButtonSave_Click, so it is never written back as a key.
	''' </summary>
	Const validkey As String = "Valid Key"

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

		Me.TextBoxLicense.Text = ""

		Me.TextBoxEmail.Text = config.Email
		Me.TextBoxUsername.Text = config.UserName
		Me.CheckBoxUpdate.Checked = config.GetUpdateInfo
		Me.CheckBoxRegister.Checked = config.GetRegistration
		If Me.CheckBoxRegister.Checked Then
			Me.CheckBoxRegister.Visible = False
		End If
		HelpProvider1.SetHelpKeyword(Me, "licenseform.html")
		Key = licenser.key
		' A key over 10 characters hides registration and offers the upgrade; over 20 also hides
		' the Buy button. A key of 10 or fewer hides the camera license button.
		If Key.Length > 10 Then
			Me.TextBoxLicense.Text = validkey
			Me.CheckBoxRegister.Visible = False
			Me.CheckBoxRegister.Checked = False
			Me.ButtonBuy.Text = "Upgrade to  LogiSphere &Pro"
			Me.ToolTip1.SetToolTip(ButtonBuy, "this takes you to the website to buy a Pro License")
		Else
			Me.ButtonCamLic.Visible = False
		End If
		If Key.Length > 20 Then
			Me.ButtonBuy.Visible = False
		End If
		cancel = False
		Dim enable As Boolean = True
		' A Nothing value leaves enable True; a name like "Al" (2 characters) or a 5-character
		' email disables the license box and the send button until a Validating handler re-enables
		' them.
		If Not config.UserName Is Nothing Then
			If config.UserName.Length < 3 Then
				enable = False
			End If
		End If
		If Not config.Email Is Nothing Then
			If config.Email.Length < 6 Then
				enable = False
			End If
		End If
		If enable = False Then
			Me.TextBoxLicense.Enabled = False
			Me.ButtonSendRequest.Enabled = False
		End If
	End Sub 'New

	Private Sub ButtonSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSave.Click
		' The empty branch does nothing further, because validating_entries has already shown its
		' message and moved focus.
		If Not validating_entries(True) Then
		ElseIf Me.TextBoxLicense.Text.Length > 10 Then
			Me.TextBoxLicense.Text = Me.TextBoxLicense.Text.ToUpper
			config.UserName = Me.TextBoxUsername.Text
			settingschanged = True
			config.Email = Me.TextBoxEmail.Text
			' Name, email and settingschanged are already updated at this point, so a rejected key
			' still changes them while the dialog stays open.
			If check_entered() Then
				write_license(Me.TextBoxUsername.Text, Me.TextBoxLicense.Text)
				MsgBox("Your license has been saved. " & vbCrLf & _
				"Please save the configuration" & vbCrLf & _
				" and restart the program", MsgBoxStyle.Information, "License written")
				Me.Close()
			End If
		ElseIf (Not (Me.TextBoxUsername.Text = config.UserName)) Or _
		  (Not (Me.TextBoxEmail.Text = config.Email)) Then
			config.UserName = Me.TextBoxUsername.Text
			settingschanged = True
			config.Email = Me.TextBoxEmail.Text
			Form.ActiveForm.Close()
		Else
			Form.ActiveForm.Close()
		End If
	End Sub
	Public Sub write_license(ByVal holder As String, ByVal key As String)
		' CreateText replaces any existing license.txt, so only the latest holder and key are
		' kept.
		Dim objTextWriter As IO.TextWriter = IO.File.CreateText(configdir() & _
		"\license.txt")
		objTextWriter.WriteLine("---------------------------------------------------")
		objTextWriter.WriteLine("License Holder = {0}", holder)
		objTextWriter.WriteLine("License Key = {0}", key)
		objTextWriter.WriteLine("---------------------------------------------------")
		objTextWriter.Close()
	End Sub
	Public Function check_entered() As Boolean
		'license string must be 19 lenght with '-' after 4th, 9th and 14th
		'character.
		Dim i As Integer
		Dim licok As Boolean = True
		Static oldlic As String
		Try
			' The text needs dashes at indexes 4, 9 and 14, for example "ABCD-EFGH-IJKL-MNOP"; the
			' other characters are not checked, and text longer than 19 also passes.
			If Me.TextBoxLicense.Text.Length >= 19 Then
				For i = 0 To 4
					If i < 3 AndAlso Me.TextBoxLicense.Text.Substring(i * 5 + 4, 1) <> "-" Then licok = False
				Next
			Else
				licok = False
			End If
		Catch
			If i >= 3 Then
				licok = True
			End If
		End Try
		' The Static oldlic keeps the last rejected text across calls, so the same bad key
		' triggers the message only once in a row.
		If Not licok And Me.TextBoxLicense.Text <> oldlic Then
			MsgBox("License string not correct", MsgBoxStyle.Exclamation, "License not valid")
			oldlic = Me.TextBoxLicense.Text
		End If
		Return licok
	End Function

	Private Sub TextBoxEmail_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxEmail.Validating
		' Only ever enables; a failing check leaves the controls as they are.
		If Me.validating_entries(False) Then
			Me.TextBoxLicense.Enabled = True
			Me.ButtonSendRequest.Enabled = True
		End If
	End Sub

	Private Sub CheckBoxUpdate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxUpdate.CheckedChanged
		If Me.CheckBoxUpdate.Checked Then
			Dim myText As String = "Please enter "
			Dim O As Boolean = True
			If (Me.TextBoxEmail.Text.Length < 6) Then
				myText = myText & vbCrLf & " a email address"
				O = False
			End If
			If (Me.TextBoxUsername.Text.Length < 3) Then
				myText = myText & vbCrLf & " a name"
				O = False
			End If
			If Not O Then
				myText = myText & vbCrLf & "so we can send you the information"
				MsgBox(myText, MsgBoxStyle.Critical, "information missing")
				' Unchecking raises CheckedChanged again, and that pass takes the Else branch and
				' clears config.GetUpdateInfo.
				Me.CheckBoxUpdate.Checked = False
			Else
				config.GetUpdateInfo = True
			End If
		Else
			config.GetUpdateInfo = False
		End If
	End Sub

	Private Sub CheckBoxRegister_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxRegister.CheckedChanged
		If Me.CheckBoxRegister.Checked Then
			Dim myText As String = "Please enter "
			Dim O As Boolean = True
			If (Me.TextBoxEmail.Text.Length < 6) Then
				myText = myText & vbCrLf & " a email address"
				O = False
			End If
			If (Me.TextBoxUsername.Text.Length < 3) Then
				myText = myText & vbCrLf & " a name"
				O = False
			End If
			If Not O Then
				myText = myText & vbCrLf & "so we can send you the license"
				MsgBox(myText, MsgBoxStyle.Critical, "information missing")
				' As with the update box, unchecking re-enters this handler and clears
				' config.GetRegistration.
				Me.CheckBoxRegister.Checked = False
			Else
				config.GetRegistration = True
			End If
		Else
			config.GetRegistration = False
		End If
	End Sub

	Private Sub TextBoxUsername_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles TextBoxUsername.Validating
		If Me.validating_entries(False) Then
			Me.TextBoxLicense.Enabled = True
			Me.ButtonSendRequest.Enabled = True
		End If
	End Sub
	''' <summary>
	''' Needs at least one character, so an empty name fails; "J. Smith" passes and "John-Smith"
	''' does not.
	''' </summary>
	Public Function IsValidName(ByVal strIn As String) As Boolean
		' Return true if strIn is in valid name format.
		Return Regex.IsMatch(strIn, "^([a-zA-Z\.\s]+)$")
	End Function
	Private Sub ButtonBuy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonBuy.Click
		' The caption decides the role: "Cancel" closes the dialog with cancel set, and any other
		' caption opens the purchase page through the shell's default handler.
		If Me.ButtonBuy.Text = "Cancel" Then
			Me.cancel = True
			Me.Close()
		ElseIf Me.validating_entries(True) Then
			System.Diagnostics.Process.Start("http://www.vendor-shop.example/buy-pro")
		End If
	End Sub

	Private Sub ButtonSendRequest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSendRequest.Click
		Dim proceed2send As Boolean = True
		Dim Reply As MsgBoxResult
		Dim mode As String = "request"

		If Me.validating_entries(True) Then
			' The checkbox is visible only if registration was not already set when the dialog
			' opened and the key is 10 characters or fewer. Only then is the one-time
			' "firstrequest" mode used, after the user confirms.
			If config.GetRegistration Then
				If Me.CheckBoxRegister.Visible Then
					mode = "firstrequest"
					Reply = MsgBox("Requesting a free LogiSphere License" & vbCrLf _
					& "is a one time only procedure." & vbCrLf _
					& " Please verify the information below:" & vbCrLf & vbCrLf _
					& "Your Name: " & Me.TextBoxUsername.Text & vbCrLf _
					& "Your Email: " & Me.TextBoxEmail.Text & vbCrLf & vbCrLf _
					& "is this correct, do you want to proceed?", _
					MsgBoxStyle.OkCancel Or MsgBoxStyle.Question, _
					"License Request")
					If Reply <> MsgBoxResult.Ok Then
						proceed2send = False
					End If
				End If
			End If
			If proceed2send Then
				If Me.TextBoxLicense.Text <> validkey Then
					Me.TextBoxLicense.Text = Me.TextBoxLicense.Text.ToUpper
				End If
				config.UserName = Me.TextBoxUsername.Text
				settingschanged = True
				config.Email = Me.TextBoxEmail.Text
				' The configuration is written before sending, so the stored name and email match
				' what the request carries.
				FormMain.write_config()
				UpdateServerLog = "Saved User and License settings"
				Me.Cursor = Cursors.WaitCursor
				UpdateServerLog = "Sending Request"
				Dim res As Integer = licenser.sendlicense(mode)
				Me.Cursor = Cursors.Default
				' Only 1 and 0 produce a message; any other result returns silently.
				If res = 1 Then
					MsgBox("Request not sent, try again later", MsgBoxStyle.Exclamation, "Request")
				ElseIf res = 0 Then
					MsgBox("Your request has been sent." &
					vbCrLf & "It will be answered by email", MsgBoxStyle.Information, "Request")
					' Hiding the checkbox makes a later click in this dialog send an ordinary
					' "request" instead of a second first request.
					If config.GetRegistration Then
						If Me.CheckBoxRegister.Visible Then
							Me.CheckBoxRegister.Visible = False
							Me.ButtonBuy.Visible = False
						End If
					End If
				End If
			End If
		End If
	End Sub

	Private Sub Form_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Validated
		Me.ButtonSave.Enabled = True
	End Sub
	Private mycamlicense As camlicense
	Private Sub ButtonCamLic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCamLic.Click
		Dim p As Point
		p = System.Windows.Forms.Cursor.Position
		Try
			' While the field is still Nothing this throws, and the Catch creates a fresh window.
			If mycamlicense.Visible Then
				mycamlicense.Activate()
				mycamlicense.BringToFront()
			Else
				mycamlicense.Show()
				' Puts the window's bottom-left near the cursor. For example, a cursor at (500,
				' 400) and a height of 300 give Left 460 and Top 140.
				mycamlicense.Left = p.X - 40
				mycamlicense.Top = p.Y - mycamlicense.Height + 40
			End If
		Catch ex As Exception
			Try
				mycamlicense = New camlicense
				mycamlicense.Show()
				mycamlicense.Left = p.X - 40
				mycamlicense.Top = p.Y - mycamlicense.Height + 40
				mycamlicense.BringToFront()
			Catch ex2 As Exception
				' A second failure is logged only when debugactive is set; otherwise it is
				' silently ignored.
				If debugactive Then
					logger.write("ButtonCamLicense_Click error " & ex2.Message)
				End If
			End Try
		End Try
	End Sub
	Public Function validating_entries(ByVal showerr As Boolean) As Boolean
		Dim allok As Boolean = False
		' A non-empty name without a space, such as "John", fails here, as does any name
		' IsValidName rejects; "John Smith" passes.
		If (Me.TextBoxUsername.Text.Length > 0 And Me.TextBoxUsername.Text.IndexOf(" ") = -1) Or Not IsValidName(Me.TextBoxUsername.Text) Then
			If showerr Then
				MsgBox("Please enter first and last name " & vbCrLf & vbCrLf & _
				"length at least 8 characters, one space required," & vbCrLf & _
				"only A-Z,a-z, dot and <space> allowed", MsgBoxStyle.Exclamation, _
				"Your Name")
				Me.TextBoxUsername.Focus()
			End If
		ElseIf Not IsValidEmail(Me.TextBoxEmail.Text) Then
			If showerr Then
				MsgBox("Please enter a valid email address" & vbCrLf & vbCrLf & _
				"a valid address is required to send update info and/or the license" & vbCrLf & vbCrLf & _
				"(only if the corresponding checkboxes are checked)", MsgBoxStyle.Exclamation, _
				"Email address")
				Me.TextBoxEmail.Focus()
			End If
		Else
			' Reached only when both the name and the email checks pass.
			allok = True
		End If
		Return allok
	End Function
End Class
