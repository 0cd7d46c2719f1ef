''' <summary>
''' Shown while the program starts: the version and what it is doing. It runs on SplashThread
''' with its own message loop and shows Activity and CurrentCamConfiguring; set_visibility closes
''' it once the program has started.
''' </summary>
Public Class frmSplashScreen
    Inherits System.Windows.Forms.Form

    Private ReadOnly LabelProject As New Label
    Private ReadOnly LabelActivity As New Label
    Private WithEvents TimerRefresh As New System.Windows.Forms.Timer
    Private projecttext As String = Projectinfo

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedSingle
        ControlBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        TopMost = True
        BackColor = SystemColors.Window
        ClientSize = New Size(360, 110)
        Text = "LogiSphere"
        LabelProject.SetBounds(10, 10, 340, 40)
        LabelProject.Font = New Font(Font.FontFamily, 14, FontStyle.Bold)
        LabelProject.TextAlign = ContentAlignment.MiddleCenter
        LabelActivity.SetBounds(10, 60, 340, 40)
        LabelActivity.TextAlign = ContentAlignment.MiddleCenter
        Controls.Add(LabelProject)
        Controls.Add(LabelActivity)
        ShowProgress()
        TimerRefresh.Interval = 100
        TimerRefresh.Start()
    End Sub

    ''' <summary>The project text shown; may be called from any thread.</summary>
    Public Sub LabelProjectSetText(ByVal text As String)
        projecttext = text
    End Sub

    Private Sub ShowProgress()
        LabelProject.Text = projecttext
        LabelActivity.Text = Trim(CurrentCamConfiguring & " " & Activity)
    End Sub

    Private Sub TimerRefresh_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles TimerRefresh.Tick
        ShowProgress()
    End Sub
End Class
