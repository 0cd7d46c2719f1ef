Partial Class frmMain
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend WithEvents ButtonSaveCommandPage As System.Windows.Forms.Button
    Friend WithEvents LabelScriptWarning As System.Windows.Forms.Label
    Friend WithEvents ButtonCommandTest As System.Windows.Forms.Button
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxServerMsg As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxWebServer As System.Windows.Forms.GroupBox
    Friend WithEvents PictureBoxChat As MyPictureBox
    Friend WithEvents PictureBoxKeys As MyPictureBox
    Friend WithEvents ButtonSecurity As System.Windows.Forms.Button
    Friend WithEvents CheckBoxAudio As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxOrigin As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLogfile As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonLogFile As System.Windows.Forms.Button
    Friend WithEvents TextBoxLogFile As System.Windows.Forms.TextBox
    Friend WithEvents ButtonDataDirBrowse As System.Windows.Forms.Button
    Friend WithEvents ButtonAutohost As System.Windows.Forms.Button
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents TextBoxHost As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxDir As System.Windows.Forms.TextBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents textport As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxPublicScreen As System.Windows.Forms.CheckBox
    Friend WithEvents Labellicense As System.Windows.Forms.Label
    Friend WithEvents CheckBoxRunOnStartUp As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxTray As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxDevices As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxServer As System.Windows.Forms.CheckBox
    Friend WithEvents DevicesPage As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxFvcxStatus As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonDevice As System.Windows.Forms.Button
    Friend WithEvents ButtonAddCam As System.Windows.Forms.Button
    Friend WithEvents ButtonLicense As System.Windows.Forms.Button
    Friend WithEvents ButtonRemoveCam As System.Windows.Forms.Button
    Friend WithEvents GroupBoxCamControls As System.Windows.Forms.GroupBox
    Friend WithEvents LabelVserverRunning As System.Windows.Forms.Label
    Friend WithEvents Labelptzrunning As System.Windows.Forms.Label
    Friend WithEvents LabelCamrunning As System.Windows.Forms.Label
    Friend WithEvents PictureBoxPreview As System.Windows.Forms.PictureBox
    Friend WithEvents ButtonSaveServer As System.Windows.Forms.Button
    Friend WithEvents CheckBoxStartMinimized As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxStartupOptions As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxAutoUpdateListed As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents textportexternal As System.Windows.Forms.TextBox
    Friend WithEvents GroupBoxListViewDevices As System.Windows.Forms.GroupBox
    Friend WithEvents ColumnHeader1 As System.Windows.Forms.ColumnHeader
    Public WithEvents TimerContinue As System.Timers.Timer
#End Region

End Class
