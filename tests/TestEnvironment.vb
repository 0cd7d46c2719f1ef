Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

''' <summary>
''' Gives every test run its own config folder and the program's start-up steps behind the expiry
''' check: RunApplication's own calls, in its order. Holds the helpers the test classes share.
''' </summary>
Public Module TestEnvironment
    Private ownfolderset As Boolean = False
    Public ReadOnly ConfigHome As String = Path.Combine(Path.GetTempPath(), "logisphere-tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>Points the per-user config folder at a folder of this test run.</summary>
    Public Sub UseOwnConfigFolder()
        If ownfolderset Then Exit Sub
        Directory.CreateDirectory(ConfigHome)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigHome)
        Environment.SetEnvironmentVariable("APPDATA", ConfigHome)
        ownfolderset = True
    End Sub

    ''' <summary>The steps RunApplication takes after its checks, up to set_config, with the
    ''' program folder (img\ and the sounds) as startpath.</summary>
    Public Sub StartUpSteps()
        UseOwnConfigFolder()
        abort = False   ' as at a start; disposing a main window sets it
        ServerLogQueue = New Queue
        startpath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c) & "\"
        logger = New Log
        If Hooks Is Nothing Then Hooks = New clsHooks
        frmMain.init_config()
        frmMain.read_config()
        maxcams = licenser.check_cam_licenses()
        frmMain.set_config(True)
    End Sub

    ''' <summary>Camera 0 as myinit makes it (New VideoCaptureForm, setDevice) on device, the
    ''' capture stand-in's first device for "", without saved settings; switched on unless off.</summary>
    Public Function StartCamera(ByVal device As String, Optional ByVal off As Boolean = False) As VideoCaptureForm
        Dim cam As New VideoCaptureForm
        ReDim devicelist(cam.vcx.GetVideoDeviceCount - 1)
        cam.getDeviceList(devicelist)
        If device = "" Then device = devicelist(0)
        If Directory.Exists(configdir() & "/cam" & device) Then Directory.Delete(configdir() & "/cam" & device, True)
        fvcx(0) = cam
        Assert.True(cam.setDevice(device, 0, 1))
        Dim initdone As FieldInfo = GetType(VideoCaptureForm).GetField("initdone", BindingFlags.NonPublic Or BindingFlags.Instance)
        Assert.True(WaitUntil(Function() CBool(initdone.GetValue(cam))))
        If off Then Return cam
        Dim c As VideoCaptureForm.camstruc = cam.cam_property
        c.active = True
        cam.cam_property = c
        Return cam
    End Function

    ''' <summary>Waits until condition holds, handling the window messages meanwhile.</summary>
    Public Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 10000) As Boolean
        Dim until As Integer = Environment.TickCount + ms
        Do
            Try
                If condition() Then Return True
            Catch ex As NullReferenceException
            End Try
            Application.DoEvents()
            Thread.Sleep(20)
        Loop While Environment.TickCount < until
        Return False
    End Function

    ''' <summary>A server log line holds part: in the queue, or in the window's log the timer moved it to.</summary>
    Public Function Logged(ByVal part As String) As Boolean
        SyncLock ServerLogQueue.SyncRoot
            For Each line As String In ServerLogQueue
                If line.Contains(part) Then Return True
            Next
        End SyncLock
        Return ServerLog IsNot Nothing AndAlso ServerLog.Text.Contains(part)
    End Function

    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>A click as the control or tray icon gets it from the mouse.</summary>
    Public Sub Click(ByVal c As Object)
        c.GetType.GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {EventArgs.Empty})
        Application.DoEvents()
    End Sub

    ''' <summary>Starts a window manager on the test display, as minimizing needs one; kill it after.</summary>
    Public Function StartWindowManager() As Process
        Dim wm As Process = Process.Start("openbox")
        Thread.Sleep(1000)
        Return wm
    End Function

    ''' <summary>The program state tests change, taken when made and put back by Restore.</summary>
    Public Class SavedState
        Private ReadOnly oldstartpath As String = startpath
        Private ReadOnly oldmaxcams As Integer = maxcams
        Private ReadOnly oldhooks As clsHooks = Hooks
        Private ReadOnly olddevicelist As String() = devicelist
        Private ReadOnly oldconfig As frmMain.configstruc = config
        Private ReadOnly oldformmain As frmMain = FormMain

        Public Sub Restore()
            startpath = oldstartpath
            maxcams = oldmaxcams
            Hooks = oldhooks
            devicelist = olddevicelist
            config = oldconfig
            FormMain = oldformmain
            abort = False
        End Sub
    End Class
End Module
