' Starts the application and manages its configuration from the main form's shared members.
' RunApplication sets defaults with init_config, loads config.xml and command-line switches with
' read_config, enumerates audio, capture and tilt/pan devices, and then has set_config map the
' saved device, command and proxy strings onto the shared tables before running the main form's
' message loop. All of this shares static state: config, configured, devicelist, CurrentCommands,
' CurrentProxies and the TP device tables. The order matters because set_config matches saved
' devices against devicelist, so init_capture_devices must run first. A splash form runs on its
' own thread unless StartHidden is set, and a startup.txt marker lets the next launch ask whether
' to start the cameras.
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private _isListedChanging As Boolean

#Region "moved in from asp.net"

    ''' <summary>
    ''' All persisted settings in one value. read_config fills it from config.xml and init_config
    ''' resets it, while the array fields hold comma-separated strings that set_config parses.
    ''' </summary>
    Structure configstruc
        Dim Projectinfo As String
        Dim UserName As String
        Dim Email As String
        Dim GetUpdateInfo As Boolean
        Dim GetRegistration As Boolean

        Dim MinimizeToTray As Boolean
        Dim StartMinimized As Boolean
        Dim StartHidden As Boolean
        Dim AutoStart As Boolean
        Dim HostName As String
        Dim Port As Integer
        Dim ExternalPort As Integer
        Dim UseServer As Boolean
        Dim PublicScreen As Boolean
        Dim ServerProtected As Boolean
        Dim ServerPassword As String
        Dim CameraPassword As String
        Dim ScreenPassword As String
        Dim ReplayPassword As String
        Dim PTZPassword As String
        Dim AdminPassword As String
        Dim DataDir As String
        Dim AutoDoc As String ' default document
        Dim AutoSSI As Boolean
        Dim AllowCache As Boolean
        Dim ThreadSleepTime As Integer
        Dim LogFile As String
        Dim LogFileActive As Boolean
        Dim ShowOrigin As Boolean
        Dim AudioFeedback As Boolean

        Dim ChatEnabled As Boolean

        Dim ChatUser As String
        Dim ChatLog As Boolean
        Dim ChatPopUp As Boolean
        Dim ChatWindowPosition As String
        Dim ChatPos As String
        Dim ChatPosSave As String
        Dim ChatLoginSound As String
        Dim ChatInboundSound As String
        Dim SelfCheckInterval As Integer

        Dim Listed As Boolean ' if set, the system gets listed on the website
        Dim AutoUpdateListed As Boolean

        Dim WebCamPage As String ' url of the webcam page
        Dim WebCamPic As String ' url of the current picture
        Dim WebCamText As String ' widechat server speech text
        Dim WebCamName As String ' widechat server name

        Dim LogiSphereURL As String ' URL to reach the server

        ''' <summary>
        ''' At startup, set_config matches each entry by substring against the detected names in
        ''' devicelist.
        ''' </summary>
        Dim WebCamDevices() As String ' devices switched on
        ''' <summary>
        ''' Each non-empty entry has the form name,address,command,parameter,show and fills
        ''' CurrentCommands at the same index.
        ''' </summary>
        Dim Commands() As String

        ''' <summary>
        ''' Each non-empty entry has the form name,address,URL and fills CurrentProxies at the same
        ''' index.
        ''' </summary>
        Dim Proxies() As String ' active proxies
        Dim Debug As Boolean
    End Structure

    Structure ProxyEntry
        Dim name As String
        Dim address As String
        Dim URL As String
    End Structure

    Structure CommandEntry
        Dim name As String
        Dim address As String
        Dim command As String
        Dim parameter As String
        Dim show As String
    End Structure

    ''' <summary>
    ''' One camera slot in configured, and init_config resets device to "" and fvcxnr to the slot
    ''' index.
    ''' </summary>
    Structure camentry
        Dim device As String
        Dim deviceidx As Integer
        Dim fvcxnr As Integer
        Dim configuring As Boolean
        Dim CamFormHandle As Integer
    End Structure

    Delegate Sub CheckboxChatSetCheckedCallback(ByVal enabled As Boolean)
#End Region
    Public Delegate Sub write_configCallback()
    Public Delegate Sub set_visibilityCallback()
    Public Delegate Sub ListedUpdateEventHandler()
    Public Delegate Sub LogEntryEventHandler(ByVal line As String)
    Public Delegate Sub MoveSphereEventHandler(ByVal camnr As Integer, ByVal data As String, ByVal stepsize As Integer)
    Public Delegate Sub StopApplicationEventHandler()
    Public Delegate Sub ThreadEntryEventHandler(ByVal name As String, ByVal mode As String, ByVal data As String, ByVal bytes As Integer)
    Public Delegate Sub UploadOneFrameEventHandler(ByVal ftphost As String, ByVal ftpuser As String, ByVal ftppassword As String, ByVal ftpdir As String, ByVal ftpfile As String, ByVal ftpport As Integer, ByVal picturequality As Integer)

    ''' <summary>
    ''' Runs the whole program lifetime on the calling thread and returns only after the main form's
    ''' loop ends, or ends the process early through End.
    ''' </summary>
    Public Shared Sub RunApplication()
        System.Windows.Forms.Application.EnableVisualStyles()

        ' Past a fixed cutoff the program shows a message and End terminates the process before
        ' any other object exists.
        If Now > #1/18/2009# Then
            MsgBox("This version has reached it's life time end," & vbNewLine & " download the latest version, please.", MsgBoxStyle.Information)
            End
        End If
        ' The queue is created before anything else that could log to it.
        ServerLogQueue = New Queue

        ' Later relative file names, such as the default chat sounds, resolve against startpath.
        ChDir(startpath)
        logger = New Log

        _vcxForm = New VideoCaptureForm
        _vcxForm.SetAudioDevices()
        Hooks = New clsHooks
        ' The capture component reports its version with commas, so "1,2,3" becomes "1.2.3".
        vcxversion = Join(_vcxForm.vcx.Version.Split(","c), ".")
        _vcxForm.vcxConnected(False)

        licenser.gepos()
        ' The key length decides which calculation runs: fewer than 20 characters uses calcpos2,
        ' and anything else uses calcpos.
        If licenser.key.Length < 20 Then
            licenser.calcpos2()
        Else
            licenser.calcpos()
        End If
        If licenser.IsLicenseInvalid Then
            Projectinfo &= " "
            Projectinfo &= "P"
            Projectinfo &= "r"
            Projectinfo &= "o"
        End If
        ' Defaults are set first, and if read_config throws, init_config runs again so that partly
        ' read values are discarded.
        init_config()

        Try
            Try
                read_config()
            Catch excopt As Exception
                If debugactive Then
                    logger.write("On reading main config error : " + excopt.Message)
                End If

                init_config()
            End Try

            ' SplashThread stays Nothing when hidden, so the cleanup at the end aborts only a
            ' thread that was actually started.
            SplashThread = Nothing
            If Not config.StartHidden Then
                SplashThread = New Threading.Thread(AddressOf runSplash)
                SplashThread.Name = "SplashThread"
                SplashThread.Start()
            End If

            ' MySplashScreen is created by runSplash on the other thread, so it may still be
            ' Nothing here, and then the label is not set.
            If Not MySplashScreen Is Nothing Then
                MySplashScreen.LabelProjectSetText(Projectinfo)
            End If

            ' PHP handling is turned on only when the executable file is present.
            If System.IO.File.Exists(phpexe) Then
                webphpsupport = True
            End If
            maxcams = licenser.check_cam_licenses()
            Dim ss As String
            ' The marker file holds the time of a start in progress. If it already exists, the
            ' previous start did not get past it, so StartupAutoStart becomes True only on Yes;
            ' otherwise the file is written and StartupAutoStart keeps its prior value.
            ss = configdir() + "\startup.txt"
            If System.IO.File.Exists(ss) Then
                StartupAutoStart = (MsgBox( _
                "The last start at " + readfile(ss) + " caused troubles." + newline + newline + _
                "Do you want to start configured cameras?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "LogiSphere") = MsgBoxResult.Yes)
            Else
                writefile(ss, TimeString)
            End If

            ' This runs after read_config so that debug settings from the file or the command line
            ' take effect.
            set_debug()
            Try

                ' Each device family is probed inside its own Try so that one failing probe does
                ' not stop the others, and Activity names the step in progress.
                Activity = "Analyze Audio Devices"
                Try
                    init_audio_devices()
                Catch exc As Exception
                    If debugactive Then
                        logger.write("Error in init_audio_devices() : " + exc.Message)
                    End If
                End Try

                Activity = "Analyze Capture Devices"
                Try
                    ' This must precede set_config, which matches saved camera names against the
                    ' devicelist filled here.
                    init_capture_devices()
                Catch exc As Exception
                    If debugactive Then
                        logger.write("Error in init_capture_devices() : " + exc.Message)
                    End If
                End Try

                Activity = "Analyze Tilt/Pan Devices"
                Try
                    init_tp_devices()
                Catch exc As Exception
                    If debugactive Then
                        logger.write("Error in init_tp_devices() : " + exc.Message)
                    End If
                End Try

                Activity = "Read Configuration Data"
                Try
                    ' Camera slots are filled from the saved device list only when
                    ' StartupAutoStart is True.
                    set_config(StartupAutoStart)
                Catch exc As Exception
                    If debugactive Then
                        logger.write("Error in set_config() : " + exc.Message)
                    End If
                End Try

                If Now <= #1/18/2008# Or _
                licenser.IsLicenseInvalid Then

                    FormMain = New LogiSphere.frmMain

                    ' The context is bound to FormMain, so Application.Run returns when that form
                    ' closes, and an exception escaping the loop ends the process.
                    Dim AppContext As New System.Windows.Forms.ApplicationContext(LogiSphere.FormMain)
                    Try
                        If debugactive Then
                            logger.write("Init done, running form eventqueue")
                        End If
                        Activity = "Initialization completed"
                        Application.Run(AppContext)
                    Catch excapp As Exception
                        End
                    End Try
                Else
                    MsgBox("This version has reached it's life time end," & vbNewLine & " download the latest version, please.", MsgBoxStyle.Information)
                End If

            Catch exc As Exception
                If debugactive Then
                    logger.write("startapp Error " + exc.Message + " " + exc.StackTrace)
                End If
            End Try

            ' Once the message loop has ended, the keyboard hook is released before exiting.
            If Hooks.ishooked Then
                Hooks.doHookKeyboard(False)
                Hooks.dispose()
            End If

            If Not SplashThread Is Nothing Then
                ' The splash thread runs its own message loop, so it is aborted here and its form
                ' reference dropped.
                SplashThread.Abort()
                MySplashScreen = Nothing
            End If
        Catch exc As Exception
            ' This is the last resort for anything thrown outside the inner handlers, including
            ' from read_config's message boxes or file checks.
            MsgBox("Caught Error " + exc.Message, MsgBoxStyle.Critical, "this should not have happened")
        End Try
    End Sub

    ''' <summary>
    ''' Loads config.xml from configdir, reconciles the stored version with the running one, and
    ''' applies command-line switches. If the directory is missing it returns at once, so no switch,
    ''' including /hide or debug, is applied.
    ''' </summary>
    Public Shared Sub read_config()
        Dim datadir, errortext As String
        Dim newc As Object
        Dim argc() As String
        Dim con As configstruc
        Dim s As String

        datadir = configdir()

        errortext = ""
        If Not IO.Directory.Exists(datadir) Then
            Exit Sub
        End If

            If System.IO.File.Exists(datadir + "\config.xml") Then
                If debugactive Then
                    logger.write("Reading config " + datadir + "\config.xml")
                End If
                ' ReadConfig returns an Object, and Nothing makes config an empty configstruc with
                ' Nothing strings, zero numbers and False flags.
                newc = ReadConfig(config, datadir + "\config.xml", errortext)
                If newc Is Nothing Then
                    config = con
                Else
                    config = newc
                End If
                ' A non-empty errortext carries the parse error text; the configuration then falls
                ' back to init_config defaults.
                If errortext > "" Then
                    MsgBox("Error reading" + newline + datadir + _
                    "\config.xml" + newline + errortext + newline + "continuing with default values", MsgBoxStyle.Critical, "Configuration Error")
                    init_config()
                End If
                ' This clears the server-password default from init_config if it ended up in
                ' AdminPassword.
                If config.AdminPassword = "01234" Then config.AdminPassword = ""
            Else
                If debugactive Then
                    logger.write("Config file " + datadir + "\config.xml" + " not found")
                End If
                ' With no config file, a welcome message is shown and Cancel ends the program,
                ' while OK continues with the defaults.
                If MsgBox(newuser, MsgBoxStyle.OkCancel Or MsgBoxStyle.Information, "Welcome to LogiSphere") = MsgBoxResult.Cancel Then
                    End
                End If
            End If
            ' The versions are compared as strings only to choose the word in the message.
            ' config.Projectinfo is then overwritten, so the next save stores the running version.
            If config.Projectinfo <> Projectinfo Then
                Dim s2 As String
                If Projectinfo > config.Projectinfo Then
                    s2 = "upgraded"
                Else
                    s2 = "downgraded"
                End If
                MsgBox("Configured version: " + config.Projectinfo + newline + _
                  "LogiSphere running: " + Projectinfo + newline + newline + _
                  "when you save your settings, configuration will be " + s2, MsgBoxStyle.Information, "Configuration change")
                config.Projectinfo = Projectinfo
            End If
            ' Command() gives all arguments as one string, and the switches below match it by
            ' substring, so "/debug" and "debug" both work. Only "hide" is matched
            ' case-insensitively.
            s = Command()

            ' This replaces the Log instance that RunApplication created.
            logger = New Log

            argc = Environment.GetCommandLineArgs()

            ' /? prints the option list to the console and ends the process without starting the
            ' form.
            If s.IndexOf("/?") > -1 Then
                Console.WriteLine("LogiSphere Command line Options")
                Console.WriteLine("Debug log to text file:")
                Console.WriteLine("  LogiSphere.exe /debug")
                Console.WriteLine("Hide Window on startup:")
                Console.WriteLine("  LogiSphere.exe /hide")
                End
            End If

            ' set_debug is called again because debugging can be switched on here after the first
            ' call in RunApplication.
            If s.IndexOf("debug") > -1 Then
                debugactive = True
                config.Debug = True
                set_debug()
            End If

            If s.IndexOf("webtranslate") > -1 Then
                SaveWebTranslator = True
            End If

            If s.IndexOf("noaudio") > -1 Then
                noaudio = True
            End If

            If s.IndexOf("saveform") > -1 Then
                SaveFormElements = True
            End If

            If s.ToLower.IndexOf("hide") > -1 Then
                config.StartHidden = True
            End If
    End Sub

    ''' <summary>
    ''' Builds the runtime tables from the string arrays in config. Camera slots are filled only
    ''' when startup is True, while commands and proxies are always parsed.
    ''' </summary>
    Public Shared Sub set_config(ByVal startup As Boolean)
        Dim b, id, i As Integer
        Dim ct() As String
        Dim j As Integer

        ' Each configured device string claims the next camera slot once, when it contains a
        ' detected device name. fvcxnr equals the slot index.
        If config.WebCamDevices IsNot Nothing Then
            ' Example with WebCamDevices = {"USB Cam A", "", "Other"} and devicelist = {"Cam A"}:
            ' entry 0 contains "Cam A" and takes slot 0, entry 1 is empty and is skipped, and
            ' entry 2 matches nothing, so i advances only on a match and the slots stay packed
            ' from 0.
            If startup Then
                i = 0
                For b = config.WebCamDevices.GetLowerBound(0) To config.WebCamDevices.GetUpperBound(0)
                    If config.WebCamDevices(b) > "" Then
                        For id = devicelist.GetLowerBound(0) To devicelist.GetUpperBound(0)
                            If devicelist(id) > "" Then
                                If config.WebCamDevices(b).IndexOf(devicelist(id)) > -1 Then
                                    configured(i).device = config.WebCamDevices(b)
                                    configured(i).fvcxnr = i
                                    i += 1
                                    Exit For
                                End If
                            End If
                        Next id
                    End If
                Next b
            End If
        End If

        If config.Commands IsNot Nothing Then
            ' A line with fewer than five fields throws at the first missing index, and the fields
            ' assigned before that stay set. The exception is logged, as is an index j beyond
            ' CurrentCommands.
            ReDim ct(3)
            For j = config.Commands.GetLowerBound(0) To config.Commands.GetUpperBound(0)
                If config.Commands(j) > "" Then
                    Try
                        ct = config.Commands(j).Split(","c)
                        ' Single quotes are stripped from every field, and a comma inside a field
                        ' splits it and shifts the following fields.
                        CurrentCommands(j).name = ct(0).Replace("'", "")
                        CurrentCommands(j).address = ct(1).Replace("'", "")
                        CurrentCommands(j).command = ct(2).Replace("'", "")
                        CurrentCommands(j).parameter = ct(3).Replace("'", "")
                        CurrentCommands(j).show = ct(4).Replace("'", "")
                    Catch exc As Exception
                        If debugactive Then
                            logger.write("read_command " + Join(ct, ",") + " " + exc.Message)
                        End If
                    End Try
                End If
            Next j
        End If

        If config.Proxies IsNot Nothing Then
            ReDim ct(3)
            For j = config.Proxies.GetLowerBound(0) To config.Proxies.GetUpperBound(0)
                If config.Proxies(j) > "" Then
                    Try
                        ' A proxy line needs three fields, and any extra fields after URL are
                        ' ignored.
                        ct = config.Proxies(j).Split(","c)
                        CurrentProxies(j).name = ct(0).Replace("'", "")
                        CurrentProxies(j).address = ct(1).Replace("'", "")
                        CurrentProxies(j).URL = ct(2).Replace("'", "")
                    Catch exc As Exception
                        If debugactive Then
                            logger.write("read_proxy " + Join(ct, ",") + " " + exc.Message)
                        End If
                    End Try
                End If
            Next j
        End If
    End Sub

    ''' <summary>
    ''' Resets every camera slot to no device, with fvcxnr equal to its index.
    ''' </summary>
    Public Shared Sub init_config()
        Dim b As Integer

        ' The slot count comes from however configured was sized, and this loop only resets the
        ' existing slots.
        For b = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            configured(b).device = ""
            configured(b).fvcxnr = b
        Next b

        config.Projectinfo = "LogiSphere " & " 2.0.8"
        config.UserName = ""
        config.Email = ""
        config.MinimizeToTray = False
        config.StartMinimized = False
        config.StartHidden = False
        config.AutoStart = False
        config.Port = defaultport
        config.ExternalPort = defaultport
        config.HostName = defaulthost
        config.WebCamPage = defaultwebcampage
        config.WebCamPic = defaultwebcampic
        config.LogiSphereURL = defaultLogiSphereURL
        config.WebCamText = defaultwebcamtext
        config.WebCamName = defaultwebcamname
        config.UseServer = defaultuseserver
        config.ServerProtected = False
        config.ServerPassword = "01234"
        ' Screen, replay, camera and PTZ passwords all start as copies of the server default,
        ' while the admin password starts empty.
        config.ScreenPassword = config.ServerPassword
        config.ReplayPassword = config.ServerPassword
        config.CameraPassword = config.ServerPassword
        config.PTZPassword = config.ServerPassword
        config.AdminPassword = ""
        config.PublicScreen = defaultpublicscreen
        config.DataDir = defaultdir
        config.LogFile = defaultlogfile
        config.LogFileActive = defaultlogfileactive
        config.AutoDoc = defaultautodoc
        config.AutoSSI = True
        config.AllowCache = False
        config.GetUpdateInfo = False
        config.GetRegistration = False
        config.AudioFeedback = False
        config.ThreadSleepTime = 30
        config.ShowOrigin = defaultshoworigin
        config.ChatEnabled = False
        config.ChatUser = "Owner"
        config.ChatPos = ""
        config.ChatPosSave = ""
        config.ChatLog = False
        config.ChatLoginSound = "chat-login.wav"
        config.ChatInboundSound = "chat-inbound.wav"
        config.Debug = False

    End Sub

    Public Shared Sub init_audio_devices()

    End Sub
    ''' <summary>
    ''' Two passes share tpnr, so TrackerPods are numbered after the PTZ devices in both
    ''' TPdevicesnames and devnames.
    ''' </summary>
    Public Shared Sub init_tp_devices()
        'find TrackerPod or SphereCams

        Dim tpnr, liveMotionCount, list, sphcounter, sphere2pos As Integer
        Dim strTemp As String
        Dim devptr As Long
        Dim handle As Integer
        Dim devnames() As String
        Dim livemotionpos, sphere3pos As Integer
        Dim ptzCount, trackerPodCount As Integer

        If debugactive Then
            logger.write("Search for Tilt/Pan devices")
        End If
        tpnr = 0
        devptr = 0
        liveMotionCount = 0
        ptzCount = 0
        ' This is a fixed 256-character buffer that GetDevPath writes the device path into, and it
        ' is refilled with spaces after every device so that old text cannot match again.
        strTemp = Space(256)
        trackerPodCount = 0

        ' devnames has one element per reported device, and only matching paths are stored in it,
        ' packed from index 0 by tpnr.
        ReDim devnames(CInt(CamControl.GetDevCount()) - 1)

        For list = 0 To CInt(CamControl.GetDevCount()) - 1
            Try
                devptr = CInt(CamControl.GetDevPath(list, strTemp))
            Catch
            End Try
            If devptr > 0 Then
                ' The path is searched for four patterns, and a device counts as tilt/pan when any
                ' one of them occurs.
                sphcounter = strTemp.IndexOf(spherestring)
                sphere2pos = strTemp.IndexOf(spherestring2)
                livemotionpos = strTemp.IndexOf(livemostring)
                sphere3pos = strTemp.IndexOf(spherestring3)

                handle = strTemp.IndexOf(Convert.ToChar(0))
                ' The third pattern gets the Creative label; the other three share the Logitech
                ' PTZ label. Each family has its own sphere2pos, e.g. "Logitech PTZ-1", "Logitech
                ' PTZ-2".
                If sphcounter > -1 Or sphere2pos > -1 Or livemotionpos > -1 Or sphere3pos > -1 Then
                    devnames(tpnr) = strTemp
                    If livemotionpos > -1 Then
                        liveMotionCount += 1
                        ' Each family numbers its own devices from 1, so the second motion device
                        ' gets LiMoname & "-2" even when PTZ devices came before it.
                        TPdevicesnames(tpnr) = LiMoname & "-" & Trim(Str(liveMotionCount))
                        gotspheredevices = True
                        TPdevicescount += 1
                    Else
                        ptzCount += 1
                        TPdevicesnames(tpnr) = spherename & "-" & Trim(Str(ptzCount))
                        gotspheredevices = True
                        TPdevicescount += 1
                    End If

                    If debugactive Then
                        logger.write("found " + TPdevicesnames(tpnr) + " " + devnames(tpnr))
                    End If
                    tpnr += 1
                End If
            End If
            strTemp = Space(256)
        Next list

        handle = -1
        sphcounter = -1

        ' TPIndex is called with the previous index, starting at -1, and each returned index
        ' becomes the next argument. The loop stops when the result is -1 or lower.
        Do
            sphcounter = CamControl.TPIndex(handle)
            If sphcounter <= -1 Then
                Exit Do
            End If
            strTemp = Space(256)
            devptr = CInt(CamControl.TPGetPath(sphcounter, strTemp))
            If devptr > 0 Then
                trackerPodCount += 1
                TPdevicesnames(tpnr) = TraPoName + "-" + Trim(Str(trackerPodCount))
                devnames(tpnr) = strTemp
                gotspheredevices = True
                TPdevicescount += 1
                haveTrackerPod = True
                ' Unlike the first pass, this log line is written whether or not debugging is
                ' active.
                logger.write("found " + TPdevicesnames(tpnr) + " " + devnames(tpnr))
                tpnr += 1

            End If
            handle = sphcounter
            sphcounter = -1
        Loop
        ' The published device list shares its indices with TPdevicesnames.
        TPdeviceslist = devnames
    End Sub
    Public Shared Sub init_capture_devices()
        Dim t As System.Type
        ' The list is sized to the reported video device count, so a count of zero gives an empty
        ' array that getDeviceList then fills.
        ReDim devicelist(_vcxForm.vcx.GetVideoDeviceCount - 1)
        t = audiochannels.GetType
        _vcxForm.getDeviceList(devicelist)
    End Sub

    ''' <summary>
    ''' This is the SplashThread entry point, and Application.Run keeps it in the splash form's own
    ''' message loop until that form closes or the thread is aborted.
    ''' </summary>
    Public Shared Sub runSplash()
        MySplashScreen = New LogiSphere.frmSplashScreen
        Application.Run(MySplashScreen)
    End Sub
End Class
