''' <summary>
''' Gives every test run its own config folder and the program's start-up steps behind the expiry
''' check: RunApplication's own calls, in its order.
''' </summary>
Public Module TestEnvironment
    Private started As Boolean = False
    Public ReadOnly ConfigHome As String = Path.Combine(Path.GetTempPath(), "logisphere-tests-" & Process.GetCurrentProcess().Id)

    ''' <summary>Points the per-user config folder at a folder of this test run.</summary>
    Public Sub UseOwnConfigFolder()
        If started Then Exit Sub
        Directory.CreateDirectory(ConfigHome)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", ConfigHome)
        Environment.SetEnvironmentVariable("APPDATA", ConfigHome)
        started = True
    End Sub

    ''' <summary>The steps RunApplication takes after its checks, up to set_config.</summary>
    Public Sub StartUpSteps()
        UseOwnConfigFolder()
        abort = False   ' as at a start; disposing a main window sets it
        ServerLogQueue = New Queue
        logger = New Log
        frmMain.init_config()
        frmMain.read_config()
        frmMain.set_config(True)
    End Sub

    ''' <summary>Starts a window manager on the test display, as minimizing needs one; kill it after.</summary>
    Public Function StartWindowManager() As Process
        Dim wm As Process = Process.Start("openbox")
        Threading.Thread.Sleep(1000)
        Return wm
    End Function
End Module
