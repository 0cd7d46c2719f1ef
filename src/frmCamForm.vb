Imports System.Drawing.Imaging
Imports System.Management
Imports System.Resources
Imports System.Runtime.Serialization.Formatters.Binary
Imports VIDEOCAPXLib
Imports System.ServiceProcess
Imports System.Web
Imports System.Threading.Thread
Imports System.Net.Mime
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Xml.XPath
Imports System.Web.HttpUtility
Imports System.Resources.ResXResourceReader
Imports System.Resources.ResXResourceWriter
Imports System.Security.Principal
Imports System.Security.Permissions
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices.Marshal

Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form
    Public CamIndex As Integer

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' This is a System.Timers.Timer, not a Windows Forms timer. Unless SynchronizingObject is set,
    ''' Elapsed runs on a thread-pool thread, so handlers that touch controls on this form have to
    ''' marshal the call, for example with Invoke.
    ''' </summary>
    Friend WithEvents TimerCamFormFrame As System.Timers.Timer
    ''' <summary>
    ''' This is also a System.Timers.Timer, so the same threading rule applies. Its Elapsed handler
    ''' can overlap a slow previous run, because the timer does not wait for a handler to finish.
    ''' </summary>
    Friend WithEvents TimerManage As System.Timers.Timer

    Dim initdone As Boolean
    Dim autogui As Boolean
    Dim devicestring As String
    Friend WithEvents GroupBoxLivePTZ As System.Windows.Forms.GroupBox
    Friend WithEvents LabelWMV As System.Windows.Forms.Label
    Friend WithEvents LabelRecording As System.Windows.Forms.Label
    Friend WithEvents LabelLocalSaveMinutes As System.Windows.Forms.Label
    Friend WithEvents TextBoxLocalSaveUserIdleTime As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLocalSaveUserIdle As System.Windows.Forms.CheckBox
    Friend WithEvents LabelFTPMinutes As System.Windows.Forms.Label
    Friend WithEvents TextBoxFTPUserIdleTime As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxFTPUserIdle As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonSaveCamPos As System.Windows.Forms.Button
    Friend WithEvents GroupBoxLocalSaveLatest As System.Windows.Forms.GroupBox
    Friend WithEvents LabelLocalSaveLastSave As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents LabelFTPLastSave As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents LabelLocalSaveCurrentValue As System.Windows.Forms.Label
    Friend WithEvents LabelFTPCurrentMotionValue As System.Windows.Forms.Label
    Friend WithEvents LabelVideoSaveCurrentMotionValue As System.Windows.Forms.Label
    Friend WithEvents ProgressBarZoom As System.Windows.Forms.ProgressBar
    Friend WithEvents CheckBoxEnableHighres As System.Windows.Forms.CheckBox
    Friend WithEvents HelpProvider1 As System.Windows.Forms.HelpProvider
    Friend WithEvents ButtonConfigureVServer As System.Windows.Forms.Button
    Friend WithEvents CheckBoxLocalSaveAutoTrigger As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFTPAutoTrigger As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxVideoSaveAutoTrigger As System.Windows.Forms.CheckBox
    Friend WithEvents LabelVideoServerInfo As System.Windows.Forms.Label
    Friend WithEvents ComboBoxVideoInputs As System.Windows.Forms.ComboBox
    Friend WithEvents LabelMultiInput As System.Windows.Forms.Label
    Friend WithEvents CheckBoxFollowMotion As System.Windows.Forms.CheckBox

    Dim SelectedTabText As String

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents TabControl As System.Windows.Forms.TabControl
    Friend WithEvents ButtonSaveDevices As System.Windows.Forms.Button
    Friend WithEvents GroupBoxCaptureDevice As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxPreviewAudio As System.Windows.Forms.CheckBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents ComboBoxVoutputsize As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxShowFramerate As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxNoLimit As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonCaption As System.Windows.Forms.Button
    Friend WithEvents Label34 As System.Windows.Forms.Label
    ''' <summary>
    ''' A text box holds only a string, so using this one or boxes such as FrameRate,
    ''' TextBoxVideoSeconds or the interval boxes as numbers needs a conversion. The choice of
    ''' conversion matters on empty or non-numeric input: CInt("") throws InvalidCastException,
    ''' while Val("") returns 0 and Val("12abc") returns 12.
    ''' </summary>
    Friend WithEvents TextBoxMaxmjpeg As System.Windows.Forms.TextBox
    ''' <summary>
    ''' The user can drag or page an HScrollBar only up to Maximum - LargeChange + 1. With the
    ''' defaults of Minimum 0, Maximum 100 and LargeChange 10, the highest Value reachable by hand
    ''' is 91, although code may still assign any Value from Minimum to Maximum.
    ''' </summary>
    Friend WithEvents HScrollBarQuality As System.Windows.Forms.HScrollBar
    Friend WithEvents GroupBoxDriverOptions As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonSource As System.Windows.Forms.Button
    Friend WithEvents ButtonFormat As System.Windows.Forms.Button
    Friend WithEvents ButtonTuner As System.Windows.Forms.Button
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents picturequality As System.Windows.Forms.Label
    Friend WithEvents comboboxVideoSize As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents FrameRate As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents LabelTVTuner As System.Windows.Forms.Label
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Friend WithEvents GroupBoxMotionDetection As System.Windows.Forms.GroupBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Labelf2 As System.Windows.Forms.Label
    Friend WithEvents Labelf1 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    ''' <summary>
    ''' VB identifiers are case-insensitive, so this lower-case name and spellings such as
    ''' TextBoxFTPMOtionTrigger further down can be written in any casing. Code and Handles clauses
    ''' still bind to the same field.
    ''' </summary>
    Friend WithEvents buttontimersave As System.Windows.Forms.Button
    Friend WithEvents GroupBoxLocalSave As System.Windows.Forms.GroupBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLocalSaveFile As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLocalSaveTimeFile As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLocalSave As System.Windows.Forms.CheckBox
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents TextBoxLocalSaveDir As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSaveDir As System.Windows.Forms.Button
    Friend WithEvents DevicePage As System.Windows.Forms.TabPage
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents ButtonZoomIn As System.Windows.Forms.Button
    Friend WithEvents ButtonZoomOut As System.Windows.Forms.Button
    Friend WithEvents LabelZMax As System.Windows.Forms.Label
    Friend WithEvents LabelZMin As System.Windows.Forms.Label
    Friend WithEvents CheckBoxRestorePos As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSavePos As System.Windows.Forms.CheckBox
    Friend WithEvents LabelVertt As System.Windows.Forms.Label
    Friend WithEvents LabelHorizt As System.Windows.Forms.Label
    Friend WithEvents PictureBoxAim As System.Windows.Forms.PictureBox
    Friend WithEvents CheckBoxDriverZoom As System.Windows.Forms.CheckBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxVserver As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxVserver As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxInvertLeftRight As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxInvertUpDown As System.Windows.Forms.CheckBox
    Friend WithEvents ComboBoxSphere As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxCam As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxSphere As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxDelivered As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxLive As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxSphereTest As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' A ToolTip, and the HelpProvider above, attach text to other controls through extender calls
    ''' such as SetToolTip and SetHelpString. The text is kept by the component rather than by the
    ''' target control, so a new component instance starts with no texts.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents GroupBoxptz As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxPosition As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxZoom As System.Windows.Forms.GroupBox
    ''' <summary>
    ''' These three picture boxes are declared as MyPictureBox rather than PictureBox. The events a
    ''' Handles clause can name for them, and the members code can call on them, therefore come from
    ''' that type.
    ''' </summary>
    Friend WithEvents PictureBoxSent As MyPictureBox
    Friend WithEvents PictureBoxDeliver As MyPictureBox
    Friend WithEvents PictureBoxDeliverPTZ As MyPictureBox
    ''' <summary>
    ''' Assigning a new Image to a PictureBox does not dispose the previous one. Whoever replaces
    ''' the picture decides when the old Image is released.
    ''' </summary>
    Friend WithEvents PictureBoxLogiLiveImg As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    ''' <summary>
    ''' A tab page shows only after it is added to the TabControl's TabPages collection, and the
    ''' order of that collection sets the order of the tabs. SelectedTab is Nothing while the
    ''' control has no pages.
    ''' </summary>
    Friend WithEvents LocalStorage As System.Windows.Forms.TabPage
    Friend WithEvents FTPUpload As System.Windows.Forms.TabPage
    Friend WithEvents VideoSave As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxFTP As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxFTPTimeFile As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxFTP As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonFTPTest As System.Windows.Forms.Button
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label19 As System.Windows.Forms.Label
    ''' <summary>
    ''' Text holds whatever is typed as an ordinary String. Typed characters are displayed as
    ''' entered unless PasswordChar or UseSystemPasswordChar is set on this box.
    ''' </summary>
    Friend WithEvents ftppassword As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents ftphost As System.Windows.Forms.TextBox
    Friend WithEvents ftpuser As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents ftpport As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxFTPMotionDetection As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxFTPSupressMotionDetection As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonFTPEmailSend As System.Windows.Forms.Button
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents TextBoxFTPMotionIgnoreFirst As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents ButtonFTPSoundTest As System.Windows.Forms.Button
    Friend WithEvents FTPmusicfile As System.Windows.Forms.TextBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    ''' <summary>
    ''' The odd capital O in this name does not matter when referring to the field, because VB
    ''' resolves TextBoxFTPMotionTrigger to the same member.
    ''' </summary>
    Friend WithEvents TextBoxFTPMOtionTrigger As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxFTPMotionDetection As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonFTPSave As System.Windows.Forms.Button
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents ButtonRecording As System.Windows.Forms.Button
    Friend WithEvents GroupBoxVideoFile As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxTimeFile As System.Windows.Forms.CheckBox
    Friend WithEvents Labelkeep2 As System.Windows.Forms.Label
    Friend WithEvents Labelkeep1 As System.Windows.Forms.Label
    ''' <summary>
    ''' A radio button with AutoCheck on clears the other radio buttons in the same parent container
    ''' when it is checked. Which of these three exclude each other therefore depends on the
    ''' containers they are placed in, not on their names.
    ''' </summary>
    Friend WithEvents RadioButtonSingleMotion As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonSingleWeb As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonRealtime As System.Windows.Forms.RadioButton
    Friend WithEvents Labelfps As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxSizeLimit As System.Windows.Forms.CheckBox
    Friend WithEvents LabelCaptureRate As System.Windows.Forms.Label
    Friend WithEvents LabelSeconds As System.Windows.Forms.Label
    Friend WithEvents CheckBoxTimeLimit As System.Windows.Forms.CheckBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TextBoxVideoSaveDir As System.Windows.Forms.TextBox
    Friend WithEvents GroupBoxVideoOptions As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBoxAvi As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonVideoCodec As System.Windows.Forms.Button
    Friend WithEvents ButtonAudioCodec As System.Windows.Forms.Button
    Friend WithEvents LabelQualityValue As System.Windows.Forms.Label
    Friend WithEvents LabelQuality As System.Windows.Forms.Label
    Friend WithEvents ComboBoxVideoCodec As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBoxAudioCodec As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBoxCaptureAudio As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' The same parent-container rule decides whether checking RadioButtonAVI clears
    ''' RadioButtonWMV. Both can read False until one of them has been checked, so code reading them
    ''' needs a case for neither.
    ''' </summary>
    Friend WithEvents RadioButtonAVI As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonWMV As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' The same reachable-maximum rule as the other scroll bar applies here. Scroll fires
    ''' repeatedly with intermediate values while the thumb is dragged, and ValueChanged fires for
    ''' assignments from code as well as for user moves.
    ''' </summary>
    Friend WithEvents HScrollBarVideoQuality As System.Windows.Forms.HScrollBar
    Friend WithEvents CheckBoxVideoSaveCaption As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonVideoSaveDir As System.Windows.Forms.Button
    Friend WithEvents TextBoxVideoFilename As System.Windows.Forms.TextBox
    Friend WithEvents LabelVideoSaveFileName As System.Windows.Forms.Label
    Friend WithEvents TextBoxVideoSizeLimit As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxVideoSeconds As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxVideoKeepRecording As System.Windows.Forms.TextBox
    Friend WithEvents ButtonVideoSave As System.Windows.Forms.Button
    Friend WithEvents TextBoxVideoCaptureRate As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFtpdir As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFTPfile As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLocalSaveCaption As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxLocalSaveInterval As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxFTPSaveInterval As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxFTPSaveCaption As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Checked is a Boolean view of the box. If ThreeState is enabled, CheckState can also be
    ''' Indeterminate, and Checked still reads True in that state, so code that must tell the two
    ''' apart has to read CheckState.
    ''' </summary>
    Friend WithEvents CheckBoxFTPmotionSound As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonFTPBrowseMusic As System.Windows.Forms.Button
    Friend WithEvents CheckBoxLocalSaveSupressMotionDetection As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonLocalSaveEmailSend As System.Windows.Forms.Button
    Friend WithEvents LocalSaveReplayFramerate As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLocalSaveReplay As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLocalSaveMotionIgnoreFirst As System.Windows.Forms.TextBox
    Friend WithEvents ButtonLocalSaveSoundTest As System.Windows.Forms.Button
    Friend WithEvents ButtonLocalSaveBrowseMusic As System.Windows.Forms.Button
    Friend WithEvents LocalSavemusicfile As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxLocalSaveMotionTrigger As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxLocalSaveMotionDetection As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLocalSaveMotionBeep As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxLocalSaveSaveOnWeb As System.Windows.Forms.CheckBox
    Friend WithEvents TextBoxName As System.Windows.Forms.TextBox
    Friend WithEvents LabelName As System.Windows.Forms.Label
    Friend WithEvents LabelReadingCodecs As System.Windows.Forms.Label
    Friend WithEvents PTZ As System.Windows.Forms.TabPage
    Friend WithEvents LabelReadingCodecs2 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxUseAlternativeHoming As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxRestoreOnStartup As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonURL As System.Windows.Forms.Button
    Friend WithEvents LabelmotionlevelFTPUpload As System.Windows.Forms.Label
    Friend WithEvents LabelMotionLevelLocalSave As System.Windows.Forms.Label
    ''' <summary>
    ''' Like the minimum box below it, this box holds text, and comparing the two as strings orders
    ''' them character by character. For example, "9" compares greater than "10", so both must be
    ''' converted to numbers before they are checked against each other as a range.
    ''' </summary>
    Friend WithEvents TextBoxMaxZoom As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxMinZoom As System.Windows.Forms.TextBox
    Friend WithEvents LabelVideoSaveMotionTrigger As System.Windows.Forms.Label
    ''' <summary>
    ''' This trigger box and the other motion-trigger boxes hold strings. The same conversion rule
    ''' as the numeric text boxes applies before their values can be compared with a level.
    ''' </summary>
    Friend WithEvents TextBoxVideoSaveMotionTrigger As System.Windows.Forms.TextBox
    Friend WithEvents LabelMotionLevelVideoSave As System.Windows.Forms.Label
#End Region
End Class
