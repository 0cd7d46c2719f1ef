' Loads the camera license text from camlicense.txt in configdir() into a text box when the file
' exists, logging read errors only when debugactive. Save rewrites the file only if the user
' edited the box, then closes the form.
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Public Class camlicense

    Dim cancel As Boolean
    Dim key As String
    Dim keyfile As String = configdir() & "\camlicense.txt"

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        If File.Exists(keyfile) Then
            Try
                If File.Exists(keyfile) Then TextBoxCamLic.Text = readfile(keyfile)

            Catch ex As Exception
                If debugactive Then logger.write("Camera License read error " & ex.Message)

            End Try
        End If


    End Sub

    Private Sub ButtonSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonSave.Click

        If Me.TextBoxCamLic.Modified = True Then
            Me.write_licenses()
        End If
        Me.Close()

    End Sub

    Public Sub write_licenses()

        ' File.CreateText creates or overwrites the file, so the box's text becomes its whole
        ' contents.
        Dim x As TextWriter = File.CreateText(keyfile)
        x.Write(TextBoxCamLic.Text)
        x.Close()
    End Sub

End Class
