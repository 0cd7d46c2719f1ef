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

    ''' <summary>Waits for cond, handling the window messages meanwhile.</summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim until As Integer = Environment.TickCount + ms
        Do
            Try
                If cond() Then Return True
            Catch ex As NullReferenceException
            End Try
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop While Environment.TickCount < until
        Return False
    End Function

    ''' <summary>A loopback port free at the moment.</summary>
    Public Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
    End Function
End Module
