Imports System
Imports System.IO
Imports System.Web
Imports System.ComponentModel.Design.Serialization
Imports System.Threading
Imports System.Threading.Thread
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Net
Imports System.Net.Sockets
Imports ManagedHooks
Imports System.Diagnostics
Imports System.IO.StringWriter
Imports System.IO.TextWriter
Imports System.Timers.Timer
Imports System.Management
Imports Microsoft
Imports System.Windows.Forms.PictureBox
Imports System.Security.Principal.WindowsImpersonationContext
Imports Microsoft.Win32

#Const f500 = False   ' true for LogiSphere Professional
#Const DEBUG = False

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Declared with the ANSI alias, so the String arguments are passed as ANSI text. The call
    ''' searches the children of hWnd1 that come after hWnd2 for a window matching class lpsz1 and
    ''' title lpsz2, and returns IntPtr.Zero when none matches. Passing IntPtr.Zero as hWnd1
    ''' searches top-level windows, and passing Nothing for either string matches any value.
    ''' </summary>
    Public Declare Function FindWindowEx Lib "user32" Alias "FindWindowExA" (ByVal hWnd1 As IntPtr, ByVal hWnd2 As IntPtr, ByVal lpsz1 As String, ByVal lpsz2 As String) As IntPtr
    ''' <summary>
    ''' The Win32 function copies into its first argument from its second, so the String here is the
    ''' destination and the IntPtr is the null-terminated ANSI source. The destination must already
    ''' hold at least as many characters as the source plus its terminator.
    ''' </summary>
    Public Declare Function strcpy Lib "kernel32" Alias "lstrcpyA" (ByVal lpString1 As String, ByVal lpString2 As IntPtr) As IntPtr

    ''' <summary>
    ''' Window style bits for a window created inside a parent.
    ''' </summary>
    Private Const WS_CHILD As Integer = &H40000000
    ''' <summary>
    ''' Or-ing this with WS_CHILD gives &amp;H50000000, a child window that is shown as soon as it
    ''' is created.
    ''' </summary>
    Private Const WS_VISIBLE As Integer = &H10000000
    ''' <summary>
    ''' SetWindowPos flags. Combined with the next two lines, 2 Or 1 Or 4 = 7 keeps the window's
    ''' position, size and Z-order unchanged.
    ''' </summary>
    Private Const SWP_NOMOVE As Short = &H2
    Private Const SWP_NOSIZE As Short = &H1
    Private Const SWP_NOZORDER As Short = &H4
    ''' <summary>
    ''' As SetWindowPos's insert-after argument, the value 1 places the window at the bottom of the
    ''' Z-order. It is declared Short, so it must be widened to IntPtr before it is passed as a
    ''' handle.
    ''' </summary>
    Private Const HWND_BOTTOM As Short = 1

    ''' <summary>
    ''' Instance events: a handler added to one form does not fire for another frmMain instance.
    ''' </summary>
    Public Event MoveSphere As MoveSphereEventHandler
    ''' <summary>
    ''' Shared events keep one handler list per type, not per form. Handlers can attach and the
    ''' events can be raised without a form instance, and each attached delegate keeps its target
    ''' alive until RemoveHandler is called.
    ''' </summary>
    Public Shared Event ThreadEntry As ThreadEntryEventHandler
    Public Shared Event StopApplication As StopApplicationEventHandler
    Public Event UploadOneFrame As UploadOneFrameEventHandler

    Dim ws As AsynchronousSocketListener
    ''' <summary>
    ''' Shared, so every frmMain instance sees the same capture form, and the reference lasts for
    ''' the life of the process unless it is cleared.
    ''' </summary>
    Private Shared _vcxForm As VideoCaptureForm
    Dim player As playwav
    Dim WavePlayer As Thread

    Public dot As String

    Dim groupboxlogisphere_modified As Boolean

    ''' <summary>
    ''' A Shared initializer runs once, when the type is first used. The text therefore captures
    ''' globals.Projectinfo at that moment, and later changes to Projectinfo do not show up here.
    ''' </summary>
    Private Shared newuser As String = "Thank you for using " & globals.Projectinfo & vbCrLf & vbCrLf & vbCrLf & _
        "Whenever you start the webserver within LogiSphere" & vbCrLf & _
        "it will access the server statsserver.example and" & vbCrLf & _
        "transmit the following information:" & vbCrLf & _
        " - devices selected" & vbCrLf & _
        " - LogiSphere version number" & vbCrLf & vbCrLf & _
        "    this will help me to improve the program" & vbCrLf & vbCrLf & _
        " - LogiSphere user name and email" & vbCrLf & _
        " - LogiSphere camera description and name" & vbCrLf & _
        " - the URLs entered" & vbCrLf & vbCrLf & _
        "   this information is needed if you want" & vbCrLf & _
        "   ° a free license" & vbCrLf & _
        "   ° your webcam to be listed on" & vbCrLf & _
        "     http://www.webcam-directory.example/en/cameras" & vbCrLf & vbCrLf & _
        "We respect your privacy! Any and all information collected" & vbCrLf & _
        "will be kept strictly confidential and will not be sold, " & vbCrLf & _
        "reused, rented, loaned, or otherwise disclosed." & vbCrLf & vbCrLf & vbCrLf & _
        "this popup apears on program start" & vbCrLf & _
        "until you save the Options."
    ''' <summary>
    ''' The D suffix makes the literal an exact Decimal. A Double literal would be rounded to binary
    ''' and could end in different digits when formatted.
    ''' </summary>
    Private Const numstringD As Decimal = 123456780.9D
    ''' <summary>
    ''' Shared initializers run once per process, so this flag starts True and nextlistedupdate
    ''' starts at 0. Both are common to all instances, and any change one form makes is seen by
    ''' every other form.
    ''' </summary>
    Private Shared StartupAutoStart As Boolean = True
    Private Shared nextlistedupdate As Integer = 0

    ''' <summary>
    ''' A WithEvents field rewires its Handles methods each time it is assigned. Replacing the
    ''' control at run time moves the handlers to the new object, and setting the field to Nothing
    ''' detaches them.
    ''' </summary>
    Friend WithEvents CountryLookupControl1 As LogiSphere.ctrlCountryLookup
    Friend WithEvents Proxy As System.Windows.Forms.TabPage
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents ButtonSaveProxy As System.Windows.Forms.Button
    Friend WithEvents CheckBoxChat As System.Windows.Forms.CheckBox
    Friend WithEvents ListViewDevices As System.Windows.Forms.ListView
    Friend WithEvents CheckBoxDebug As System.Windows.Forms.CheckBox
    Friend WithEvents LinkLabelConfigDir As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabelProgramDir As System.Windows.Forms.LinkLabel
    Friend WithEvents ButtonSaveMain As System.Windows.Forms.Button
    Friend WithEvents ButtonSaveMessages As System.Windows.Forms.Button
    Friend WithEvents PictureBoxPHP As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBoxProxyEdit As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonProxyTest As System.Windows.Forms.Button
    Friend WithEvents ProxyNumber As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents ButtonProxySave As System.Windows.Forms.Button
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyURL As System.Windows.Forms.TextBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents TextBoxProxyName As System.Windows.Forms.TextBox
    Friend WithEvents TextBoxProxyAddress As System.Windows.Forms.TextBox
    Friend WithEvents GroupBoxProxyList As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonProxyDelete As System.Windows.Forms.Button
    Friend WithEvents ButtonProxyNew As System.Windows.Forms.Button
    Friend WithEvents ListBoxProxies As System.Windows.Forms.ListBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TextBoxParameter As System.Windows.Forms.TextBox

#Region " Windows Form Designer generated code "

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' A single ToolTip component serves every control, and each control's tip text is stored
    ''' against that control in this one component.
    ''' </summary>
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents TabControl As System.Windows.Forms.TabControl
    Friend WithEvents ServerPage As System.Windows.Forms.TabPage
    Friend WithEvents Commands As System.Windows.Forms.TabPage

    ''' <summary>
    ''' The designer sets SynchronizingObject = Me for both timers, so Elapsed runs on the UI thread.
    ''' </summary>
    Friend WithEvents TimerManager As System.Timers.Timer
    ''' <summary>
    ''' If SynchronizingObject were cleared, Elapsed would run on a thread-pool thread. Touching
    ''' controls from there would raise cross-thread errors or give undefined behaviour, and long
    ''' handlers would let ticks overlap.
    ''' </summary>
    Friend WithEvents TimerSelfCheck As System.Timers.Timer

    Friend WithEvents GroupBoxLogisphere As System.Windows.Forms.GroupBox
    Friend WithEvents TextBoxText As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tbURL As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents CheckBoxListed As System.Windows.Forms.CheckBox
    Friend WithEvents tbCURL As System.Windows.Forms.TextBox
    Friend WithEvents tbPURL As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    ''' <summary>
    ''' Declared as the custom picture-box type rather than the stock PictureBox, so the designer
    ''' must be able to construct that type to open the form.
    ''' </summary>
    Friend WithEvents PictureBoxGrabbed As LogiSphere.MyPictureBox

    Friend WithEvents ButtonTestCam As System.Windows.Forms.Button
    Friend WithEvents ButtonTestPicture As System.Windows.Forms.Button
    Friend WithEvents ButtonTestServer As System.Windows.Forms.Button
    Friend WithEvents ButtonDefaults As System.Windows.Forms.Button
    Friend WithEvents TextBoxCommandName As System.Windows.Forms.TextBox
    Friend WithEvents ButtonSaveCommand As System.Windows.Forms.Button
    Friend WithEvents GroupCommandList As System.Windows.Forms.GroupBox
    Friend WithEvents GroupCommandEdit As System.Windows.Forms.GroupBox
    Friend WithEvents ButtonCommandDelete As System.Windows.Forms.Button
    Friend WithEvents CommandList As System.Windows.Forms.ListBox
    Friend WithEvents ButtonNew As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents TextBoxCommand As System.Windows.Forms.TextBox
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents TextBoxCommandAddress As System.Windows.Forms.TextBox
    Friend WithEvents CommandNumber As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    ''' <summary>
    ''' These three radio buttons share a container, so checking one clears the others
    ''' automatically. Code reading them can rely on at most one being checked, though none may be
    ''' checked until a value is set.
    ''' </summary>
    Friend WithEvents rbCommandReturn As System.Windows.Forms.RadioButton
    Friend WithEvents rbCommandHtml As System.Windows.Forms.RadioButton
    Friend WithEvents rbCommandText As System.Windows.Forms.RadioButton

#End Region
End Class
