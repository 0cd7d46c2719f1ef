''' <summary>
''' Runs one camera through the vcx control: it opens and closes the device, grabs frames on a timer
''' into PictureMemory, and layers motion detection, FTP and local picture saving, video recording,
''' a streaming video server and a pan/tilt head on that stream. setDevice loads the per-device XML
''' settings through read_config and starts a DevInit thread that builds zoomer, Overlay and mover.
''' set_read_values then replays each stored setting through its property setter, which starts or
''' stops the matching worker when a value changes. TimerGrabFrame_doit is the per-tick path: motion
''' checks, recording, then grab, zoom, caption and store. Calls that reach vcx from another thread
''' are marshalled with Invoke.
''' </summary>
Public Class VideoCaptureForm

    ''' <summary>
    ''' Order matters here. InitializeComponent creates vcx, so every vcx call and AddHandler must
    ''' come after it. colorformats is filled before any size refresh can read it. init_variables
    ''' runs last, so each settings structure holds its defaults before setDevice and read_config
    ''' overwrite them. An exception anywhere is only logged when debugging, so the instance can be
    ''' left half wired.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            'This call is required by the Windows Form Designer.
            InitializeComponent()

            If globals.debugactive Then globals.logger.write("frmvcx new generic")
            vcx.Preview = True
            player = New playwav
            'setcolorformats fills the array containing the pixel formats, used when switching to a different resolution or pixelformat
            setcolorformats()

            Try
                ' A broadcast still running on the control is stopped before any handler is
                ' attached; the empty Catch covers the case where nothing is broadcasting or the
                ' call is refused.
                Me.vcx.StopBroadcast()
            Catch
            End Try

            ' The two connection events keep streamingclients current, and the on-demand video
            ' server relies on that count to stop itself when the last client leaves.
            AddHandler vcx.ConnectionRequest, New AxVIDEOCAPXLib._DVideoCapXEvents_ConnectionRequestEventHandler(AddressOf OnConnectionRequest)
            AddHandler vcx.ConnectionClosed, New AxVIDEOCAPXLib._DVideoCapXEvents_ConnectionClosedEventHandler(AddressOf OnConnectionClosed)
            ' A lost device closes the camera and may send the device-lost emails; see
            ' OnDeviceLost.
            AddHandler vcx.DeviceLost, New EventHandler(AddressOf OnDeviceLost)
            AddHandler vcx.CaptureEnd, New EventHandler(AddressOf OnCaptureEnd)
            AddHandler vcx.CaptureStart, New EventHandler(AddressOf OnCaptureStart)
            ' ListedUpdate and LogEntry are raised from many places below and go to frmMain's
            ' handlers, so the main list and log follow this camera's state.
            AddHandler ListedUpdate, New ListedUpdateEventHandler(AddressOf frmMain.OnListedUpdate)
            AddHandler LogEntry, New LogEntryEventHandler(AddressOf frmMain.OnLogEntry)
            init_variables()
        Catch ex As Exception
            If globals.debugactive Then writeDebug("frmvcx error " & ex.Message & " | " & ex.StackTrace)
        End Try
    End Sub

#Region "Events"
    Public Event ListedUpdate()
    Public Event LogEntry(ByVal line As String)
#End Region

#Region " Audiofeedback for connect "
    ''' <summary>
    ''' Plays the connect and disconnect sounds when config.AudioFeedback is set, and the motion
    ''' sound in motionsound.
    ''' </summary>
    Public player As playwav

#End Region

#Region "Properties"
    'when motionlevel>0 then motion has been detected
    'motionpiclocalsave.motionlevel can be used to check the size of motion.  
    'otherwise use detectMotion() to get the size of motion
    Public domotioncheck As Boolean = False
    Public donomotioncheck As Boolean = False
    ''' <summary>
    ''' Not Nothing only while video saving is on: the videosave_property setter creates it when
    ''' active turns on and drops it when active turns off. TimerGrabFrame_doit and getpicturestring
    ''' feed frames to it.
    ''' </summary>
    Public videosaver As VideoSaver
    ''' <summary>
    ''' Created and dropped by the ftp_property setter on each change of ftp.active; its own timer
    ''' is stopped when the camera closes or halts.
    ''' </summary>
    Private ftpsaver As ftpSaver
    Public ftplastloc As String = ""
    Public localsavelastloc As String = ""
    ''' <summary>
    ''' Created and dropped by localsave_property in the same way; localsaverwork runs its save on a
    ''' separate thread after a web read.
    ''' </summary>
    Private localsaver As LocalSaver
    Private detectedmotions As Integer = 0
    ''' <summary>
    ''' Last level returned by vcx.DetectMotion. DetectMotion refreshes it at most every 500 ms, and
    ''' DoMotionCheckSub reads it once per frame tick.
    ''' </summary>
    Private motionlevel As Integer = 0
    ''' <summary>
    ''' Range of TV channels; read_tuner_channels replaces these with the lowest and highest values
    ''' found in tuner.txt.
    ''' </summary>
    Public minchannel As Integer = 0
    Public maxchannel As Integer = 250
    ''' <summary>
    ''' Sorted channel numbers from tuner.txt; havechannels turns True once they are loaded.
    ''' </summary>
    Public channels() As Integer
    Public havechannels As Boolean = False
    ''' <summary>
    ''' Range of video input numbers, replaced by readwrite_video_inputs from videoinput.txt.
    ''' </summary>
    Public minvideoinput As Integer = 0
    Public maxvideoinput As Integer = 20
    ''' <summary>
    ''' TickCount at the moment setDoMotionCheck last found detection on. DoMotionCheckSub ignores
    ''' all motion until MotionIgnoreFirst seconds after it.
    ''' </summary>
    Private motionstartdetection As Integer = 0
    Public Reconfigured As Boolean = False
    ''' <summary>
    ''' Set True on every state change of camera, video server, PTZ head or zoom; nothing in this
    ''' class sets it back to False.
    ''' </summary>
    Public statechanged As Boolean = False
    Public ftplastsave As Date
    Public localsavelastsave As Date
    ''' <summary>
    ''' Last picture captured for motion, one per feature, with its level and time text.
    ''' DoMotionCheckSub replaces it only with motion of equal or higher level.
    ''' </summary>
    Public motionpicftp As motionpicturestruc
    Public motionpiclocalsave As motionpicturestruc

#End Region

#Region "Subs and Functions"
    ''' <summary>
    ''' Milliseconds (60000) that a stored frame nobody has read may stay in PictureMemory before
    ''' TimerGrabFrame_doit grabs a fresh one anyway.
    ''' </summary>
    Private lzdelay As Integer = 60000
    Private nomotioncheckinterval As Integer = 0
    ''' <summary>
    ''' Set True only at the very end of DevInit, after zoomer, mover and the stored settings are in
    ''' place.
    ''' </summary>
    Private initdone As Boolean = False
    ''' <summary>
    ''' Background thread started by setDevice. It runs the init at AboveNormal priority and drops
    ''' back to Normal when done.
    ''' </summary>
    Private DevInitThread As System.Threading.Thread

    ''' <summary>
    ''' Caption settings in use, with live Font and Color objects that Overlay.drawText draws with.
    ''' read_config and write_config translate it to and from CaptionSaveStruc, which holds a font
    ''' name and an HTML colour string so it can be stored in caption.xml.
    ''' </summary>
    Public Structure CaptionStruc
        Dim Active As Boolean
        Dim Font As Font
        Dim Color As Color
        Dim Position As String
        Dim DateShow As Boolean
        Dim TimeShow As Boolean
        Dim DateFront As Boolean
        Dim TimeFront As Boolean
        Dim Size As Integer
        Dim Text As String
        Dim Shadow As Boolean
        Dim Transparent As Boolean
        Dim Preview As Boolean
        Dim FromFile As Boolean
    End Structure

    Public Structure CaptionSaveStruc
        Dim Active As Boolean
        Dim FontName As String
        Dim Color As String
        Dim Position As String
        Dim DateShow As Boolean
        Dim TimeShow As Boolean
        Dim DateFront As Boolean
        Dim TimeFront As Boolean
        Dim Size As Integer
        Dim Text As String
        Dim Shadow As Boolean
        Dim Transparent As Boolean
        Dim Preview As Boolean
        Dim FromFile As Boolean
    End Structure

    ''' <summary>
    ''' One motion snapshot: the picture, a time string from utils.myDateString and the motion level
    ''' that triggered it.
    ''' </summary>
    Public Structure motionpicturestruc
        Dim image As Image
        Dim imagetime As String
        Dim motionlevel As Integer
    End Structure

    ''' <summary>
    ''' Used by manage_vserver to run vserver_start and vserver_stop through Invoke when it is
    ''' called off the form's thread.
    ''' </summary>
    Public Delegate Sub VserverStartCallback()
    Public Delegate Sub VserverStopCallback()

#End Region

#Region "CamProperties"
    ''' <summary>
    ''' Camera number given to setDevice; it keys PictureMemory, zoomer, mover, the savers and
    ''' globals.fvcx, and stays -1 until then.
    ''' </summary>
    Private camnr As Integer = -1
    Private dispcamnr As Integer = -1
    Private detecttimeelapsed As Double = 0
    Private WavePlayer As System.Threading.Thread
    ''' <summary>
    ''' Latest frame after zoom but before the caption overlay; getCurrentImage hands it out and
    ''' FollowMotion compares successive ones.
    ''' </summary>
    Private picnocaption As Image
    ''' <summary>
    ''' Index in camvideosizes of the current input size, found in cam_open_or_close by exact string
    ''' match; it keeps its old value when nothing matches.
    ''' </summary>
    Public InputVideoSize As Integer = 0
    ''' <summary>
    ''' Draws the caption onto frames. It is created in DevInit, so it is Nothing until init has
    ''' reached that step.
    ''' </summary>
    Public Overlay As Overlay
    Private mover As mover
    ''' <summary>
    ''' Zooms frames in software and holds the input and output sizes. It is created in DevInit and
    ''' needed by switch, SetInputVideoSize and Zoom.
    ''' </summary>
    Public zoomer As ImageZoomer
    ''' <summary>
    ''' Number of connected streaming clients. The connection events raise and lower it and
    ''' vserver_stop sets it to 0; a count of 0 lets on-demand servers stop.
    ''' </summary>
    Private streamingclients As Integer = 0

    ''' <summary>
    ''' Returns the tick stored in PictureMemory; the setter is empty, so assigning to this property
    ''' changes nothing.
    ''' </summary>
    Public Property lastgrabbed() As Integer
        Get
            Return PictureMemory.tick
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

    ''' <summary>
    ''' Filled by setcolorformats.
    ''' </summary>
    Private colorformats(30) As String

#End Region

#Region "keyboard clicks"
    ''' <summary>
    ''' True while this camera has asked for the global keyboard hook for idle-user detection, so
    ''' halt knows to release it.
    ''' </summary>
    Private kbhooked As Boolean = False

#End Region

#Region "Form Events"


    ''' <summary>
    ''' When the session is ending, abort is raised and, after the base handling, the message result
    ''' is forced to 1, which tells Windows the session may end. Once abort is set, every later
    ''' message gets the same result.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Message)
        'This procedure is to overide the stadart window proc to correct a bug wih user logoff, close on logoff
        If m.Msg = WM_QUERYENDSESSION Then 'this is a logoff, shutdown, reboot
            If globals.debugactive Then globals.logger.write("frmvcx queryendsession: this is a logoff, shutdown, or reboot")
            globals.abort = True
        End If
        MyBase.WndProc(m)
        If globals.abort = True Then
            m.Result = New IntPtr(1)
        End If
    End Sub

    ''' <summary>
    ''' Every close request is cancelled, so this camera form cannot be closed by the user; shutting
    ''' the camera down goes through shutdown or halt.
    ''' </summary>
    Private Sub VideoCaptureForm_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        e.Cancel = True
    End Sub

    ''' <summary>
    ''' Uploads the current frame straight from the control with its own FTP upload. With test True
    ''' the outcome is shown in a message box, and a failed test also raises LogEntry; outside test
    ''' mode the result is dropped.
    ''' </summary>
    Public Sub UploadOneFrame(ByVal ftphost As String, ByVal ftpuser As String, ByVal ftppassword As String, ByVal ftpdir As String, ByVal ftpfile As String, ByVal ftpport As Integer, ByVal picturequality As Integer, ByVal test As Boolean)
        Dim uploaded As Boolean = vcx.UploadFrame(ftphost, ftpuser, ftppassword, ftpdir, ftpfile, ftpport, picturequality)
        If test And Not uploaded Then
            RaiseEvent LogEntry("FTP Upload failed")
            MsgBox("Upload to " & ftphost & " as " & ftpuser & " failed ", MsgBoxStyle.Critical, "FTP Upload")
        ElseIf test Then
            MsgBox("Upload to " & ftphost & " as " & ftpuser & " succeeded ", MsgBoxStyle.Information, "FTP Upload")
        End If
    End Sub

#End Region

#Region "ups and downs"
#Region "sphere"
    ''' <summary>
    ''' Set by SetInputVideoSize when the size string changes and cleared by write_config, so it
    ''' marks settings not yet saved.
    ''' </summary>
    Public settingschanged As Boolean = False
    ''' <summary>
    ''' -1 means no device and -2 a URL or PTZ-only pseudo device; any other value is the position
    ''' in globals.devicelist, which also becomes vcx.VideoDeviceIndex.
    ''' </summary>
    Public deviceidx As Integer = -1

    ''' <summary>
    ''' set the device number to start with
    ''' </summary>
    ''' <remarks>
    ''' returns true when the device was found and its initialization was started
    ''' </remarks>
    Public Function setDevice(ByVal thisdevice As String, ByVal fcamnr As Integer, ByVal fdispcamnr As Integer) As Boolean
        ' Returns True only when thisdevice was recognised, the settings were read and DevInit was
        ' started. Init then finishes on that thread, so zoomer and mover may not exist yet when
        ' this returns.
        Dim returnvalue As Boolean = False
        deviceidx = -1
        camnr = fcamnr
        dispcamnr = fdispcamnr

        ' A name containing either pseudo-device name skips the device list; index -2 then also
        ' reaches vcx through reconnect.
        If thisdevice.IndexOf(WebVideoDeviceName) > -1 Or thisdevice.IndexOf(PTZOnlyDeviceName) > -1 Then
            deviceidx = -2
            cam.camdevice = thisdevice
        Else
            Dim idx As Integer
            ' There is no Exit For, so with equal names the last match wins; getDeviceList gives
            ' every entry a -n suffix, which keeps its names distinct.
            For idx = 0 To globals.devicelist.Length - 1
                If globals.devicelist(idx) = thisdevice Then
                    cam.camdevice = thisdevice
                    deviceidx = idx
                End If
            Next
        End If

        ' The placeholder picture is shown until frames arrive; backslashes anywhere in the path
        ' are turned into the platform separator.
        PictureBoxImage.Image = New Bitmap((globals.startpath & "img\offline.jpg").Replace("\", IO.Path.DirectorySeparatorChar))

        If deviceidx <> -1 Then
            ' Settings must be read before DevInit starts, because DevInit replays them onto the
            ' device in set_read_values.
            read_config()
            ' camurl can come back Nothing from the XML, and later code calls StartsWith on it.
            If cam.camurl Is Nothing Then cam.camurl = ""
            DevInitThread = New System.Threading.Thread(AddressOf DevInit)
            DevInitThread.Name = "Device Init " & thisdevice
            DevInitThread.Priority = System.Threading.ThreadPriority.AboveNormal
            ' The device index is set on this thread before the init thread starts, so DevInit's
            ' first connect already uses the right device.
            vcx.VideoDeviceIndex = deviceidx
            DevInitThread.Start()
            returnvalue = True
        End If
        Return returnvalue
    End Function

    ''' <summary>
    ''' Order matters here. PictureMemory gets its camera number first, and refreshvideosizes
    ''' connects once to list the formats. zoomer and mover must exist before set_read_values, which
    ''' zooms and reaches the PTZ head. initdone is set last.
    ''' </summary>
    Private Sub DevInit()
        If globals.debugactive Then globals.logger.write(camName() & " DevInit")
        PictureMemory.setCamNr(camnr)
        System.Windows.Forms.Application.DoEvents()
        refreshvideosizes(True)
        Me.Overlay = New Overlay
        If globals.debugactive Then globals.logger.write(camName() & " DevInit zoomer")
        zoomer = New ImageZoomer(camnr)
        System.Windows.Forms.Application.DoEvents()
        If globals.debugactive Then globals.logger.write(camName() & " DevInit mover")
        mover = New mover(camnr, globals.debugactive)
        ' The invert flags come from the ptz settings read by read_config; ptz_property refreshes
        ' them on later changes.
        mover.invertleftright = ptz.invertleftright
        mover.invertupdown = ptz.invertupdown
        If globals.debugactive Then globals.logger.write(camName() & " DevInit set configured values")
        System.Windows.Forms.Application.DoEvents()
        set_read_values()
        If globals.debugactive Then globals.logger.write(camName() & " DevInit done")
        Me.DevInitThread.Priority = System.Threading.ThreadPriority.Normal
        utils.Activity = " Init done"
        initdone = True
    End Sub

    Public Function getCamNr() As Integer
        Return camnr
    End Function

    ''' <summary>
    ''' Returns an empty string when the resolution may change and an explanation otherwise. The
    ''' video server and video saving each block a switch, and the server is checked first. Callers
    ''' treat any non-empty text as a refusal.
    ''' </summary>
    Public Function MaySwitchRes() As String
        Dim returnvalue As String = ""
        With Me.vserver_property
            If .active Then
                returnvalue = "This function is not available if the video server is active"
                RaiseEvent LogEntry(camName() & " No Size Switching with Video Server active")
            ElseIf Me.videosave_property.active Then
                returnvalue = "This function is not available if the video save is active"
                RaiseEvent LogEntry(camName() & " No Size Switching with Video Save active")
            End If
        End With
        Return returnvalue
    End Function


    ''' <summary>
    ''' switches to different resolution 
    ''' set to ...?params="resolution=640x480"
    ''' </summary>
    ''' <param name="params"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function switch(ByVal params As String) As String
        Dim returnvalue As String = Me.MaySwitchRes
        If returnvalue > "" Then Return returnvalue
        Dim oldcam = Me.cam
        Dim thisoutputsize As String = ""
        ' The colour-format suffix of the current size, from the comma on, is kept so it can be
        ' appended to the new size; for example ", YUY2" is kept from "640x480x30, YUY2".
        Dim currentinputvideosize As String = (Me.cam.inputvideosize)
        Dim thisformat As String = ""
        Dim oldzoom As Double
        Dim width As Integer = 0
        Dim height As Integer = 0
        oldzoom = Me.zoomer.zoom
        Dim idx As Integer
        Dim commapos As Integer

        If currentinputvideosize.IndexOf(",") > -1 Then
            commapos = currentinputvideosize.IndexOf(",")
            thisformat = currentinputvideosize.Substring(commapos)
        End If

        ' Example: params "resolution=320x240" with current size "640x480x30, YUY2" gives width
        ' 320 and height 240. If a listed size contains "320x240", inputvideosize becomes
        ' "320x240, YUY2" and outputsize "320x240"; the frame-rate part of the old string is not
        ' carried over.
        Dim resolutionregex As New System.Text.RegularExpressions.Regex("resolution=(\d+)x(\d+)")
        Dim resolutionmatch As System.Text.RegularExpressions.Match = resolutionregex.Match(params)

        If resolutionmatch.Success Then
            width = resolutionmatch.Groups(1).Value
            height = resolutionmatch.Groups(2).Value
            thisoutputsize = (resolutionmatch.Groups(1).Value) & "x" & (resolutionmatch.Groups(2).Value)
            For idx = 0 To camvideosizes.Length - 1
                If camvideosizes(idx).IndexOf(thisoutputsize) > -1 Then
                    Me.cam.inputvideosize = thisoutputsize & thisformat
                    Me.cam.outputsize = thisoutputsize
                    Exit For
                End If
            Next
            ' The device format and the zoomer sizes are set whether or not the loop found a
            ' listed size; only the cam fields depend on that match.
            Dim inputsize As New Size(width, height)

            Me.vcx.SetVideoFormat(inputsize.Width, inputsize.Height)
            zoomer.inputSize(inputsize)
            zoomer.OutputSize(thisoutputsize)
            ' The zoom from before the switch is reapplied, clamped by Zoom to
            ' cam.minzoom..cam.maxzoom, because the zoomer sizes just changed.
            Zoom(oldzoom)
            returnvalue = ""
            If globals.debugactive Then RaiseEvent LogEntry("Switched to " & thisoutputsize & ", zoom is " & Str(zoomer.zoom) & " now")
        Else
            ' The error is returned as an HTML fragment; success is the empty string.
            returnvalue = "<font color=""red""><b>Error:</b> Resolution not defined</font>"
        End If
        Return returnvalue
    End Function

    ''' <summary>
    ''' switches to maximum resolution
    ''' </summary>
    ''' <param name="width">returns maximum supported resolution from device</param>
    ''' <param name="height">returns maximum supported resolution from device</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function switchmax(ByRef width As Integer, ByRef height As Integer) As Boolean
        ' With height 0 on entry, width and height come back holding the current input size, and
        ' the device is switched to the listed size with the largest area. With a non-zero height
        ' it switches to exactly width x height. This ByRef pair is what lets maximgbytes switch
        ' back afterwards.
        Dim size As Size
        Dim returnvalue As Boolean
        Dim oldzoom As Double
        Dim theresult As String = Me.MaySwitchRes
        If theresult > "" Then
            Return False
        End If
        returnvalue = False
        oldzoom = Me.zoomer.zoom
        ' Example: for listed sizes 640x480 (307200 pixels) and 1280x720 (921600 pixels) the loop
        ' keeps 1280x720. On equal areas the earlier entry stays, because the test is strictly
        ' greater.
        Dim thisframeregex As New System.Text.RegularExpressions.Regex("(\d+)x(\d+)")
        Dim match As System.Text.RegularExpressions.Match
        If height = 0 Then
            Dim maxidx As Integer = -1
            Dim x As Integer
            match = thisframeregex.Match(Me.cam.inputvideosize)

            If match.Success Then
                width = match.Groups(1).Value
                height = match.Groups(2).Value
                Dim maxwidth As Integer = 0
                Dim maxheight As Integer = 0
                Dim maxsize As Integer = 0
                For x = 0 To camvideosizes.Length - 1
                    match = thisframeregex.Match(camvideosizes(x))
                    If match.Success Then
                        If CInt(match.Groups(1).Value) * CInt(match.Groups(2).Value) > maxsize Then
                            maxwidth = CInt(match.Groups(1).Value)
                            maxheight = CInt(match.Groups(2).Value)
                            maxsize = maxwidth * maxheight
                            maxidx = x
                        End If
                    End If
                Next
                ' maxidx stays -1 when no listed size parses, and size then keeps its default of
                ' 0x0.
                If maxidx > -1 Then
                    size = New Size(maxwidth, maxheight)
                End If
            Else
                ' If the current size string has no NxM part, the function returns False before
                ' switching.
                Return returnvalue
            End If
        Else
            size = New Size(width, height)
        End If
        ' Success means switch returned the empty string; a refusal or an unparsable resolution
        ' gives False.
        returnvalue = Me.switch("resolution=" & Trim(Str(size.Width)) & "x" & Trim(Str(size.Height))) = ""
        Return returnvalue
    End Function


    ''' <summary>
    ''' returns maximum resolution image bytes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function maximgbytes() As Byte()
        ' Returns Nothing when the switch is refused or the frame cannot be turned into bytes. The
        ' first switchmax fills width and height with the old size, so the second call at the end
        ' switches back to it.
        Dim maximg As Image
        Dim i As Integer
        Dim returnvalue As Byte() = Nothing
        Dim height As Integer = 0
        Dim width As Integer = 0

        If switchmax(width, height) Then
            Try
                i = 0
                ' Polls up to 16 times, 350 ms apart, for the device to deliver a frame at the new
                ' size. Once a frame has width or the tries run out, a fresh frame is grabbed and
                ' kept if it has width. An exception in one try is swallowed so the next try runs.
                Do
                    Try
                        i = i + 1
                        Threading.Thread.Sleep(350)
                        maximg = Me.vcxGrabFrame
                        ' Software zoom is applied unless the driver zooms itself.
                        If cam.driverzoom = False Then maximg = zoomer.getimage(maximg)
                        If globals.debugactive Then globals.logger.write("get highres picture try # " & i & " " & maximg.Width & "x" & maximg.Height)

                        If maximg.Width > 0 Or i > 15 Then
                            maximg = Me.vcxGrabFrame
                            If maximg.Width > 0 Then
                                Exit Do
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                    If i > 15 Then Exit Do
                Loop

                ' The caption is drawn on the large picture whenever captions are active.
                If Me.CaptionInfo.Active Then
                    maximg = Me.Overlay.drawText(maximg, Me.CaptionInfo, True)
                End If

                returnvalue = img2bytes(maximg)
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("Error in MaxImgBytes: " & ex.Message)
            End Try
            ' Switches back using the size captured by the first call; this runs even when making
            ' the bytes failed.
            switchmax(width, height)
        End If
        Return returnvalue

    End Function

#Region "cam"
    Public videorecordvisible As Boolean
    Public Property cam_property() As camstruc
        Get
            Return Me.cam
        End Get
        Set(ByVal Value As camstruc)
            ' The old active state, size, frame rate, driver zoom and zoom are captured before
            ' Value replaces cam, because every decision below compares old with new. webcamtext
            ' is always overwritten with the project info.
            Dim wasactive As Boolean = cam.active
            Dim inputsizeold As String = Me.cam.inputvideosize
            Dim restartvserver As Boolean = False
            Dim restartcam As Boolean = False
            Dim oldfps As Double = Me.cam.framerates
            Dim driverzoom As Boolean = Me.cam.driverzoom
            Dim zoomv As Double = Me.zoomer.zoom

            Me.cam = Value
            Me.cam.webcamtext = globals.config.Projectinfo

            If Me.cam.camurl.StartsWith("http://") Then
                If Me.cam.campw > "" Then
                    Dim uri As New System.Uri(Me.cam.camurl)
                    Me.vcx.VideoSourceURL = "http://" & cam.camuser & ":" & cam.campw & "@" & uri.Host & ":" & uri.Port & (uri.AbsolutePath)
                Else
                    Me.vcx.VideoSourceURL = Me.cam.camurl
                End If
                vcx.VideoDeviceIndex = -2
                vcx.AudioDeviceIndex = -1
            End If

            ' noaudio forces no audio device, whatever the settings say.
            If noaudio Then
                vcx.AudioDeviceIndex = -1
            End If

            ' A new positive frame rate sets the timer period to 1000 / fps ms, so 5 fps gives 200
            ' ms, and sets the capture rate to match.
            If oldfps <> Me.cam.framerates And Me.cam.framerates > 0 Then
                TimerGrabFrame.Enabled = False
                TimerGrabFrame.Interval = CInt(1000 / Me.cam.framerates)
                TimerGrabFrame.Enabled = True
                vcx.CaptureRate = Me.cam.framerates
            End If

            ' A changed input size on a camera that stays active needs a close and reopen, done
            ' further down.
            If inputsizeold <> Me.cam.inputvideosize Then
                If wasactive Then
                    If Me.cam.active Then
                        restartcam = True
                    End If
                End If
            End If

            ' An activation change opens or closes the device. When the camera goes inactive, a
            ' running video server is switched off through vserver_property first, since it
            ' streams from this device.
            If wasactive <> Me.cam.active Then
                TimerGrabFrame.Enabled = False
                TimerGrabFrame.Interval = CInt(1000 / Me.cam.framerates)
                TimerGrabFrame.Enabled = True
                vcx.CaptureRate = Me.cam.framerates

                If vserver.active And Not Me.cam.active Then
                    vserver.active = False
                    vserver_property = vserver
                End If
                cam_open_or_close(Me.cam.active)
            Else
                If oldfps <> Me.cam.framerates And Me.cam.framerates > 0 Then
                    TimerGrabFrame.Enabled = False
                    TimerGrabFrame.Interval = CInt(1000 / Me.cam.framerates)
                    TimerGrabFrame.Enabled = True
                    vcx.CaptureRate = Me.cam.framerates
                End If
                ' Restart order: stop the video server, close, reopen, start the server again if
                ' it had been running, then flag its conditions for a recheck.
                If restartcam Then
                    UpdateServerLog = "Restart Cam " & Me.camName
                    If vserver.active Then
                        UpdateServerLog = "Restart Video Server" & Me.camName
                        restartvserver = True
                        manage_vserver(False)
                    End If
                    cam_open_or_close(False)
                    cam_open_or_close(True)
                    If restartvserver Then
                        manage_vserver(True)
                    End If
                    vserver.videocheckconditions = True
                End If
            End If
            ' When driver zoom is switched on an active camera: if it was on, the head's internal
            ' zoom is reset first with zoom_internal 0. The old zoom is then reapplied through
            ' Zoom, which chooses driver or software zoom from the new setting.
            If Me.cam.active And Me.cam.driverzoom <> driverzoom Then
                If driverzoom = True Then
                    If Not mover Is Nothing Then
                        ptzEnqueue("zoom_internal", 0)
                    End If
                End If
                Me.Zoom(zoomv)
            End If
        End Set
    End Property
#End Region

#Region "sphere property"
    Public Property ptz_property() As PtzSettings
        Get
            Return ptz
        End Get
        Set(ByVal Value As PtzSettings)
            ' The head is opened or closed only when active changes. The invert flags are copied
            ' on every assignment, and failures are ignored when mover does not exist yet.
            Dim sphereactive As Boolean = ptz.active

            ptz = (Value)
            If sphereactive <> ptz.active Then
                sphere_open_or_close(ptz.active)
            End If
            Try
                Me.mover.invertupdown = ptz.invertupdown
                Me.mover.invertleftright = ptz.invertleftright

            Catch ex As Exception
            End Try
        End Set
    End Property
#End Region

#Region "videoserver"
    Public vserverstarting As Boolean = False
    Public recordrunning As Boolean
    ''' <summary>
    ''' Public settings structures. Assigning them through the matching *_property setter is what
    ''' starts or stops workers; writing the fields directly does not.
    ''' </summary>
    Public cam As camstruc = Nothing
    Public ptz As PtzSettings = Nothing
    Public vserver As vserverstruc = Nothing
    Public ftp As ftpstruc = Nothing
    Public localsave As localsavestruc = Nothing
    Public videosave As videosavestruc = Nothing
    Public CaptionInfo As CaptionStruc = Nothing
    Public serverpasswordmotion As String
    Public serverpasswordtilt As String
    Public serverpasswordcamera As String
    ''' <summary>
    ''' Incremented once per grabbed frame when cam.showframerate is set; nothing here resets it.
    ''' </summary>
    Public framescaptured As Integer = 0

    Public Property vserver_property() As vserverstruc
        Get
            Return vserver
        End Get
        Set(ByVal Value As vserverstruc)
            ' Compares the old structure with Value field by field. A new WMT version reloads the
            ' profile list, and a new profile name is looked up in vprofiles, deactivating the
            ' server if it is absent. A new audio device triggers a short reconnect. A change of
            ' active starts or stops the server unless video saving is on.
            Dim oldvs As vserverstruc = vserver
            Dim restartserver As Boolean = False
            vserver = (Value)
            If oldvs.vwmtversion <> vserver.vwmtversion Then
                SetVprofiles()
            End If
            If oldvs.vprofile <> vserver.vprofile Then
                If oldvs.active And vserver.active Then
                    restartserver = True
                End If
                ' currentvsprofile is the index of vprofile in vprofiles, or -1 when the name is
                ' not listed; vserver_start passes it to vcx.ProfileIndex.
                vserver.currentvsprofile = -1
                vserver.videocheckconditions = True
                If vprofiles Is Nothing Then SetVprofiles()
                Dim idx As Integer
                For idx = 0 To vprofiles.Length - 1
                    If vserver.vprofile = vprofiles(idx) Then
                        vserver.currentvsprofile = idx
                        Exit For
                    End If
                Next
                If vserver.currentvsprofile = -1 Then
                    'profile invalid
                    vserver.active = False
                End If
            End If
            If oldvs.vaudiodevice <> vserver.vaudiodevice Then
                ' reconnect(True) is the short reconnect: it reapplies the audio device without
                ' refreshing the size list.
                reconnect(True)
            End If
            ' The video server and video saving exclude each other; while saving is on, any
            ' request to run the server is dropped.
            If Me.videosave.active Then
                vserver.active = False
                If globals.debugactive Then globals.logger.write("VideoSave active, attempt to start Video Server??")
            Else
                If (oldvs.active <> vserver.active) Then
                    manage_vserver(vserver.active)
                    Me.vserver.videocheckconditions = True
                ElseIf restartserver Then
                    'Server is restarted
                    UpdateServerLog = "Restarting Video Server " & camName()
                    vserver_stop()
                    manage_vserver(vserver.active)
                End If
                Me.vserver.videocheckconditions = True
                If globals.debugactive Then globals.logger.write("vserver set " & vserver.ToString)
            End If
        End Set
    End Property

    Public Property videosave_property() As videosavestruc
        Get
            ' When a saver exists, its copy of the settings is returned, so the fields it
            ' maintains are current. Without a saver, active and svactive are forced off.
            If videosaver IsNot Nothing Then
                videosave.svkeeprecordinguntil = 0
                videosave = videosaver.videosave_property
            End If
            If videosave.active And videosaver Is Nothing Then
                videosave.active = False
                videosave.svactive = False
            End If
            Return videosave
        End Get
        Set(ByVal Value As videosavestruc)
            ' A SingleFrameMotion recording with trigger 0 and no auto trigger is switched off and
            ' logged. Starting is refused while the video server is active. On start a VideoSaver
            ' is created for this camera. On stop the final settings are pushed to it, its state
            ' is read back and it is dropped. Any other change is passed to the running saver.
            Dim oldvideosave As videosavestruc = videosave
            videosave = Value
            If globals.debugactive AndAlso videosave.svfilenametimebased <> oldvideosave.svfilenametimebased Then
                globals.logger.write("Save Video Time Based now " & videosave.svfilenametimebased.ToString)
            End If
            If videosave.svrecordtype = "SingleFrameMotion" AndAlso videosave.svmotiontrigger = 0 AndAlso Not videosave.svautotrigger Then
                UpdateServerLog = "Video Save Motion Detection " & camName() & " deactivated, Motion Trigger was 0"
                videosave.active = False
            End If
            If oldvideosave.active <> videosave.active Then
                If videosave.active Then
                    If vserver.active Then
                        If globals.debugactive Then globals.logger.write("VideoServer active, attempt to start Video Save??")
                        videosave.active = False
                        ' Leaving here keeps videosave with active False and no saver created.
                        Exit Property
                    End If
                    videosaver = New VideoSaver(camnr)
                    videosaver.videosave_property = videosave
                ElseIf videosaver IsNot Nothing Then
                    videosaver.videosave_property = videosave
                    videosave = videosaver.videosave_property
                    videosave.svkeeprecordinguntil = 0
                    videosaver = Nothing
                End If
            ElseIf videosaver IsNot Nothing Then
                videosaver.videosave_property = videosave
            End If
        End Set
    End Property

    Public Property localsave_property() As localsavestruc
        Get
            Return localsave
        End Get
        Set(ByVal Value As localsavestruc)
            ' verify_motion works on Value's own copy of motion, so a cleared email server or
            ' disabled email flags carry into localsave. Saving stops when the interval is 0, and
            ' motion saving stops when the trigger is 0 without auto trigger. setDoMotionCheck
            ' then recomputes motion detection from both features. A LocalSaver is created on an
            ' off-to-on change and dropped on an on-to-off change after receiving the final
            ' settings; otherwise a running saver gets the new settings.
            Dim wasactive As Boolean = localsave.active
            verify_motion(Value.motion, "Local Save")
            localsave = Value
            If localsave.active AndAlso localsave.saveinterval = 0 Then
                localsave.active = False
                UpdateServerLog = "Local Save " & camName() & " deactivated, Save Interval was 0"
            End If
            If localsave.motion.motioncheck AndAlso localsave.motion.MotionTrigger = 0 AndAlso Not localsave.motion.AutoTrigger Then
                UpdateServerLog = "Local Save Motion Detection " & camName() & " deactivated, Motion Trigger was 0"
                localsave.active = False
            End If
            setDoMotionCheck()
            If wasactive <> localsave.active Then
                If localsave.active Then
                    localsaver = New LocalSaver(camnr)
                    localsaver.localsave_property = localsave
                Else
                    If localsaver IsNot Nothing Then
                        localsaver.localsave_property = localsave
                    End If
                    localsaver = Nothing
                End If
            ElseIf localsaver IsNot Nothing Then
                localsaver.localsave_property = localsave
            End If
        End Set
    End Property

    Public Property ftp_property() As ftpstruc
        Get
            Return ftp
        End Get
        Set(ByVal Value As ftpstruc)
            ' Same flow as localsave_property, applied to FTP upload and ftpSaver.
            Dim wasactive As Boolean = ftp.active
            verify_motion(Value.motion, "FTP")
            ftp = Value
            If ftp.active AndAlso ftp.saveinterval = 0 Then
                ftp.active = False
                UpdateServerLog = "FTP Upload " & camName() & " deactivated, Save Interval was 0"
            End If
            If ftp.motion.motioncheck AndAlso ftp.motion.MotionTrigger = 0 AndAlso Not ftp.motion.AutoTrigger Then
                UpdateServerLog = "FTP UPload Motion Detection " & camName() & " deactivated, Motion Trigger was 0"
                ftp.active = False
            End If
            setDoMotionCheck()
            If wasactive <> ftp.active Then
                If ftp.active Then
                    ftpsaver = New ftpSaver(camnr)
                    ftpsaver.ftp_property = ftp
                Else
                    If ftpsaver IsNot Nothing Then
                        ftpsaver.ftp_property = ftp
                    End If
                    ftpsaver = Nothing
                End If
            ElseIf ftpsaver IsNot Nothing Then
                ftpsaver.ftp_property = ftp
            End If
        End Set
    End Property

    Public Property CaptionInfo_property() As CaptionStruc
        Get
            Return CaptionInfo
        End Get
        Set(ByVal Value As CaptionStruc)
            CaptionInfo = Value
        End Set
    End Property

    Public Property motionpiclocalsave_property() As motionpicturestruc
        Get
            Return motionpiclocalsave
        End Get
        Set(ByVal Value As motionpicturestruc)
            motionpiclocalsave = Value
        End Set
    End Property

    Public Property motionpicftp_property() As motionpicturestruc
        Get
            Return motionpicftp
        End Get
        Set(ByVal Value As motionpicturestruc)
            motionpicftp = Value
        End Set
    End Property

    ''' <summary>
    ''' Acts only when the camera was both running and active. It closes the device and warns. If
    ''' the FTP or local-save motion settings ask for emails on no motion, it sends a device-lost
    ''' message with plain and HTML bodies to that feature's address through that feature's mail
    ''' server.
    ''' </summary>
    Public Sub OnDeviceLost(ByVal sender As Object, ByVal e As System.EventArgs)
        If cam.camrunning And cam.active Then
            cam_open_or_close(False)
            WarningServerLog = Me.camName & " Device lost"
            Beep()
            If ftp.motion.motionemailonnomotion Then
                'send email
                Dim email_smtp As String = ftp.motion.emailserver
                Dim email_user As String = ftp.motion.emailuser
                Dim email_pw As String = ftp.motion.emailpassword
                Dim email_subject As String = Me.camName & " device lost"
                Dim email_message As String = Nothing
                email_message = ("At " & DateString & " " & TimeString & " " & Projectinfo & " detected that the device is disconnected.")

                Dim email_html As String = "<h1>" & Me.camName & " Device lost</h1>At " & DateString & " " & TimeString & " " & Projectinfo & " detected that the device is disconnected."
                send_email(config.UserName & " <" & config.Email & ">", ftp.motion.motionemail, email_smtp, email_user, email_pw, email_subject, email_message, email_html, "")

            End If

            If localsave.motion.motionemailonnomotion Then
                'send email
                Dim email_smtp As String = localsave.motion.emailserver
                Dim email_user As String = localsave.motion.emailuser
                Dim email_pw As String = localsave.motion.emailpassword
                Dim email_subject As String = Me.camName & " device lost"
                Dim email_message As String = Nothing
                email_message = ("At " & DateString & " " & TimeString & " " & Projectinfo & " detected that the device is disconnected.")

                Dim email_html As String = "<h1>" & Me.camName & " Device lost</h1>At " & DateString & " " & TimeString & " " & Projectinfo & " detected that the device is disconnected."
                send_email(config.UserName & " <" & config.Email & ">", localsave.motion.motionemail, email_smtp, email_user, email_pw, email_subject, email_message, email_html, "")

            End If
            Beep()
        End If
    End Sub


    ''' <summary>
    ''' Counts consecutive calls made while the server runs with no clients; on the 31st call it
    ''' stops the server in the background and resets. Any client resets the count.
    ''' TimerGrabFrame_Elapsed calls this once every framerates × 10 ticks, about 10 s at a timer
    ''' period of 1000 / framerates ms, so an idle on-demand server stops after roughly five
    ''' minutes.
    ''' </summary>
    Public Sub manage_vsondemand()
        Static stopctr As Integer = 0
        If vserver.vserverrunning And streamingclients = 0 Then
            stopctr += 1
            If stopctr > 30 Then
                vserver_stopit()
                stopctr = 0
            End If
        End If
        If streamingclients > 0 Then
            stopctr = 0
        End If
    End Sub

#End Region

#Region "video preview"

    ''' <summary>
    ''' Returns the result of connecting. The preview settings are applied even when the connect
    ''' failed, and any exception gives False.
    ''' </summary>
    Private Function OpenPreviewWindow() As Boolean
        Dim returnvalue As Boolean
        Try
            returnvalue = vcxConnected(True)
            vcx.Preview = True
            vcx.PreviewScale = True 'Scales up the image in the preview windows to the render window.
            vcx.PreviewAudio = cam.previewaudio
            vcx.UseVideoFilter = 2
        Catch ex As Exception
            returnvalue = False
            If globals.debugactive Then globals.logger.write("OpenPreviewWindow error " & ex.Message)
        End Try
        Return returnvalue
    End Function

    ''' <summary>
    ''' Disconnects and hides the form; errors are only logged.
    ''' </summary>
    Public Sub ClosePreviewWindow()
        Try
            vcxConnected(False)
            vcx.Preview = False
            Me.Visible = False

        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("ClosePreviewWindow Error " & ex.Message)
        End Try
    End Sub

#End Region

#End Region

#Region "connections"
#Region "Local Preview Capture Notification Event"
    ' These methods outputs a statement to a log mechanism when the window containing 
    ' the video control has caught notifications for capture start/stop.  This is one way
    ' to keep an application in sync with the state of the control.
    Public Sub OnCaptureEnd(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateServerLog = Me.camName & " Capture End Event detected"
    End Sub

    Public Sub OnCaptureStart(ByVal sender As Object, ByVal e As System.EventArgs)
        UpdateServerLog = Me.camName & " Capture Start Event detected"
    End Sub
#End Region

    ''' <summary>
    ''' Each request adds a client and logs the count in singular or plural form; with
    ''' config.AudioFeedback the start sound plays first.
    ''' </summary>
    Public Sub OnConnectionRequest(ByVal sender As System.Object, ByVal e As AxVIDEOCAPXLib._DVideoCapXEvents_ConnectionRequestEvent)
        If config.AudioFeedback Then
            player.setfile(soundwmvstart)
            player.PlayWav()
        End If
        streamingclients += 1
        If streamingclients > 1 Then
            Dim clientsstring As String = Trim(Str(streamingclients)) & " clients"
            UpdateServerLog = "Client " & e.fromAddress & " requested videostream " & Me.camName & ": " & clientsstring & " active"
        Else
            Dim clientsstring As String = Trim(Str(streamingclients)) & " client"
            UpdateServerLog = "Client " & e.fromAddress & " requested videostream " & Me.camName & ": " & clientsstring & " active"
        End If
    End Sub

    ''' <summary>
    ''' Each closed connection removes a client. When the count reaches 0 on an on-demand server,
    ''' the server is stopped in the background at once, without waiting for manage_vsondemand.
    ''' </summary>
    Public Sub OnConnectionClosed(ByVal sender As System.Object, ByVal e As AxVIDEOCAPXLib._DVideoCapXEvents_ConnectionClosedEvent)
        If config.AudioFeedback Then
            player.setfile(soundwmvstop)
            player.PlayWav()
        End If
        streamingclients -= 1
        If streamingclients > 1 Then
            UpdateServerLog = "Client " & e.fromAddress & " ended videostream " & Me.camName & ": " & Trim(Str(streamingclients)) & " clients active"
        ElseIf streamingclients = 1 Then
            UpdateServerLog = "Client " & e.fromAddress & " ended videostream " & Me.camName & ": one person enjoying your stream"
        Else
            UpdateServerLog = "Client " & e.fromAddress & " ended videostream " & Me.camName & ": video server idle"
        End If
        If streamingclients = 0 And vserver.vsondemand Then
            vserver_stopit()
        End If
    End Sub
#End Region

#Region "audio"

    ''' <summary>
    ''' Fills the global audiodevices and audiochannels tables once for the program. It returns
    ''' early without a video device, with noaudio, or when audiodevices(0) already holds a name. It
    ''' connects once to check for a tuner, then connects with each audio device in turn and records
    ''' its name and up to 11 input names. stage tracks the current step for the error log.
    ''' </summary>
    Public Sub SetAudioDevices()
        If globals.debugactive Then globals.logger.write("Set Audio Devices")
        Dim devicenr As Integer
        Dim stage As String = ""
        Dim videoconnected As Boolean = vcx.Connected
        Dim VideoDeviceIndex As Integer = vcx.VideoDeviceIndex
        Dim idx As Integer
        Dim channels As Integer

        Try
            stage = "have video devices"
            If vcx.VideoDeviceIndex < 0 Then
                Exit Sub
            End If
            stage = "connect"
            If noaudio Then Exit Sub
            Dim numdevices As Integer = vcx.GetAudioDeviceCount
            ' The tables are sized from the device count; an empty first entry is taken as the
            ' sign that they were never filled.
            If globals.audiodevices(0) = "" Then
                ReDim globals.audiodevices(numdevices)
                ReDim globals.audiochannels(numdevices, 10)
            Else
                Exit Sub
            End If
            Try
                If vcxConnected(True) Then
                    ' SetTunerChannel(-1) is used as a query: a result of 0 or more marks the
                    ' device as a tuner.
                    channels = vcx.SetTunerChannel(-1)
                    If channels >= 0 Then
                        Me.cam.isTuner = True
                    End If
                    stage = "connected"
                Else
                    WarningServerLog = "Failed to connect to " & Me.camName
                End If
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("SetAudioDevices Error " & ex.Message)
            End Try
            Try
                For devicenr = 0 To vcx.GetAudioDeviceCount() - 1
                    stage = "read " & vcx.GetAudioDeviceName(devicenr)
                    ' Each audio device is selected while the device is disconnected, then
                    ' connected to read its inputs.
                    vcxConnected(False)
                    vcx.AudioDeviceIndex = devicenr
                    If vcxConnected(True) = True Then
                        audiodevices(devicenr) = vcx.GetAudioDeviceName(devicenr)
                        If globals.debugactive Then globals.logger.write("Set Audio Channels for " & audiodevices(devicenr))
                        devicenr = vcx.AudioDeviceIndex
                        ' Min(count - 1, 10) caps the inputs at indexes 0 to 10, the second
                        ' dimension of audiochannels; a device with 3 inputs fills 0 to 2.
                        For idx = 0 To System.Math.Min(vcx.GetAudioInputCount() - 1, 10)
                            audiochannels(devicenr, idx) = vcx.GetAudioInputName(idx)
                            If globals.debugactive Then globals.logger.write(audiochannels(devicenr, idx))
                        Next
                    Else
                        If globals.debugactive Then globals.logger.write("Failed to connect while analyzing audio devices")
                    End If
                Next
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("SetAudioDevice " & stage & " error " & ex.Message)
            End Try
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("SetAudioDevices " & stage & " Error: " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Video Server"

#Region "manage"
    Public Delegate Sub manage_vserverCallback(ByVal dostart As Boolean)

    ''' <summary>
    ''' Motion detection is held off while the server starts or stops and is restored afterwards,
    ''' and the wait cursor is shown meanwhile. Starting needs a connected device and a stopped
    ''' server; stopping needs a running one. Both go through Invoke when vcx belongs to another
    ''' thread. ListedUpdate is raised in every case.
    ''' </summary>
    Public Sub manage_vserver(ByVal dostart As Boolean)
        ' Kept across calls; reset to 0 on each start and whenever clients are connected.
        Static streamerstopctr As Integer = 0
        Dim oldmotiondetection As Boolean = domotioncheck
        domotioncheck = False
        Try
            Me.Cursor = Cursors.WaitCursor
        Catch ex As Exception
        End Try
        If dostart Then
            If vserver.vserverrunning = False Then
                If vcx.Connected Then
                    Activity = "Start Video Server"
                    If vcx.InvokeRequired Then
                        If globals.debugactive Then globals.logger.write("VserverStart invoked")
                        Dim d As New VserverStartCallback(AddressOf vserver_start)
                        Me.Invoke(d)
                    Else
                        vserver_start()
                    End If
                    statechanged = True
                    streamerstopctr = 0
                End If
            End If
        Else
            If vserver.vserverrunning Then
                If vcx.InvokeRequired Then
                    If globals.debugactive Then globals.logger.write("VserverStop invoked")

                    Dim d As New VserverStopCallback(AddressOf vserver_stop)
                    Me.Invoke(d)
                Else
                    vserver_stop()
                End If
                statechanged = True
                If vserver.vsondemand And vserver.vserverrunning And streamingclients = 0 And vserver.vsbroadcast = False Then
                    streamerstopctr += 1
                    If streamerstopctr > 30 Then
                        vserver_stopit()
                        streamerstopctr = 0
                    End If
                End If
                If streamingclients > 0 Then
                    streamerstopctr = 0
                End If
            End If
        End If
        RaiseEvent ListedUpdate()

        domotioncheck = oldmotiondetection

        Try
            Me.Cursor = Cursors.Default
        Catch ex As Exception
        End Try

    End Sub
#End Region

#Region "vserver"
    ''' <summary>
    ''' Does nothing under noaudio or while another start is still in progress. After vserver_ok
    ''' passes, it sets the WMT version and profile, reconnects only if the audio device or input
    ''' differs, and restores the previous connected state. It then either pushes to vsbroadcasturl
    ''' or listens on vport for up to vclients clients. A failed reconnect leaves without changing
    ''' active; an exception clears both running and active.
    ''' </summary>
    Public Sub vserver_start()
        If noaudio Then Exit Sub
        Static vstarting As Boolean = False
        If vstarting = False Then
            Try
                vstarting = True
                If Me.vserver_ok Then
                    Dim connectedvcx As Boolean = vcx.Connected
                    ' Val turns the port text into a number: "8090" gives 8090, and text without
                    ' leading digits gives 0.
                    Dim port As Double = Val(vserver.vport)

                    UpdateServerLog = "Start Video Server " & Me.camName & " on port " & Str(port)
                    vcx.WMTVersion = vserver.vwmtversion
                    vcx.ProfileIndex = vserver.currentvsprofile
                    If (vcx.AudioDeviceIndex <> vserver.vaudiodevice) Or vcx.AudioInputIndex <> vserver.vaudiochannel Then
                        vcxConnected(False)
                    End If
                    vcx.AudioDeviceIndex = vserver.vaudiodevice
                    vcx.AudioInputIndex = vserver.vaudiochannel
                    ' connectedvcx is the state from before the audio change, so a device that was
                    ' disconnected stays disconnected and this call still returns True.
                    If vcxConnected(connectedvcx) = False Then
                        If globals.debugactive Then globals.logger.write("Failed to connect to cam in vserver_start")
                        WarningServerLog = "Failed to (re)connect to cam device in Video Server Start"
                        Exit Try
                    End If

                    ' The stream metadata is a pipe-separated list built from the camera name,
                    ' user name and project info.
                    vcx.WMAttributes = cam.name & "|" & config.UserName & "|" & Projectinfo & " www.webcam-vendor.example|rating is 5|" & cam.name
                    If debugactive Then
                        If vserver.vsbroadcast Then
                            globals.logger.write("Video Server Broadcast: URL " & vserver.vsbroadcasturl & " WMTVersion " & vserver.vwmtversion.ToString & " Profile " & vserver.vprofile & " #" & vserver.currentvsprofile.ToString & " Author: " & config.UserName)
                        Else
                            globals.logger.write("Video Server Properties: port " & Str(port) & " WMTVersion " & vserver.vwmtversion.ToString & " Profile " & vserver.vprofile & " #" & vserver.currentvsprofile.ToString & " Author: " & config.UserName)
                        End If
                    End If
                    If vserver.vsbroadcast Then
                        Dim startbroadcastresult As Integer
                        startbroadcastresult = vcx.StartBroadcastPush(vserver.vsbroadcasturl, vserver.vsusername, vserver.vspassword)
                        ' 0 means success for both broadcast calls. Any other code is only logged
                        ' and leaves vserverrunning unchanged, while active is still set True
                        ' below.
                        If startbroadcastresult = 0 Then
                            vserver.vserverrunning = True
                            If globals.debugactive Then globals.logger.write("video server startbroadcast: " & Str(startbroadcastresult))
                        Else
                            If globals.debugactive Then globals.logger.write("video server startbroadcast failed: " & Str(startbroadcastresult))
                        End If
                    Else
                        Dim startbroadcastresult As Integer
                        startbroadcastresult = vcx.StartBroadcast(port, Val(vserver.vclients))
                        If startbroadcastresult = 0 Then
                            vserver.vserverrunning = True
                            If globals.debugactive Then globals.logger.write("video server startbroadcast: " & Str(startbroadcastresult))
                        Else
                            If globals.debugactive Then globals.logger.write("video server startbroadcast failed: " & Str(startbroadcastresult))
                        End If
                    End If
                    If vserver.vsondemand Then
                        UpdateServerLog = "Video Server " & camName() & " configured for " & vserver.vclients & " clients"
                    Else
                        UpdateServerLog = "Video Server " & camName() & " ready for " & vserver.vclients & " clients"
                    End If
                    vserver.active = True
                Else
                    vserver.active = False
                End If
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("vserver start failed " & ex.Message & vbNewLine & ex.StackTrace)
                UpdateServerLog = "Video Server " & Me.camName & " start failed " & ex.Message
                vserver.vserverrunning = False
                vserver.active = False
            End Try
            vstarting = False
        Else
            If globals.debugactive Then globals.logger.write("vserver start called already")
        End If
    End Sub

    ''' <summary>
    ''' Starts the listening broadcast for an on-demand, non-push server that is not running yet.
    ''' vserverrunning is set before the call whatever its result, and vserverstarting is cleared.
    ''' </summary>
    Public Sub mmsstart()
        If vserver.vsondemand And Not vserver.vserverrunning And vserver.vsbroadcast = False Then
            vserver.vserverrunning = True
            Dim port As Double = Val(vserver.vport)
            Dim startbroadcastresult As Integer
            UpdateServerLog = "Video Server Cam " & fvcx(camnr).camName & " starting on demand port " & vserver.vport
            startbroadcastresult = vcx.StartBroadcast(port, Val(vserver.vclients))
            vserverstarting = False
            If globals.debugactive Then globals.logger.write("video server startbroadcast: " & Str(startbroadcastresult))
        End If
    End Sub

    ''' <summary>
    ''' A static flag drops nested calls. The actual stop runs on a thread through vserver_stopit,
    ''' while this method marks the server inactive and zeroes the client count straight away
    ''' without waiting for that thread.
    ''' </summary>
    Public Sub vserver_stop()
        Static stopping As Boolean = False
        If stopping = False Then
            stopping = True
            Try
                If vserver.vserverrunning Then
                    If globals.debugactive Then globals.logger.write("vserver stop")
                    vserver_stopit()
                End If
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("stop vserver error " & ex.Message)
            End Try
            vserver.active = False
            UpdateServerLog = "Video Server " & Me.camName & " inactive."
            streamingclients = 0
            stopping = False
        End If
    End Sub

    ''' <summary>
    ''' Runs on the thread started by vserver_stopit. An on-demand server keeps active True after
    ''' stopping; exceptions are ignored.
    ''' </summary>
    Public Sub vserver_stoping()
        UpdateServerLog = "Stop Video Server " & Me.camName & " ..."
        Try
            vcx.StopBroadcast()
            vserver.vserverrunning = False
            If vserver.vsondemand = False Then
                vserver.active = False
            End If
            UpdateServerLog = "Stopped videoserver " & camName() & " on port " & vserver.vport
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each call starts a new thread, and nothing waits for it to finish.
    ''' </summary>
    Public Sub vserver_stopit()
        Dim VServerStopThread As System.Threading.Thread
        VServerStopThread = New System.Threading.Thread(AddressOf vserver_stoping)
        VServerStopThread.Name = "vserver_stopit " & camName()
        VServerStopThread.Start()
    End Sub

    Public Function vserver_ok() As Boolean
        Dim returnvalue As Boolean = True
        If Not vserver.vsbroadcast Then
            ' globals.fvcx is indexed 0 to MaxDevices by camera number; this camera and empty
            ' slots are skipped.
            For i As Integer = 0 To MaxDevices
                If i <> Me.camnr Then
                    If Not globals.fvcx(i) Is Nothing Then
                        Dim avs = globals.fvcx(i).vserver_property
                        If avs.vport = vserver.vport Then
                            If globals.fvcx(i).vserver_property.active Then
                                WarningServerLog = "Video Server Ports collision Cam " & Me.camName & " and Cam " & globals.fvcx(i).camName
                                returnvalue = False
                                GoTo vserverout
                            End If
                        End If
                    End If
                End If
            Next
        End If
        If vserver.vaudiochannel = -1 Then
            WarningServerLog = "Video Server Cam " & Me.camName & " AudioChannel not set"
            returnvalue = False
        End If
        If vserver.vaudiodevice = -1 Then
            WarningServerLog = "Video Server Cam " & Me.camName & " AudioDevice not set"
            returnvalue = False
        End If
        If vserver.vprofile = "" Then
            WarningServerLog = "Video Server Cam " & Me.camName & " Video Profile not set"
            returnvalue = False
        End If
        If vserver.vsbroadcast Then
            Try
                If vserver.vsbroadcasturl.ToLower.StartsWith("http://") = False Or vserver.vsbroadcasturl.Length < 8 Then
                    WarningServerLog = "Broadcast URL for Video Server Push Broadcast not set"
                    returnvalue = False
                End If
                If vserver.vsusername = "" Then
                    WarningServerLog = "User Name for Video Server Push Broadcast not set"
                    returnvalue = False
                End If
                If vserver.vspassword = "" Then
                    WarningServerLog = "Password for Video Server Push Broadcast not set"
                    returnvalue = False
                End If
            Catch ex As Exception
                WarningServerLog = "Configuration for Video Server Push Broadcast not complete"
                returnvalue = False
            End Try
        End If
vserverout:
        Return returnvalue
    End Function

#End Region

#End Region

    ''' <summary>
    ''' A 2 x 11 byte table. Row 0 holds the last 10 raw levels in slots 1 to 10, with slot 0 as its
    ''' write cursor. Row 1 holds up to 10 summarised values and has its own cursor in slot 0.
    ''' set_AutoMotionLevel writes row 0 and calc_AutoMotionLevel writes row 1.
    ''' </summary>
    Private AutoMotionLevel(1, 10) As Byte
    ''' <summary>
    ''' Motion level used as the trigger when AutoTrigger is on. It starts at 101 and is
    ''' recalculated by calc_AutoMotionLevel each time row 0 fills.
    ''' </summary>
    Private currentAutoMotionLevel As Byte = 101
    Public motiondetected As Integer = 0
    ''' <summary>
    ''' Holds the latest stored frame and its tick for readers, and gets its camera number in
    ''' DevInit. Callers here wait for ready and take a SyncLock before reading or writing its
    ''' image.
    ''' </summary>
    Public PictureMemory As New clsPicture(-1)

#Region "general"
#Region "Cam video"
#Region "videosize"
    ''' <summary>
    ''' camvideosizes holds format strings built by refreshvideosizes; camoutputsizes holds the
    ''' plain "WxH" form for the same rows.
    ''' </summary>
    Public camvideosizes() As String
    Public camoutputsizes() As String
    ''' <summary>
    ''' Profile names from vcx, filled by SetVprofiles; vserver.currentvsprofile is an index into
    ''' this array.
    ''' </summary>
    Public vprofiles() As String

    ''' <summary>
    ''' Preview and preview audio are turned off while the caps are read. With connect True, the
    ''' device is connected for the read and then returned to its former state. Each caps row
    ''' (width, height, third value, colour code c) becomes "WxHxthird, " plus colorformats(c + 1),
    ''' and "WxH". A row whose code is out of range is logged and left Nothing. With no caps, three
    ''' fixed sizes are used, and camoutputsizes becomes the same array object as camvideosizes.
    ''' </summary>
    Private Sub refreshvideosizes(ByVal connect As Boolean)
        Dim videocaps As Object
        Dim idx As Integer
        Dim colorformat As String
        Try
            Dim wasconnected As Boolean = vcx.Connected
            Dim waspreview As Boolean = vcx.Preview
            vcx.Preview = False
            vcx.PreviewAudio = False
            If connect Then
                vcxConnected(True)
            End If
            videocaps = vcx.GetVideoCaps()
            If connect Then
                vcxConnected(wasconnected)
            End If
            vcx.Preview = waspreview
            If videocaps IsNot Nothing Then
                ReDim camvideosizes(UBound(videocaps, 1))
                ReDim camoutputsizes(UBound(videocaps, 1))
                For idx = LBound(videocaps, 1) To UBound(videocaps, 1)
                    Try
                        colorformat = colorformats(videocaps(idx, 3) + 1)
                        camvideosizes(idx) = videocaps(idx, 0) & "x" & videocaps(idx, 1) & "x" & videocaps(idx, 2) & ", " & colorformat
                        camoutputsizes(idx) = videocaps(idx, 0) & "x" & videocaps(idx, 1)
                    Catch ex As Exception
                        If globals.debugactive Then globals.logger.write("list video format error " & ex.Message & " " & ex.StackTrace)
                    End Try
                Next
                Exit Sub
            End If
            ReDim camvideosizes(2)
            ReDim camoutputsizes(2)
            camvideosizes(0) = "160x120"
            camvideosizes(1) = "320x240"
            camvideosizes(2) = "640x480"
            camoutputsizes = camvideosizes
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("refresh video sizes error " & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' "640x480x30, YUY2" gives width 640, and the text after the first x gives height 480. sizestr
    ''' is only compared with cam.inputvideosize and is not stored; callers set that field. A change
    ''' on an active camera does a short reconnect and marks the settings for saving.
    ''' </summary>
    Public Sub SetInputVideoSize(ByVal sizestr As String)
        ' Only the comparison sets sizehasChanged; the parsing below runs either way.
        Dim sizehasChanged As Boolean = False
        If sizestr <> Me.cam.inputvideosize Then
            sizehasChanged = True
        End If
        Try
            Dim currentsize As Size
            currentsize.Width = (Val(sizestr))
            currentsize.Height = (Val(Mid(sizestr, (InStr(sizestr, "x") + 1))))
            ' A string that does not parse to a positive width and height leaves the device and
            ' zoomer untouched, but still counts as a change below.
            If currentsize.Width > 0 And currentsize.Height > 0 Then
                zoomer.inputSize(currentsize)
                vcx.SetVideoFormat(currentsize.Width, currentsize.Height)
                ' The colour name is the text after the first comma. Without a comma IndexOf gives
                ' -1, so the whole string is compared, and a plain size such as "320x240" matches
                ' no name.
                Dim colorstr As String = sizestr.Substring(sizestr.IndexOf(",") + 1).Trim
                Dim idx As Integer
                For idx = 0 To colorformats.GetUpperBound(0)
                    If colorformats(idx) = colorstr Then
                        vcx.ColorFormat = idx
                        Exit For
                    End If
                Next
            End If
            If sizehasChanged Then
                If Me.cam.active Then
                    ' reconnect(True) is the short form, which does not refresh the size list.
                    reconnect(True)
                End If
                settingschanged = True
            End If

        Catch ex As Exception
            If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " Input Video Size Error " & ex.Message & ex.StackTrace)

        End Try
    End Sub

#End Region

#Region "motion"
    ''' <summary>
    ''' Per-tick flags reset by TimerGrabFrame_doit. didCheckForMotion makes DoMotionCheckSub read
    ''' the motion level once per tick even when both features check. didCaptureForMotion says a
    ''' motion frame was grabbed and can be reused as the stored picture.
    ''' </summary>
    Private didCaptureForMotion As Boolean = False
    Private didCheckForMotion As Boolean = False

#End Region
#End Region

    Public Sub motionsound(ByVal f As String)
        player.setfile(f)
        player.PlayWav()
    End Sub

    ''' <summary>
    ''' Fills colorformats with 31 names at indexes 0 to 30. SetInputVideoSize and reconnect send
    ''' the index of a matching name to vcx.ColorFormat, so the order of these entries is what ties
    ''' each name to a control value. refreshvideosizes turns a caps code c into the name at c + 1.
    ''' </summary>
    Private Sub setcolorformats()
        colorformats(0) = "I420"
        colorformats(1) = "RGB24"
        colorformats(2) = "CLPL"
        colorformats(3) = "YUYV"
        colorformats(4) = "IYUV"
        colorformats(5) = "YVU9"
        colorformats(6) = "Y411"
        colorformats(7) = "Y41P"
        colorformats(8) = "YUY2"
        colorformats(9) = "YVYU"
        colorformats(10) = "UYVY"
        colorformats(11) = "Y211"
        colorformats(12) = "YV12"
        colorformats(13) = "CLJR"
        colorformats(14) = "IF09"
        colorformats(15) = "CPLA"
        colorformats(16) = "MJPG"
        colorformats(17) = "TVMJ"
        colorformats(18) = "WAKE"
        colorformats(19) = "CFCC"
        colorformats(20) = "IJPG"
        colorformats(21) = "Plum"
        colorformats(22) = "DVCS"
        colorformats(23) = "DVSD"
        colorformats(24) = "MDVF"
        colorformats(25) = "RGB1"
        colorformats(26) = "RGB4"
        colorformats(27) = "RGB8"
        colorformats(28) = "RGB565"
        colorformats(29) = "RGB555"
        colorformats(30) = "RGB32"
    End Sub

#End Region

#Region "videorecorder"
    ''' <summary>
    ''' A static flag skips a tick that overlaps one still running, and nothing happens until
    ''' globals.myinitdone. Each tick checks the recording size limit and runs the frame pipeline
    ''' for an active camera. Once every framerates × 10 ticks (50 ticks at 5 fps) it copies the
    ''' stored frame into PictureBoxImage and lets an on-demand listening server check for idleness.
    ''' </summary>
    Private Sub TimerGrabFrame_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerGrabFrame.Elapsed
        Static stilltimering As Boolean = False
        Static video2wait As Integer

        If stilltimering Then
            If globals.debugactive Then globals.logger.write("Timer frmvcx " & camName() & " TimerGrabFrame still running?")
            Exit Sub
        Else
            stilltimering = True
        End If

        Try
            If globals.myinitdone = False Then
                stilltimering = False
                Exit Sub
            End If
            If (Not Me.videosaver Is Nothing) Then
                If Me.videosave.svactive Then
                    If Me.videosave.svsizelimitactive Then
                        recordvideo_checksize()
                    End If
                End If
            End If

            If Me.cam.active Then
                TimerGrabFrame_doit("elapsed")
            End If
            If Me.cam.camrunning Then
                If video2wait < 1 Then
                    ' The countdown restarts at framerates × 10 ticks of 1000 / framerates ms
                    ' each, so the preview picture and the on-demand check run about every 10 s
                    ' whatever the frame rate.
                    video2wait = cam.framerates * 10
                    Dim tries As Integer = 10
                    ' Waits at most 10 × 100 ms for PictureMemory; if it is still not ready, the
                    ' preview is not updated this time.
                    While Not Me.PictureMemory.ready And tries > 0
                        tries -= 1
                        If globals.debugactive Then globals.logger.write("TimeGrabFrame_Elapsed Waiting for PictureMemory to get ready")
                        Threading.Thread.Sleep(100)
                    End While
                    If Me.PictureMemory.ready Then
                        PictureBoxImage.Image = Me.PictureMemory.getimage
                    End If

                    If vserver.vsondemand And vserver.active And Not vserver.vsbroadcast Then
                        manage_vsondemand()
                    End If
                End If
            End If
            ' Decremented on every tick, including while the camera is not running, so the first
            ' running tick afterwards refreshes at once.
            video2wait -= 1
        Catch ex As Exception

            If globals.debugactive Then globals.logger.write("Error TimerGrabFrame " & camName() & " " & ex.Message)
        End Try
        stilltimering = False
    End Sub

    ''' <summary>
    ''' Stops the recording once GetCapFileSize / 1024 exceeds svsizelimit × 1024; with the default
    ''' of 20, that means a value above 20 × 1024 × 1024 = 20971520 from GetCapFileSize.
    ''' </summary>
    Public Sub recordvideo_checksize()
        If Me.vcx.GetCapFileSize / 1024 > (videosave.svsizelimit * 1024) Then 'default is 20MB
            Me.videosaver.manage_savevideo(False)
        End If
    End Sub
#End Region

#Region "inits & ups & downs"

#Region "audio"
    ''' <summary>
    ''' Walks every audio device, selecting each in turn and logging its name, so AudioDeviceIndex
    ''' is left on the last one. For the URL and PTZ-only pseudo devices, the server's audio device
    ''' is cleared to -1.
    ''' </summary>
    Public Sub init_audio()
        If globals.noaudio Then
            If globals.debugactive Then globals.logger.write("no audio flag set")
            Exit Sub
        End If
        If globals.debugactive Then globals.logger.write("search for audio devices ")
        Dim devicenr As Integer
        Dim devicename As String
        Try
            Activity = "check for audio devices"
            If globals.debugactive Then globals.logger.write("add audio devices ")

            For devicenr = 0 To vcx.GetAudioDeviceCount() - 1

                vcx.AudioDeviceIndex = devicenr
                devicename = vcx.GetAudioDeviceName(devicenr)
                If globals.debugactive Then globals.logger.write("audio device " & devicename & " added")
            Next
            If Me.cam.camdevice.IndexOf(WebVideoDeviceName) > -1 Or Me.cam.camdevice.IndexOf(PTZOnlyDeviceName) > -1 Then
                vserver.vaudiodevice = -1
            End If
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("init_audio " & ex.Message)
        End Try

    End Sub
#End Region

#Region "config"
    Public Delegate Function reconnectCallback(ByVal doreconnect As Boolean) As Boolean
    ''' <summary>
    ''' Re-enters itself through Invoke when called off the form's thread. It disconnects, reselects
    ''' the video device and, unless noaudio, the server's audio device and input; a negative device
    ''' turns audio capture off. After connecting, preview is on. The full form (nofullreconnect
    ''' False) also rereads the size list and reapplies the width, height and colour of
    ''' cam.inputvideosize. A camera that is not active is disconnected again afterwards. Returns
    ''' whether the connect succeeded.
    ''' </summary>
    Public Function reconnect(ByVal nofullreconnect As Boolean) As Boolean
        Dim returnvalue As Boolean
        If Me.vcx.InvokeRequired = True Then
            If globals.debugactive Then globals.logger.write("vcx reconnect invoked")
            Dim d As New reconnectCallback(AddressOf reconnect)
            returnvalue = Me.Invoke(d, nofullreconnect)
        Else
            Try
                vcxConnected(False)
                vcx.VideoDeviceIndex = deviceidx
                If Not noaudio Then
                    vcx.AudioDeviceIndex = vserver.vaudiodevice
                    If globals.debugactive Then
                        If vcx.AudioDeviceIndex <> vserver.vaudiodevice Then
                            globals.logger.write("#1 FAILED TO SET AudioDeviceIndex")
                        Else
                            globals.logger.write("Set AudioDeviceIndex to " & Str(vserver.vaudiodevice))
                        End If
                    End If
                    If vserver.vaudiodevice < 0 Then
                        vcx.CaptureAudio = False
                    Else
                        vcx.CaptureAudio = True
                        vcx.AudioInputIndex = vserver.vaudiochannel

                        vcx.PreviewAudio = cam.previewaudio
                    End If
                End If
                vcx.CaptureRate = cam.framerates
                returnvalue = vcxConnected(True)
                If returnvalue Then
                    vcx.Preview = True
                    If nofullreconnect = False Then
                        refreshvideosizes(True)
                        If Len(cam.inputvideosize) > 0 Then
                            ' Width and height are parsed the same way as in SetInputVideoSize;
                            ' the colour index is the position of the name in colorformats.
                            vcx.SetVideoFormat(Val(cam.inputvideosize), Val(Mid(cam.inputvideosize, (InStr(cam.inputvideosize, "x") + 1))))
                            Dim commapos As Integer = cam.inputvideosize.IndexOf(",")
                            If commapos > -1 Then
                                Dim colorformat As String = cam.inputvideosize.Substring(commapos + 1).Trim
                                Dim idx As Integer
                                For idx = 0 To colorformats.GetUpperBound(0)
                                    If colorformats(idx) = colorformat Then
                                        vcx.ColorFormat = idx
                                        Exit For
                                    End If
                                Next
                            End If
                        End If

                    End If
                    If globals.debugactive Then globals.logger.write("video device reconnected")
                End If
                If Not cam.active Then vcxConnected(False)
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("Reconnect error: " & ex.Message)
                returnvalue = False
            End Try
            If globals.debugactive AndAlso vcx.AudioDeviceIndex <> vserver.vaudiodevice Then globals.logger.write("#2 FAILED TO SET AudioDeviceIndex")
        End If

        Return returnvalue
    End Function

    ''' <summary>
    ''' Settings live in configdir()\cam&lt;device&gt;\ as one XML file per structure. A missing
    ''' folder leaves every default from init_variables, and a missing file leaves that structure
    ''' untouched. The running flags camrunning, ptzrunning, vserverrunning and svactive are cleared
    ''' after loading, so a stored run state never counts as running. ReadConfig fills errormessage,
    ''' but nothing here examines it.
    ''' </summary>
    Public Sub read_config()
        Dim configpath As String = configdir() & "\cam" & cam.camdevice & "\"
        Dim errormessage As String
        If globals.debugactive Then globals.logger.write("Reading Config " & configdir() & "\cam" & cam.camdevice & "\")
        errormessage = ""
        If Not System.IO.Directory.Exists(configpath) Then
            If globals.debugactive Then globals.logger.write("Config not found")
        Else
            Activity = "Start " & cam.camdevice
            UpdateServerLog = Activity
            If System.IO.File.Exists(configpath & "cam.xml") Then
                cam = CType(ReadConfig(cam, configpath & "cam.xml", errormessage), camstruc)
                cam.camrunning = False
            End If
            If System.IO.File.Exists(configpath & "ptz.xml") Then
                ptz = CType(ReadConfig(ptz, configpath & "ptz.xml", errormessage), PtzSettings)
                ptz.ptzrunning = False
            End If
            If System.IO.File.Exists(configpath & "vserver.xml") Then
                vserver = CType(ReadConfig(vserver, configpath & "vserver.xml", errormessage), vserverstruc)
                vserver.vserverrunning = False
            End If
            If System.IO.File.Exists(configpath & "ftp.xml") Then
                ftp = CType(ReadConfig(ftp, configpath & "ftp.xml", errormessage), ftpstruc)
            End If
            ' Motion settings with both replay frame rate and trigger at 0 are treated as never
            ' set and replaced by init_motion defaults; otherwise verify_motion checks their email
            ' server. This runs whether or not the file existed.
            If ftp.motion.motionreplayframerate = 0 AndAlso ftp.motion.MotionTrigger = 0 Then
                ftp.motion = init_motion()
            Else
                verify_motion(ftp.motion, "FTP")
            End If
            If System.IO.File.Exists(configpath & "localsave.xml") Then
                localsave = CType(ReadConfig(localsave, configpath & "localsave.xml", errormessage), localsavestruc)
            End If
            If localsave.motion.motionreplayframerate = 0 AndAlso localsave.motion.MotionTrigger = 0 Then
                localsave.motion = init_motion()
            Else
                verify_motion(localsave.motion, "Local Save")
            End If
            If System.IO.File.Exists(configpath & "videosave.xml") Then
                videosave = CType(ReadConfig(videosave, configpath & "videosave.xml", errormessage), videosavestruc)
                videosave.svactive = False
            End If
            If System.IO.File.Exists(configpath & "caption.xml") Then
                Dim captionsave As CaptionSaveStruc = Nothing
                captionsave = CType(ReadConfig(captionsave, configpath & "caption.xml", errormessage), CaptionSaveStruc)
                CaptionInfo.Active = captionsave.Active
                CaptionInfo.Color = ColorTranslator.FromHtml(captionsave.Color)
                CaptionInfo.DateFront = captionsave.DateFront
                CaptionInfo.DateShow = captionsave.DateShow
                ' The caption font is rebuilt from its name at size 10; the saved font's style and
                ' size are not restored. The colour comes back from its HTML string.
                CaptionInfo.Font = New Font(captionsave.FontName, 10)
                CaptionInfo.Position = captionsave.Position
                CaptionInfo.Preview = captionsave.Preview
                CaptionInfo.Shadow = captionsave.Shadow
                CaptionInfo.Size = captionsave.Size
                CaptionInfo.Text = captionsave.Text
                CaptionInfo.TimeFront = captionsave.TimeFront
                CaptionInfo.TimeShow = captionsave.TimeShow
                CaptionInfo.Transparent = captionsave.Transparent
                CaptionInfo.FromFile = captionsave.FromFile
            End If
            If globals.debugactive Then globals.logger.write("read_config done")
        End If
    End Sub

    ''' <summary>
    ''' Creates the folder if needed and writes each structure to the file read_config reads.
    ''' ptz.xml is written only when it already exists or a PTZ device name is set. The caption is
    ''' stored by font name and HTML colour. settingschanged is cleared at the end.
    ''' </summary>
    Public Sub write_config()
        If globals.debugactive Then globals.logger.write("write_config_camnr " & cam.camdevice)
        Dim captionsave As CaptionSaveStruc
        Dim configpath As String = configdir() & "\cam" & cam.camdevice & "\"
        If Not System.IO.Directory.Exists(configpath) Then
            If globals.debugactive Then globals.logger.write("Creating config folder " & configpath)
            System.IO.Directory.CreateDirectory(configpath)
        End If
        If globals.debugactive Then globals.logger.write("Save cam.xml")
        SaveConfig(cam, configpath & "cam.xml", True)
        If System.IO.File.Exists(configpath & "ptz.xml") Or ptz.devicename > "" Then
            If globals.debugactive Then globals.logger.write("Save ptz.xml")
            SaveConfig(ptz, configpath & "ptz.xml", True)
        End If
        If globals.debugactive Then globals.logger.write("Save vserver.xml")
        SaveConfig(vserver, configpath & "vserver.xml", True)
        If globals.debugactive Then globals.logger.write("Save ftp.xml")
        SaveConfig(ftp, configpath & "ftp.xml", True)
        If globals.debugactive Then globals.logger.write("Save localsave.xml")
        SaveConfig(localsave, configpath & "localsave.xml", True)
        If globals.debugactive Then globals.logger.write("Save videosave.xml")
        SaveConfig(videosave, configpath & "videosave.xml", True)
        captionsave.Active = CaptionInfo.Active
        captionsave.Color = ColorTranslator.ToHtml(CaptionInfo.Color)
        captionsave.DateFront = CaptionInfo.DateFront
        captionsave.DateShow = CaptionInfo.DateShow
        captionsave.FontName = CaptionInfo.Font.Name
        captionsave.Position = CaptionInfo.Position
        captionsave.Preview = CaptionInfo.Preview
        captionsave.Shadow = CaptionInfo.Shadow
        captionsave.Size = CaptionInfo.Size
        captionsave.Text = CaptionInfo.Text
        captionsave.TimeFront = CaptionInfo.TimeFront
        captionsave.TimeShow = CaptionInfo.TimeShow
        captionsave.Transparent = CaptionInfo.Transparent
        captionsave.FromFile = CaptionInfo.FromFile
        If globals.debugactive Then globals.logger.write("Save caption.xml")
        SaveConfig(captionsave, configpath & "caption.xml", True)
        settingschanged = False
    End Sub

#End Region

#Region "init variables"
    ''' <summary>
    ''' Puts every settings structure at its defaults and stops the frame timer; read_config later
    ''' overwrites whatever its XML files contain. Both motion structures receive init_motion's
    ''' defaults.
    ''' </summary>
    Public Sub init_variables()
        TimerGrabFrame.Enabled = False
        Me.detectedmotions = 0
        Me.motionlevel = 0
        Me.detecttimeelapsed = 0
        Me.settingschanged = False
        deviceidx = -1
        'cam
        cam.camrunning = False
        cam.active = False
        cam.isTuner = False
        cam.inputvideosize = "320x240"
        cam.videoquality = 40
        cam.camdevice = ""
        cam.camurl = ""
        cam.camuser = ""
        cam.campw = ""

        cam.previewaudio = False
        cam.nolimit = True
        cam.maxmjpeg = 500
        cam.framerates = 1.0
        cam.webcamtext = globals.config.Projectinfo
        cam.driverzoom = False
        cam.minzoom = defaultminzoom
        cam.maxzoom = defaultmaxzoom
        cam.outputsize = defaultoutputsize
        cam.enablehighres = False

        CaptionInfo.Font = New Font("Arial", 12, FontStyle.Bold)
        CaptionInfo.Color = Color.Yellow
        CaptionInfo.Text = globals.config.Projectinfo
        CaptionInfo.FromFile = False
        CaptionInfo.Position = "BottomCenter"
        CaptionInfo.Shadow = True
        CaptionInfo.Size = 5

        'videoserver
        vserver.active = False
        ' The port is kept as text; vserver_start reads it with Val, and vserver_ok compares it as
        ' a string with other cameras' ports.
        vserver.vport = Trim(Str(8090))
        vserver.vserverrunning = False
        vserver.vsondemand = False
        vserver.vsbroadcast = False
        vserver.vsbroadcasturl = "http://"
        vserver.vsusername = ""
        vserver.vspassword = ""
        vserver.currentvsprofile = -1
        vserver.vwmtversion = 8
        vserver.vclients = defaultvclients
        vserver.audiofeedback = False
        vserver.vprofile = ""
        vserver.vaudiodevice = -1
        vserver.vaudiochannel = -1
        vserver.videocheckconditions = False


        'videosave
        videosave.svactive = False
        videosave.lastsvactive = False
        videosave.svcaptured = 0
        videosave.svkeeprecordinguntil = 0
        videosave.svdirectory = "C:\"
        videosave.svfilename = "default.avi"
        videosave.svfilenametimebased = True
        videosave.svtimelimitactive = True
        videosave.svsizelimitactive = True
        videosave.svtimelimit = 60
        videosave.svsizelimit = 20 '20MB
        videosave.svrecordtype = "RealTime"
        videosave.svframerate = 1
        videosave.svfiletype = "WMV"
        videosave.svaudiocodec = ""
        videosave.svvideocodec = ""
        videosave.svrecordaudio = True
        videosave.svcodecquality = 50
        videosave.svkeeprecording = 30
        videosave.svstorecaption = False

        serverpasswordmotion = ""
        serverpasswordtilt = ""

        serverpasswordcamera = ""
        ptz.invertleftright = False
        ptz.invertupdown = False
        ptz.webcamposx = 0
        ptz.webcamposy = 0
        ptz.webcamposz = 0
        ptz.webcampossave = False
        ptz.webcamposrestore = False
        ptz.stepdelay = 200
        ptz.active = False
        ptz.tpdevice = ""

        'ftp
        ftp.ftphost = ""
        ftp.ftpport = 21
        ftp.ftpdir = ""
        ftp.ftpfile = ""
        ftp.ftpuser = ""
        ftp.ftppassword = ""
        ftp.FTPTimeFile = True
        ftp.saveinterval = 180
        ftp.active = False
        ftp.saveonwebaccess = False
        ftp.motion = init_motion()

        'local save
        localsave.saveinterval = 180
        localsave.active = False
        localsave.saveonwebaccess = False
        localsave.localsavefile = ""
        localsave.LocalSaveDir = ""
        localsave.LocalSaveTimeFile = True
        localsave.motion = init_motion()

    End Sub
#End Region
    ''' <summary>
    ''' Runs at the end of DevInit to apply the loaded settings. It sets the zoomer output size and
    ''' resets zoom to 1. An active camera is opened by first marking cam inactive and then
    ''' assigning the saved copy through cam_property, so the setter sees an off-to-on change. It
    ''' then looks up the PTZ device, deactivating the head when the device is missing, picks codecs
    ''' by name, starts the video server and calls set_detectors.
    ''' </summary>
    Public Sub set_read_values()
        zoomer.OutputSize(Me.cam.outputsize)
        Zoom(1)
        If Me.cam.camdevice > "" Then
            If Me.cam.camurl.StartsWith("http://") Then
                Dim uri As Uri
                If Me.cam.campw > "" Then
                    uri = New System.Uri(Me.cam.camurl)
                    Me.vcx.VideoSourceURL = "http://" & cam.camuser & ":" & cam.campw & "@" & uri.Host & ":" & uri.Port & (uri.AbsolutePath)

                Else
                    Me.vcx.VideoSourceURL = Me.cam.camurl
                End If
                vcx.VideoDeviceIndex = -2
            End If
            Try
                If Me.cam.active Then
                    Dim thiscam As camstruc = Me.cam
                    Me.cam.active = False
                    cam_property = thiscam
                End If
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("Problem with selected cam " & ex.Message)
            End Try
        End If
        If Me.ptz.tpdevice > "" Then
            Try
                Dim found As Boolean = False
                Dim devlistnr As Integer
                If globals.debugactive Then globals.logger.write("search for tpdevice " & ptz.tpdevice)

                ' getSelected also returns the device's list number through devlistnr, which is
                ' used only for the log.
                found = Me.mover.getSelected(ptz.tpdevice, devlistnr)

                If ptz.active And Not found Then
                    WarningServerLog = "Could not find PTZ device for " & Me.camName & ", deactivated"
                    ptz.active = False
                    ptz.ptzrunning = False
                End If
                Activity = "set tilt/pan device"
                If found = True Then
                    If globals.debugactive Then globals.logger.write("    found  tpdevice " & Me.ptz.tpdevice & " as " & Str(devlistnr))
                End If
                mover.setAlternativeHoming(ptz.AlternativeHoming)
                If found AndAlso ptz.active Then
                    sphere_open_or_close(ptz.active)
                End If
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("Problem with selected device " & ex.Message)
            End Try
        End If
        Dim idx As Integer
        Activity = "configure codecs"
        If Me.videosave.svaudiocodec > "" Then

            ' Codec names are matched exactly and the first match wins; a name that is not found
            ' leaves the control's codec index unchanged.
            For idx = 0 To globals.fvcx(Me.camnr).vcx.GetAudioCodecCount - 1
                If Me.vcx.GetAudioCodecName(idx) = Me.videosave.svaudiocodec Then
                    vcx.AudioCodecIndex = idx
                    Exit For
                End If
            Next
        End If
        If Me.videosave.svvideocodec > "" Then

            For idx = 0 To globals.fvcx(Me.camnr).vcx.GetVideoCodecCount - 1
                If Me.vcx.GetVideoCodecName(idx) = Me.videosave.svvideocodec Then
                    vcx.VideoCodecIndex = idx
                    Exit For
                End If
            Next
        End If

        Activity = "configure video server"
        Me.vcx.WMTVersion = Me.vserver.vwmtversion
        If Me.vserver.vprofile > "" Then
            ' The server is started here only when the stored profile was found in the list.
            If vserver.currentvsprofile > -1 Then
                If Me.vserver.active Then
                    manage_vserver(True)
                End If
            End If
        End If

        set_detectors()
    End Sub

    ''' <summary>
    ''' Each active feature is replayed by clearing active on the stored field (and motioncheck for
    ''' the picture savers), then assigning the saved copy through its property. The setter thus
    ''' sees an off-to-on change and creates its saver.
    ''' </summary>
    Public Sub set_detectors()
        If Me.localsave.active Then
            Activity = "configure local save"
            Dim lswas As localsavestruc = Me.localsave
            localsave.active = False
            localsave.motion.motioncheck = False
            localsave_property = lswas
        End If
        If Me.ftp.active Then
            Activity = "configure ftp"
            Dim ftpwas As ftpstruc = ftp
            ftp.active = False
            ftp.motion.motioncheck = False
            ftp_property = ftpwas
        End If
        If Me.videosave.active Then
            Activity = "configure video save"
            Dim vswas As videosavestruc = Me.videosave
            Me.videosave.active = False
            videosave_property = vswas
        End If
    End Sub
#End Region

#Region "ups and downs"
#Region "cam"
    Public Delegate Function cam_open_or_closeCallback(ByVal dostart As Boolean) As Boolean
    ''' <summary>
    ''' Returns False only when the device could not be connected; a refused start returns True.
    ''' Opening needs a free licence slot and, unless it is a pseudo device, a listed device. It
    ''' then connects with the frame rate and audio settings, previews, sets up tuner and video
    ''' inputs, applies the input size, resets zoom to 1 and starts the grab timer. Closing stops
    ''' the timer, the server and the savers' timers, closes the preview and shows the PTZ or
    ''' offline picture.
    ''' </summary>
    Private Function cam_open_or_close(ByVal dostart As Boolean) As Boolean
        Dim returnvalue As Boolean = True
        If Me.vcx.InvokeRequired Then
            If globals.debugactive Then globals.logger.write("cam_open_or_close Invoke")
            Dim d As New cam_open_or_closeCallback(AddressOf cam_open_or_close)
            returnvalue = Me.Invoke(d, dostart)
        Else
            Dim idx As Integer
            If dostart Then
                Dim devicefound As Boolean = False

                ' Example: if OnlineCamCounter returns 2 while maxcams is 2, the start is refused
                ' and logged, and the camera is marked inactive.
                If Not CBool(OnlineCamCounter(camnr, False) < globals.maxcams) Then
                    RaiseEvent LogEntry("Cam " & Me.camName & " no more cam licenses available")
                    Me.cam.active = False
                    cam.camrunning = False
                    Return returnvalue
                End If
                If Not devicefound Then
                    For idx = 0 To globals.devicelist.Length - 1
                        If globals.devicelist(idx) = Me.cam.camdevice And Me.cam.camdevice > "" Then
                            devicefound = True
                            Exit For
                        End If
                    Next
                End If
                ' Names starting with either pseudo-device name open without being in the device
                ' list.
                If devicefound = False And (Not cam.camdevice.StartsWith(WebVideoDeviceName)) And (Not cam.camdevice.StartsWith(PTZOnlyDeviceName)) Then
                    RaiseEvent LogEntry("Device " & cam.camdevice & " is not available")
                    cam.active = False
                    cam.camrunning = False
                Else
                    If globals.debugactive Then globals.logger.write(cam.camdevice & " start")
                    If vcx.Connected Then
                        vcxConnected(False)
                    End If
                    vcx.CaptureRate = cam.framerates
                    vcx.AudioDeviceIndex = vserver.vaudiodevice
                    vcx.AudioInputIndex = vserver.vaudiochannel
                    If vcxConnected(True) Then
                        Dim preview As Boolean
                        preview = Me.OpenPreviewWindow
                        motiondetected = 0
                        If preview Then
                            ' Here a result above 0 marks a tuner, and its channels are then read
                            ' from tuner.txt.
                            Dim channels As Integer = vcx.SetTunerChannel(-1)
                            If channels > 0 Then
                                Me.cam.isTuner = True
                                read_tuner_channels()
                            Else
                                Me.cam.isTuner = False
                            End If
                            Me.cam.hasVideoInputs = vcx.GetVideoInputCount > 0
                            If Me.cam.hasVideoInputs Then
                                readwrite_video_inputs()
                                Me.vcx.VideoInputIndex = cam.selectedVideoInput
                                UpdateServerLog = camName() & " switched Video Input to " & vcx.GetVideoInputName(vcx.VideoInputIndex)
                                If globals.debugactive Then globals.logger.write("Has Video Inputs " & Me.cam.hasVideoInputs.ToString)
                            End If
                            If globals.debugactive Then globals.logger.write("cam_open: Start Frame Grabber")
                            ' The stored size string is applied before the index lookup and the
                            ' zoom reset, so the zoomer already has the input size when Zoom(1)
                            ' runs.
                            SetInputVideoSize(Me.cam.inputvideosize)

                            Dim idx2 As Integer
                            For idx2 = 0 To Me.camvideosizes.Length - 1
                                If Me.camvideosizes(idx2) = Me.cam.inputvideosize Then
                                    InputVideoSize = idx2
                                    Exit For
                                End If
                            Next
                            Zoom(1)
                            ' start_TimerGrabFrame runs one frame at once before enabling the
                            ' timer.
                            start_TimerGrabFrame()
                            cam.active = True
                        End If
                    Else
                        returnvalue = False
                        If globals.debugactive Then globals.logger.write("Failed to open cam " & camName() & " " & cam.camdevice)
                        WarningServerLog = "Failed to open cam " & camName() & " " & cam.camdevice
                        cam.active = False
                    End If
                End If
            Else
                stop_TimerGrabFrame()
                If vserver.active Then
                    vserver_stop()
                End If
                Try

                    If ftp.active Then
                        ftpsaver.TimerGrabFrame.Stop()
                    End If
                Catch ex As Exception
                End Try
                Try
                    If Me.localsave.active Then
                        localsaver.TimerGrabFrame.Stop()
                    End If
                Catch ex As Exception
                End Try

                If globals.debugactive Then globals.logger.write("cam ClosePreviewWindow")
                ClosePreviewWindow()
                cam.active = False
                Me.cam.camrunning = False

                If ptz.active Then
                    If IO.File.Exists(startpath & "img\ptz.jpg") Then
                        PictureBoxImage.Image = New Bitmap((startpath & "img\ptz.jpg").Replace("\", IO.Path.DirectorySeparatorChar))
                    End If
                Else
                    If IO.File.Exists(startpath & "img\offline.jpg") Then
                        PictureBoxImage.Image = New Bitmap((startpath & "img\offline.jpg").Replace("\", IO.Path.DirectorySeparatorChar))
                    End If
                End If
                Me.cam.active = False
            End If

            ' After either path the online cameras are counted again, the count is logged and
            ' ListedUpdate is raised.
            Me.statechanged = True
            Try
                globals.onlinecams = OnlineCamCounter(-1, False)
                If globals.onlinecams <= 0 Then
                    WarningServerLog = "No Device active"
                ElseIf globals.onlinecams = 1 Then
                    UpdateServerLog = "One Device active"
                Else
                    UpdateServerLog = globals.onlinecams.ToString & " Devices active"
                End If
                RaiseEvent ListedUpdate()
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("Cam_open_or_close error on notification: " & ex.Message)
            End Try
        End If
        Return returnvalue
    End Function
#End Region

#Region "sphere"
    ''' <summary>
    ''' Opening needs ptz.devicename. The device type letter is chosen by which known name it
    ''' contains (L, C or T, empty if none). The head is opened, started and sent home. With
    ''' webcamposrestore it waits up to 10 × 300 ms for the homing move, plus one second for a T
    ''' device, then queues the saved position and zoom. A failure closes the device. Closing stops
    ''' the mover and closes it. Either way ptz.active and ptzrunning end up equal to mover.active.
    ''' </summary>
    Private Sub sphere_open_or_close(ByVal activate As Boolean)
        If activate Then
            If globals.debugactive Then globals.logger.write("open PTZ")
            If ptz.devicename Is Nothing Or ptz.devicename = "" Then
                If globals.debugactive Then globals.logger.write("No TPZ device selected")
                WarningServerLog = "No TPZ device selected, can't start"
                ptz.active = False
                mover.active = False
                statechanged = True
                ptz.ptzrunning = False
                Exit Sub
            End If
            Dim TPDeviceChar As String = ""

            If ptz.devicename.IndexOf(spherename) > -1 Then
                TPDeviceChar = "L"
            ElseIf ptz.devicename.IndexOf(spherename2) > -1 Then
                TPDeviceChar = "L"
            ElseIf ptz.devicename.IndexOf(LiMoname) > -1 Then
                TPDeviceChar = "C"
            ElseIf ptz.devicename.IndexOf(TraPoName) > -1 Then
                TPDeviceChar = "T" 'TrackerPod
            End If
            Try
                mover.OpenTiltPanDevice(ptz.tpdevice, TPDeviceChar)
                mover.setAlternativeHoming(ptz.AlternativeHoming)
                mover.start_mover()
                ptzEnqueue("home")

                If ptz.webcamposrestore Then
                    Dim tries As Integer = 10
                    While mover.moving And tries > 0
                        tries -= 1
                        Threading.Thread.Sleep(300)
                    End While
                    If TPDeviceChar = "T" Then
                        If globals.debugactive Then globals.logger.write("TrackerPod restore position: give it an extra second...")
                        Threading.Thread.Sleep(1000)
                    End If
                    ' The position goes through the Integer overload with value 5; the zoom goes
                    ' through the Double overload, so a webcamposz of 1.5 is queued as 50.
                    ptzEnqueue("pos-" & Trim(Str(ptz.webcamposx)) & "," & Trim(Str(ptz.webcamposy)), 5)
                    ptzEnqueue("zoom", ptz.webcamposz)
                    If globals.debugactive Then globals.logger.write("restore saved position: x" & Str(ptz.webcamposx) & " y" & Str(ptz.webcamposx) & " z" & Str(ptz.webcamposz))
                End If
                ptz.active = mover.active
                ptz.ptzrunning = ptz.active
                If Not cam.active Then
                    If IO.File.Exists(startpath & "img\ptz.jpg") Then
                        PictureBoxImage.Image = New Bitmap((startpath & "img\ptz.jpg").Replace("\", IO.Path.DirectorySeparatorChar))
                    End If
                End If
            Catch ex2 As Exception
                If globals.debugactive Then globals.logger.write("main open sphere error " & ex2.Message & " " & ex2.StackTrace)
                ptz.active = False
                mover.CloseDevice()
            End Try

        Else
            If globals.debugactive Then globals.logger.write("close PTZ")
            Try
                mover.stop_mover()
                mover.CloseDevice()

            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("main close sphere error " & ex.Message)
            End Try

            ptz.active = False
            ptz.ptzrunning = False
            If Not cam.active Then
                If IO.File.Exists(startpath & "img\offline.jpg") Then
                    PictureBoxImage.Image = New Bitmap((startpath & "img\offline.jpg").Replace("\", IO.Path.DirectorySeparatorChar))
                End If
            End If


        End If
        ptz.active = mover.active
        statechanged = True
        ptz.ptzrunning = ptz.active
        RaiseEvent ListedUpdate()
    End Sub

#End Region

#End Region

#End Region

#Region "housekeeping"

    ''' <summary>
    ''' Stops the server before the camera and the camera before the head; the frame timer stops
    ''' inside cam_open_or_close.
    ''' </summary>
    Public Sub shutdown()
        If vserver.active Then
            vserver_stop()
        End If
        If cam.active Then
            cam_open_or_close(False)
        End If
        If ptz.active Then
            sphere_open_or_close(False)
        End If
    End Sub

#End Region

#Region "motion"

    ''' <summary>
    ''' Returns True only when it grabs a motion frame; motionimage receives that frame for reuse,
    ''' and motionpic keeps the picture, time and level. Motion is skipped during the first
    ''' MotionIgnoreFirst seconds after setDoMotionCheck enabled detection: with 10, that is 10000
    ''' ms after motionstartdetection.
    ''' </summary>
    Function DoMotionCheckSub(ByRef motionimage As Image, ByVal motion As motionstruc, ByRef motionpic As motionpicturestruc, ByVal savecaption As Boolean) As Boolean
        Static showmotionstring As Boolean
        If motion.MotionIgnoreFirst > 0 Then
            If motionstartdetection + (motion.MotionIgnoreFirst * 1000) > Environment.TickCount Then
                Return False
            End If
        End If
        ' With idle-user detection, motion counts only when globals.Hooks exists and the user has
        ' been idle longer than motionidleuserminutes × 60 seconds, for example more than 1800 s
        ' for 30 minutes; otherwise the function leaves with False.
        If motion.motiondetectidleuser Then
            Dim idlecheckok As Boolean = False
            If globals.Hooks IsNot Nothing Then
                Dim idleseconds As Integer = globals.Hooks.idleseconds()
                'Verify if user active
                If (Not motion.motiondetectidleuser) Or idleseconds > (motion.motionidleuserminutes * 60) Then
                    idlecheckok = True
                End If
                If globals.debugactive Then
                    ' The idle log line is written only when idleseconds is a multiple of 10.
                    If CInt(idleseconds / 10) = idleseconds / 10 Then
                        Dim msgstr As String = ""
                        If idlecheckok Then
                            msgstr = "wait time is up"
                        End If
                        globals.logger.write("user " & idleseconds.ToString & " seconds idle " & msgstr)
                    End If
                End If
            End If
            If Not idlecheckok Then
                showmotionstring = False
                Exit Function
            End If

        End If

        ' TimerGrabFrame_doit resets didCheckForMotion each tick, so when both FTP and local save
        ' check motion, the device is asked only once.
        If Not didCheckForMotion Then
            motionlevel = DetectMotion(False)
            didCheckForMotion = True
        End If
        If motionlevel > 0 Then
            If motion.motioncheck Then
                ' A stored picture is replaced only by motion at least as strong as its own level.
                ' Example: with MotionTrigger 40, a level of 55 captures; with AutoTrigger the bar
                ' is currentAutoMotionLevel instead.
                If motionpic.motionlevel <= motionlevel Then


                    Dim shouldcapture As Boolean = False
                    If Not motion.AutoTrigger Then
                        shouldcapture = motion.MotionTrigger <= motionlevel
                    Else
                        shouldcapture = currentAutoMotionLevel <= motionlevel
                    End If

                    If shouldcapture Then
                        Try
                            motionimage = Me.vcxGrabFrame
                            DoMotionCheckSub = True
                            motionpic.imagetime = utils.myDateString()
                            showmotionstring = True
                            motionpic.motionlevel = motionlevel
                            If motion.motionbeep Then
                                motionsound(motion.musicfile)
                            End If
                            ' With savecaption, the kept picture is the grabbed frame with the
                            ' caption drawn on it. Without it, a second frame is grabbed for the
                            ' picture, while motionimage still holds the first.
                            If savecaption Then
                                motionpic.image = Me.Overlay.drawText(motionimage, Me.CaptionInfo, True)
                                If globals.debugactive Then globals.logger.write(camName() & " motion capture with overlay " & Str(motionlevel))
                            Else
                                motionpic.image = Me.vcxGrabFrame
                                If globals.debugactive Then globals.logger.write(camName() & " motion save " & Str(motionlevel))
                            End If

                        Catch ex As Exception
                        End Try
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns without sending when the lock or the interval stops it. A caller-supplied subject
    ''' and message are used as given. Otherwise the text reports motion or no motion with the date
    ''' and time, and the HTML links to the configured site, showing the attached picture when a
    ''' file is given.
    ''' </summary>
    Public Function motionemail_send(ByVal filename As String, ByRef motion As motionstruc, ByVal motiondetected As Boolean, Optional ByVal subj As String = "", Optional ByVal msg As String = "") As Boolean
        Static senderemaillocked As Boolean = False
        If senderemaillocked Then Exit Function
        ' motionemailhours is converted to milliseconds: 2 hours is 7200000 ms after
        ' motionemaillastsent. motion is the caller's, so the time sent is kept for the next call;
        ' the first mail (nothing sent yet) goes out at once.
        If motion.motionemaillastsent <> 0 AndAlso motion.motionemaillastsent + (motion.motionemailhours * 60 * 60 * 1000) > Environment.TickCount Then Exit Function
        senderemaillocked = True
        Dim email_subject As String
        Dim email_html As String = ""
        Dim email_message As String = ""
        ' With motionemailpicture False the attachment is dropped, which also selects the text
        ' version without the picture.
        If motion.motionemailpicture = False Then filename = ""

        If msg > "" And subj > "" Then
            email_subject = subj
            email_message = msg
            email_html = ""
        Else
            If motiondetected Then

                email_subject = Me.camName & " motion detection"
                email_html = "<h1>" & (Me.camName) & " detected motion</h1>" & DateString & " " & TimeString
                email_message = ((Me.camName) & " detected motion " & DateString & " " & TimeString)
            Else
                email_subject = Me.camName & " NO motion detection"
                email_html = "<h1>" & (Me.camName) & " detected <b>no</b> motion</h1>" & DateString & " " & TimeString
                email_message = ((Me.camName) & " detected NO motion " & DateString & " " & TimeString)
            End If
            If filename > "" Then
                email_html &= vbNewLine & "<p><a href=""" & config.LogiSphereURL & """><img src=""cid:aPicture"" border=""0"" alt=""" & config.WebCamName & """></a>"
                email_message &= vbNewLine & "See attached image"
            Else
                email_html &= vbNewLine & "<p><a href=""" & config.LogiSphereURL & """>" & config.WebCamName & "</a>"

            End If
        End If

        ' A malformed address throws out of send_email to the caller; the lock is released anyway.
        Try
            If Not send_email(config.UserName & " <" & config.Email & ">", motion.motionemail, motion.emailserver, motion.emailuser, motion.emailpassword, _
                           email_subject, email_message, email_html, filename) Then
                If motiondetected Then
                    localsave.motion.motionemailonmotion = False
                Else
                    localsave.motion.motionemailonnomotion = False
                End If
            End If

            motion.motionemaillastsent = Environment.TickCount
        Finally
            senderemaillocked = False
        End Try

    End Function

    ''' <summary>
    ''' Recomputes domotioncheck: it is True only when the camera is active and local save or FTP is
    ''' active with motioncheck. A change is logged. When detection is on and either feature wants
    ''' idle-user detection, the global keyboard hook is requested; otherwise a hook that is in
    ''' place is released. Each call with detection on restarts the ignore-first window by setting
    ''' motionstartdetection to now.
    ''' </summary>
    Function setDoMotionCheck() As Boolean
        If Not cam.active Then
            domotioncheck = False
            donomotioncheck = False
            Exit Function
        End If
        Dim oldmotiondetection As Boolean = domotioncheck
        Dim oldnomotiondetection As Boolean = donomotioncheck
        domotioncheck = False
        donomotioncheck = False
        If localsave.motion.motioncheck Then
            If localsave.active Then
                domotioncheck = True
            End If
        End If
        If ftp.motion.motioncheck Then
            If ftp.active Then
                domotioncheck = True
            End If
        End If
        If oldmotiondetection <> domotioncheck Then
            If domotioncheck Then
                UpdateServerLog = camName() & " activated motion detection"
                If globals.debugactive Then globals.logger.write(camName() & " activated motion detection")
            Else
                UpdateServerLog = camName() & " deactivated motion detection"
                If globals.debugactive Then globals.logger.write(camName() & " deactivated motion detection")
            End If
        End If
        If Me.domotioncheck Then
            If ftp.motion.motiondetectidleuser Or localsave.motion.motiondetectidleuser Then
                globals.doHookKeyboard = True
                kbhooked = True
            ElseIf globals.Hooks.ishooked Then
                globals.doHookKeyboard = False
                kbhooked = False
            End If
        ElseIf globals.Hooks.ishooked Then
            globals.doHookKeyboard = False
            kbhooked = False
        End If

        If Me.domotioncheck Then
            Me.motionstartdetection = Environment.TickCount
        End If
        Return domotioncheck
    End Function

    Sub disableDoMotionCheck()
        domotioncheck = False
        donomotioncheck = False
    End Sub

    ''' <summary>
    ''' Asks the control for a new level only when doit or domotioncheck is set and more than 500 ms
    ''' have passed since the last read; otherwise it returns the cached level. With any auto
    ''' trigger on, level + 1 is added to the auto-level history, so even a reading of 0 adds a
    ''' non-zero value.
    ''' </summary>
    Public Function DetectMotion(ByVal doit As Boolean) As Integer
        Static lastmotioncheck As Integer
        If doit Or Me.domotioncheck Then
            If lastmotioncheck + 500 < Environment.TickCount Then
                Me.motionlevel = vcx.DetectMotion
                If Me.ftp.motion.AutoTrigger Or Me.localsave.motion.AutoTrigger Or Me.videosave.svautotrigger Then
                    set_AutoMotionLevel(motionlevel + 1)
                End If

                lastmotioncheck = Environment.TickCount
            End If
        End If
        Return Me.motionlevel
    End Function

#End Region

#Region "vcx calls"
#Region "setProperties"
    Public Delegate Sub vcxSetPropertiesCallback(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Dock As DockStyle, ByVal Visible As Boolean)
    ''' <summary>
    ''' Positions and shows the control; when called from another thread it re-enters itself through
    ''' Invoke with the same arguments.
    ''' </summary>
    Public Sub vcxSetProperties(ByVal Left As Integer, ByVal Top As Integer, ByVal Width As Integer, ByVal Height As Integer, ByVal Dock As DockStyle, ByVal Visible As Boolean)
        If Me.vcx.InvokeRequired Then
            Dim d As New vcxSetPropertiesCallback(AddressOf vcxSetProperties)
            Me.Invoke(d, New Object() {Left, Top, Width, Height, Dock, Visible})
            Exit Sub
        End If
        Me.vcx.Left = Left
        Me.vcx.Top = Top
        Me.vcx.Width = Width
        Me.vcx.Height = Height
        Me.vcx.Dock = Dock
        Me.vcx.Visible = Visible
    End Sub
#End Region

#Region "vcxGrabFrame"
    Public Delegate Function vcxGrabFrameCallback() As Image
    ''' <summary>
    ''' Grabs on the control's thread: from another thread it invokes itself there and returns that
    ''' frame.
    ''' </summary>
    Public Function vcxGrabFrame() As Image
        Dim returnvalue As Image = Nothing
        If Me.vcx.InvokeRequired Then
            If globals.debugactive Then globals.logger.write("GrabFrame invoked")
            Dim d As New vcxGrabFrameCallback(AddressOf vcxGrabFrame)
            returnvalue = Me.Invoke(d)
        Else
            Return vcx.GrabFrame
        End If
        Return returnvalue
    End Function
#End Region

#Region "vxcConnected"
    Public Delegate Function vcxConnectedCallback(ByVal connected As Boolean) As Boolean
    ''' <summary>
    ''' Sets the control's Connected state on its own thread. Returns False only when the control
    ''' throws, so a successful disconnect also returns True.
    ''' </summary>
    Public Function vcxConnected(ByVal connected As Boolean) As Boolean
        Dim returnvalue As Boolean = True
        If Me.vcx.InvokeRequired = True Then
            If globals.debugactive Then globals.logger.write("vcxConnected invoked")
            Dim d As New vcxConnectedCallback(AddressOf vcxConnected)
            returnvalue = CBool(Me.Invoke(d, connected))
        Else
            Try
                vcx.Connected = connected
            Catch
                Return False
            End Try
        End If
        Return returnvalue
    End Function
#End Region
#End Region

#Region "common calls"

    ''' <summary>
    ''' Rebuilds vprofiles with one name for each profile the control reports; if reading a name
    ''' fails, the remaining entries stay Nothing.
    ''' </summary>
    Public Sub SetVprofiles()
        ReDim vprofiles(0 To vcx.GetProfileCount - 1)
        Try
            Dim idx As Integer
            For idx = 0 To vcx.GetProfileCount - 1
                vprofiles(idx) = vcx.GetProfileName(idx)
            Next
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Reads one channel number per line from tuner.txt in the camera's config folder. The last
    ''' piece after splitting on newlines is skipped, so "5\r\n12\r\n" yields channels 5 and 12. A
    ''' line that is not a number is logged and skipped. The channels are sorted and the device is
    ''' tuned to the first one; minchannel and maxchannel become the range seen.
    ''' </summary>
    Private Sub read_tuner_channels()
        Dim configtunerfile As String
        Dim channelcounter As Integer
        configtunerfile = configdir() & "\cam" & Me.cam.camdevice & "\tuner.txt"
        If System.IO.File.Exists(configtunerfile) Then
            Dim thischannel As Integer = 0
            Try
                If globals.debugactive Then globals.logger.write(camName() & " read " & configtunerfile)
                Dim tunerstrings() As String = Split(utils.readfile(configtunerfile), Environment.NewLine)
                Me.minchannel = 250
                Me.maxchannel = 0
                ReDim channels(UBound(tunerstrings) - 1)
                channelcounter = 0

                For thischannel = 0 To UBound(tunerstrings) - 1
                    Try
                        channels(channelcounter) = tunerstrings(thischannel)
                        If channels(channelcounter) < Me.minchannel Then Me.minchannel = channels(channelcounter)
                        If channels(channelcounter) > maxchannel Then maxchannel = channels(channelcounter)
                        channelcounter += 1
                    Catch ex As Exception
                        If globals.debugactive Then globals.logger.write("tuner.txt error " & ex.Message)
                    End Try
                Next
                Array.Sort(channels)
                Me.havechannels = True
                vcx.SetTunerChannel(channels(0))
                UpdateServerLog = camName() & " switched TV channel to #" & channels(0) & " on startup"

            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("unable to read file " & configtunerfile & " " & ex.Message)
            End Try
            If globals.debugactive Then globals.logger.write("read channels, min = " & Str(Me.minchannel) & ", max = " & Str(Me.maxchannel))
        Else
            If globals.debugactive Then globals.logger.write("tuner file " & configtunerfile & " not found")
        End If
    End Sub

    Public videoinputs() As Integer
    Public VideoInputsText() As String
    ''' <summary>
    ''' With videoinput.txt present, each line without # is read as number:internal name:public
    ''' name. The public name is used when it is not empty, otherwise the internal name, so
    ''' "1:Composite:Front door" gives input 1 shown as Front door. A line with fewer than three
    ''' fields throws and is logged and skipped. Without the file, one line per device input is
    ''' written, with the device's name in both name fields. Returns True only when the file was
    ''' read.
    ''' </summary>
    Private Function readwrite_video_inputs() As Boolean
        Dim configvideoinputfile As String
        Dim videoinputcounter As Integer
        Dim returnvalue As Boolean
        configvideoinputfile = configdir() & "\cam" & Me.cam.camdevice & "\videoinput.txt"
        ' The config folder is created first, so the file can be written when it is missing.
        If Not System.IO.Directory.Exists(configdir() & "\cam" & Me.cam.camdevice) Then System.IO.Directory.CreateDirectory(configdir() & "\cam" & Me.cam.camdevice)
        If System.IO.File.Exists(configvideoinputfile) Then
            Dim thisvideoinput As Integer = 0
            Try
                Dim inputstrings() As String = Split(utils.readfile(configvideoinputfile), Environment.NewLine)
                Me.minvideoinput = 250
                Me.maxvideoinput = 0
                ReDim videoinputs(UBound(inputstrings) - 1)
                ReDim VideoInputsText(UBound(inputstrings) - 1)
                Dim videoinputstr(2) As String
                videoinputcounter = 0
                For thisvideoinput = 0 To UBound(inputstrings) - 1
                    Try
                        If inputstrings(thisvideoinput).IndexOf("#") < 0 Then
                            videoinputstr = Split(inputstrings(thisvideoinput), ":")
                            videoinputs(videoinputcounter) = videoinputstr(0)
                            If videoinputstr(2) > "" Then
                                VideoInputsText(videoinputcounter) = videoinputstr(2)
                            Else
                                VideoInputsText(videoinputcounter) = videoinputstr(1)
                            End If
                            If videoinputs(videoinputcounter) < Me.minvideoinput Then Me.minvideoinput = videoinputs(videoinputcounter)
                            If videoinputs(videoinputcounter) > maxvideoinput Then maxvideoinput = videoinputs(videoinputcounter)
                            videoinputcounter += 1
                        End If
                    Catch ex As Exception
                        If globals.debugactive Then globals.logger.write("videoinput.txt error " & ex.Message)
                    End Try
                Next
                ' Fewer than two usable entries switch input selection off.
                If videoinputcounter < 2 Then
                    If globals.debugactive Then globals.logger.write(Me.camName & " Video Input switching off as there was only one entry in  " & configvideoinputfile)
                    Me.cam.hasVideoInputs = False
                End If
                returnvalue = True
            Catch ex As Exception
                If globals.debugactive Then globals.logger.write("unable to read file " & utils.configdir() & "videoinput.txt" & ex.Message)
            End Try
            If globals.debugactive Then globals.logger.write("read videoinputs, min = " & Str(Me.minvideoinput) & ", max = " & Str(Me.maxvideoinput))
        Else
            If globals.debugactive Then globals.logger.write("video input file " & configdir() & "\videoinput.txt not found, create it")
            ReDim videoinputs(vcx.GetVideoInputCount())
            ReDim VideoInputsText(vcx.GetVideoInputCount())
            Using outputfile As New System.IO.StreamWriter(configvideoinputfile)
                outputfile.WriteLine("# this file contains all the available video inputs for this device")
                outputfile.WriteLine("# format: ")
                outputfile.WriteLine("# input number:internal name:public name")
                For videoinputcounter = 0 To vcx.GetVideoInputCount() - 1
                    outputfile.WriteLine(Trim(Str(videoinputcounter)) & ":" & vcx.GetVideoInputName(videoinputcounter) & ":" & vcx.GetVideoInputName(videoinputcounter))
                    videoinputs(videoinputcounter) = videoinputcounter
                    VideoInputsText(videoinputcounter) = vcx.GetVideoInputName(videoinputcounter)
                Next
                outputfile.Close()
                UpdateServerLog = camName() & " Created VideoInput file" & vbNewLine & configvideoinputfile
            End Using
        End If
        Return returnvalue
    End Function

#Region "configuration structures"

    ''' <summary>
    ''' Per-camera settings stored in cam.xml. active is the wanted state, while camrunning is set
    ''' by the frame pipeline once frames arrive and cleared on errors or close.
    ''' </summary>
    Public Structure camstruc
        Dim active As Boolean
        Dim camrunning As Boolean
        Dim name As String
        Dim isTuner As Boolean
        Dim hasVideoInputs As Boolean
        Dim selectedVideoInput As Integer
        Dim inputvideosize As String
        Dim outputsize As String
        Dim videoquality As Integer
        Dim camdevice As String
        Dim camurl As String
        Dim camuser As String
        Dim campw As String
        Dim previewaudio As Boolean

        Dim enablehighres As Boolean 'allow viewer to switch on highres mode in video server
        Dim nolimit As Boolean
        Dim maxmjpeg As Integer
        ''' <summary>
        ''' Frames per second; the grab timer period is 1000 / framerates ms.
        ''' </summary>
        Dim framerates As Double
        Dim webcamtext As String
        Dim driverzoom As Boolean 'use internal camera zoom
        Dim minzoom As Double 'min zoom
        Dim maxzoom As Double
        Dim showframerate As Boolean
    End Structure

    ''' <summary>
    ''' Motion and email settings, with one copy each inside ftp and localsave. MotionTrigger is
    ''' compared directly with the device's motion level. MotionIgnoreFirst is in seconds,
    ''' motionemailhours in hours and motionidleuserminutes in minutes; motionemaillastsent holds an
    ''' Environment.TickCount value.
    ''' </summary>
    Public Structure motionstruc
        Dim motionbeep As Boolean
        Dim motioncheck As Boolean
        Dim motionnomove As Boolean
        Dim MotionTrigger As Integer
        Dim AutoTrigger As Boolean
        Dim motionreplaycount As Integer
        Dim musicfile As String
        Dim motionreplayframerate As Integer
        Dim motionemail As String
        Dim emailserver As String
        Dim emailuser As String
        Dim emailpassword As String
        Dim MotionIgnoreFirst As Integer
        Dim motionemailpicture As Boolean
        Dim motionemailonmotion As Boolean
        Dim motionemailonnomotion As Boolean
        Dim motionemailhours As Double ' interval in hours
        Dim motionemaillastsent As Integer
        Dim motiondetectidleuser As Boolean
        Dim motionidleuserminutes As Integer
    End Structure
    ''' <summary>
    ''' PTZ head settings stored in ptz.xml. webcamposx, y and z form the position restored when
    ''' webcamposrestore is set, and followMotion lets TimerGrabFrame_doit start FollowMotion.
    ''' </summary>
    Public Structure PtzSettings
        Dim active As Boolean
        Dim ptzrunning As Boolean
        Dim devicename As String
        Dim tpdevice As String
        Dim invertleftright As Boolean
        Dim invertupdown As Boolean
        Dim webcamposx As Integer
        Dim webcamposy As Integer
        Dim webcamposz As Double
        Dim webcampossave As Boolean
        Dim webcamposrestore As Boolean
        Dim stepdelay As Integer
        Dim AlternativeHoming As Boolean
        Dim followMotion As Boolean
    End Structure
    ''' <summary>
    ''' A saveinterval of 0 makes the ftp_property setter deactivate FTP upload; SaveCaption decides
    ''' whether motion pictures get the caption.
    ''' </summary>
    Public Structure ftpstruc
        Dim active As Boolean
        Dim saveinterval As Integer
        Dim FTPTimeFile As Boolean
        Dim ftphost As String
        Dim ftpport As Integer
        Dim ftpdir As String
        Dim ftpfile As String 'if not ftptimefile
        Dim ftpuser As String
        Dim ftppassword As String
        Dim saveonwebaccess As Boolean
        Dim SaveCaption As Boolean
        Dim motion As motionstruc
    End Structure

    Public Structure localsavestruc
        Dim active As Boolean
        Dim saveinterval As Integer
        Dim localsavefile As String 'name if not timefile
        Dim saveonwebaccess As Boolean
        Dim LocalSaveDir As String
        Dim LocalSaveTimeFile As Boolean
        Dim SaveCaption As Boolean
        Dim motion As motionstruc
    End Structure
    ''' <summary>
    ''' The svrecordtype values checked in this class are SingleFrameMotion, fed with motion levels
    ''' in TimerGrabFrame_doit, and SingleFrameWeb, fed on each web picture read. svsizelimit is
    ''' scaled by 1024 × 1024 in recordvideo_checksize.
    ''' </summary>
    Public Structure videosavestruc
        Dim active As Boolean 'whatever state the user wants it to have
        Dim svactive As Boolean 'calculated state
        Dim lastsvactive As Boolean
        Dim svcaptured As Integer
        Dim svkeeprecordinguntil As Integer
        Dim svdirectory As String
        Dim svfilename As String
        Dim svfilenametimebased As Boolean
        Dim svtimelimitactive As Boolean
        Dim svsizelimitactive As Boolean
        Dim svtimelimit As Integer
        Dim svsizelimit As Integer
        Dim svrecordtype As String 'realtime, reduced, 1 image every x seconds
        Dim svmotiontrigger As Integer
        Dim svautotrigger As Boolean
        Dim svframerate As Integer
        Dim svfiletype As String ' WMV only one allowed atm
        Dim svaudiocodec As String
        Dim svvideocodec As String
        Dim svrecordaudio As Boolean
        Dim svcodecquality As Integer
        Dim svkeeprecording As Integer
        Dim svstorecaption As Boolean
    End Structure

    ''' <summary>
    ''' vport and vclients are text read with Val, and currentvsprofile indexes vprofiles. A
    ''' vaudiodevice or vaudiochannel of -1 means not set and makes vserver_ok fail.
    ''' </summary>
    Public Structure vserverstruc
        Dim active As Boolean
        Dim vport As String
        Dim vserverrunning As Boolean
        Dim vsondemand As Boolean
        Dim vsbroadcast As Boolean
        Dim vsbroadcasturl As String
        Dim vsusername As String
        Dim vspassword As String
        Dim currentvsprofile As Integer
        Dim vwmtversion As Integer
        Dim vclients As String
        Dim audiofeedback As Boolean
        Dim vprofile As String
        Dim vaudiodevice As Integer
        Dim vaudiochannel As Integer
        Dim videocheckconditions As Boolean
    End Structure
#End Region
#End Region

#Region "TimerGrabFrame"

    ''' <summary>
    ''' The first frame is taken at once, so the picture is filled before the first timer tick.
    ''' </summary>
    Public Sub start_TimerGrabFrame()
        If globals.debugactive Then globals.logger.write("start cam timer")
        TimerGrabFrame_doit("start ct")
        TimerGrabFrame.Enabled = True
    End Sub
    ''' <summary>
    ''' Stop errors are ignored, for example when halt has already set the timer to Nothing.
    ''' </summary>
    Public Sub stop_TimerGrabFrame()
        If globals.debugactive Then globals.logger.write("stop cam timer")
        Try
            TimerGrabFrame.Stop()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The per-frame pipeline, guarded by a static lock against overlapping calls. With the device
    ''' connected, it checks motion for local save and then FTP, skipping a feature while the head
    ''' moves if motionnomove is set. It feeds a SingleFrameMotion recording, and grabs, zooms,
    ''' captions and stores a frame when one is due. It may then start FollowMotion and marks the
    ''' camera running. Errors count toward deactivating the camera; when the device is disconnected
    ''' and the camera inactive, the timer stops.
    ''' </summary>
    Public Sub TimerGrabFrame_doit(ByVal info As String)
        Dim oneframecaptured As Boolean = True
        Static errors As Integer = 0
        Static errorbursts As Integer = 0
        ' capturedimage holds the frame grabbed for motion this tick; it is reused as the stored
        ' picture so the device is not asked twice.
        Static capturelock As Boolean
        Static inframingprocess As Boolean
        Static capturedimage As Image
        Static img As Image
        Static followaftertimer As Integer
        If capturelock Then
            If globals.debugactive Then globals.logger.write("TimeGrabFrame_doit still running?")
            Exit Sub
        Else
            capturelock = True
        End If

        Try
            If vcx.Connected Then
                Try
                    inframingprocess = True
                    Me.didCheckForMotion = False
                    Me.didCaptureForMotion = False
                    If domotioncheck Then
                        If Me.localsave.motion.motioncheck Then
                            Try
                                If Me.localsave.motion.motionnomove Then
                                    If Me.ptz.active Then
                                        If Me.mover.spheremoving Then
                                            If globals.debugactive Then globals.logger.write("no motion detection after move")
                                            Me.motionlevel = Me.DetectMotion(False)
                                            Me.didCaptureForMotion = False
                                            GoTo dontcheckmotion1
                                        End If
                                    End If
                                End If
                                Me.didCaptureForMotion = Me.DoMotionCheckSub(capturedimage, localsave.motion, Me.motionpiclocalsave, Me.localsave.SaveCaption)

                            Catch ex As Exception
                                If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " " & ex.Message)

                            End Try
                        End If
dontcheckmotion1:
                        If Me.ftp.motion.motioncheck Then
                            Try
                                If Me.ftp.motion.motionnomove Then
                                    If Me.ptz.active Then
                                        If Me.mover.spheremoving Then
                                            If globals.debugactive Then globals.logger.write("no motion detection after move")
                                            Me.motionlevel = Me.DetectMotion(False)
                                            Me.didCaptureForMotion = False
                                            GoTo dontcheckmotion2
                                        End If
                                    End If
                                End If
                                ' The FTP result is ORed with the local-save result, so a capture
                                ' by either feature counts.
                                Me.didCaptureForMotion = Me.DoMotionCheckSub(capturedimage, ftp.motion, Me.motionpicftp, Me.ftp.SaveCaption) Or Me.didCaptureForMotion

                            Catch ex As Exception
                                If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " " & ex.Message)
                            End Try

                        End If
                    End If
dontcheckmotion2:
                    ' A SingleFrameMotion recording gets the current level and the auto level on
                    ' every tick; DetectMotion(True) reads the level even when motion detection is
                    ' off for the picture features.
                    If Me.videosaver IsNot Nothing Then
                        If videosave.svrecordtype = "SingleFrameMotion" Then
                            If Not didCheckForMotion Then Me.motionlevel = Me.DetectMotion(True)
                            Me.videosaver.dovideosave(motionlevel, currentAutoMotionLevel)
                        End If
                    End If
                    ' A new frame is grabbed only when the last stored one has been read, or when
                    ' it is at least lzdelay (60 s) old. Example: unread and stored 10 s ago means
                    ' no grab; unread and stored 70 s ago means a grab.
                    If Me.PictureMemory.read = False Then
                        If Environment.TickCount < Me.PictureMemory.tick + Me.lzdelay Then
                            If oneframecaptured Then
                                inframingprocess = False
                            End If
                        End If
                    ElseIf Me.PictureMemory.read = True Then
                        inframingprocess = True
                    End If
                    If inframingprocess Then
                        If didCaptureForMotion Then
                            Me.picnocaption = capturedimage
                        Else
                            picnocaption = vcxGrabFrame()
                        End If

                        If cam.showframerate Then
                            framescaptured += 1
                        End If
                        ' Software zoom applies unless driver zoom is used with an active head,
                        ' where Zoom sends the zoom to the head instead.
                        If Not cam.driverzoom Or (Not Me.ptz.active) Then
                            Me.picnocaption = zoomer.getimage(picnocaption)
                        End If


                        ' The caption goes into the stored picture only when CaptionInfo.Preview
                        ' is False; picnocaption always stays without it.
                        If CaptionInfo.Active And (Not CaptionInfo.Preview) Then
                            img = Me.Overlay.drawText(picnocaption, CaptionInfo, False)
                        Else
                            img = Me.picnocaption
                        End If

                        ' Waits at most 1 s for PictureMemory; if it stays busy, this frame is
                        ' dropped.
                        Dim tries As Integer = 10
                        While Not Me.PictureMemory.ready And tries > 0
                            tries -= 1
                            If globals.debugactive Then globals.logger.write("TimerGrabFrame_doit Waiting for PictureMemory to get ready")
                            Threading.Thread.Sleep(100)
                        End While
                        If Me.PictureMemory.ready Then
                            SyncLock Me.PictureMemory
                                Me.PictureMemory.setimage(img, cam.videoquality)
                            End SyncLock
                        End If

                    End If

                    ' Follow motion runs at most once a second, and not within a second of the
                    ' head's last move. When no frame was grabbed this tick, one is grabbed and
                    ' zoomed first, so getCurrentImage returns a current picture. The analysis
                    ' runs on its own thread.
                    If Me.ptz.active And Me.ptz.followMotion Then
                        If followaftertimer + 1000 < Environment.TickCount And Me.mover.lastmoving + 1000 < Environment.TickCount Then
                            If Not inframingprocess Then
                                If didCaptureForMotion Then
                                    Me.picnocaption = capturedimage
                                Else
                                    picnocaption = vcxGrabFrame()
                                End If
                                If cam.showframerate Then
                                    framescaptured += 1
                                End If
                                If Not cam.driverzoom Or (Not Me.ptz.active) Then
                                    Me.picnocaption = zoomer.getimage(picnocaption)
                                End If

                            End If
                            Dim followMotionThread As New System.Threading.Thread(AddressOf FollowMotion)
                            followMotionThread.Name = "FollowMotion " & TimeString
                            followMotionThread.Start()
                            followaftertimer = Environment.TickCount
                        End If
                    End If


                    ' The first good frame marks the camera running and asks for the video server
                    ' conditions to be checked again.
                    If Not Me.cam.camrunning Then
                        Me.cam.camrunning = True
                        Me.vserver.videocheckconditions = True
                    End If
                Catch ex As Exception
                    If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " picture refresh failed, cam not ready? ")
                    Me.cam.camrunning = False
                    Me.vserver.videocheckconditions = True
                    errors += 1
                    ' A burst means more than 30 seconds' worth of consecutive errors and more
                    ' than 10 of them: at 1 fps that is 31 errors, at 10 fps 301. Each burst
                    ' warns, pauses 500 ms and restarts the count.
                    If (errors / Me.cam.framerates > 30 And errors > 10) Then
                        WarningServerLog = "Cam " & Me.camName & " many errors while frame capturing..."
                        If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " many errors while frame capturing...")
                        Threading.Thread.Sleep(500)
                        errorbursts += 1
                        errors = 0
                    End If
                End Try
                ' After a failed frame camrunning is False, so Exit Try skips the reset below and
                ' the error counts carry on.
                If Not Me.cam.camrunning Then
                    Exit Try
                End If
                errors = 0
                errorbursts = 0
            Else
                If Not Me.cam.active Then
                    If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " cam.active false, stop timergrabframe")
                    TimerGrabFrame.Stop()
                End If
            End If
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write(Me.cam.camdevice & " cam timer " & ex.Message)
            TimerGrabFrame.Stop()
        End Try
        ' After three bursts, while errors are still counting, the camera is switched off through
        ' cam_property, which closes the device and stops the timer.
        If errorbursts > 2 And errors > 0 Then
            WarningServerLog = "Deactivating " & camName() & ", too many errors..."
            If globals.debugactive Then globals.logger.write("Deactivating " & camName() & ", too many errors...")
            Dim thiscam As camstruc = cam
            thiscam.active = False
            cam_property = thiscam
        End If

        capturelock = False
    End Sub

#End Region

#Region "ptz"
    ''' <summary>
    ''' Asks mover whether ptz.tpdevice is available and returns its list number through selected.
    ''' </summary>
    Public Function ptzfound(ByRef selected As Integer) As Boolean
        Return mover.getSelected(ptz.tpdevice, selected)
    End Function

    Public Function getTPDevice(ByVal selected As String) As String
        Return mover.getTPDevice(selected)
    End Function

    Public Sub ptzCloseDevice()
        mover.CloseDevice()
    End Sub

    ''' <summary>
    ''' Converts a zoom factor to the head's scale as CInt(value × 100) - 100, so 1.0 gives 0 and
    ''' 2.5 gives 150.
    ''' </summary>
    Public Sub ptzEnqueue(ByVal action As String, ByVal value As Double)
        ptzEnqueue(action, CInt((value * 100)) - 100)
    End Sub

    ''' <summary>
    ''' Each enqueue locks mover.movequeue, so callers on different threads, such as FollowMotion,
    ''' do not interleave.
    ''' </summary>
    Public Sub ptzEnqueue(ByVal action As String, ByVal value As Integer)
        SyncLock mover.movequeue
            mover.movequeue.Enqueue(action, value)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Without a value, the action is queued with mover.minstep.
    ''' </summary>
    Public Sub ptzEnqueue(ByVal action As String)
        SyncLock mover.movequeue
            mover.movequeue.Enqueue(action, mover.minstep)
        End SyncLock
    End Sub
    Public Sub ptzEnqueue(ByVal move As mover.movestruc)
        SyncLock mover.movequeue
            mover.movequeue.Enqueue(move)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Maps a point (sx, sy) in a width x height picture to head coordinates rounded to multiples
    ''' of 5; for x, a raw 37 gives CInt(7.4) × 5 = 35 and a raw 38 gives 40. When both results lie
    ''' within ±5, the move becomes 0, 0. Otherwise each axis within 6 of its limit is set to that
    ''' limit with its sign.
    ''' </summary>
    Public Sub ptzCalculatePos(ByRef x As Integer, ByRef y As Integer, ByVal sx As Integer, ByVal sy As Integer, ByVal width As Integer, ByVal height As Integer)
        'figure out where to move to
        x = (CInt((((sx) / width) * mover.WidthValue + mover.hminv) / 5)) * 5
        y = (CInt((-((sy) / height) * mover.HeightValue + mover.HorizontalMaxValue) / 5)) * 5
        If Math.Abs(y) < 6 And Math.Abs(x) < 6 Then
            x = 0
            y = 0
        Else
            If (Math.Abs(x) + 6) > mover.HorizontalMaxValue Then
                x = mover.HorizontalMaxValue * Math.Sign(x)
            End If
            If Math.Abs(y) + 6 > mover.VerticalMaxValue Then
                y = mover.VerticalMaxValue * Math.Sign(y)
            End If
        End If


    End Sub

    Public Function ptzStatus() As String
        Return mover.status
    End Function

    Public Function ptzHpos() As Integer
        Return mover.hpos
    End Function

    Public Function ptzVpos() As Integer
        Return mover.vpos
    End Function

    Public Sub setAlternativeHoming(ByVal ah As Boolean)
        If Not mover Is Nothing Then
            mover.setAlternativeHoming(ah)
        End If
    End Sub


    Public Function ptzqueuecount() As Integer
        Return mover.ptzqueuecount()
    End Function

#End Region
#Region "image"

    ''' <summary>
    ''' Returns the last frame from the pipeline, zoomed but without caption; it is Nothing before
    ''' the first frame.
    ''' </summary>
    Public Function getCurrentImage() As Image
        Try
            Return picnocaption
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("getCurrentImage Error: " & ex.Message & vbNewLine & ex.StackTrace)
            Return Nothing
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Tears this camera down: it stops and releases the frame timer, and ends a running recording
    ''' by pushing inactive settings to the saver. It releases the keyboard hook this camera asked
    ''' for and stops the savers' timers, the server, the head and the camera. It then closes the
    ''' preview and the PTZ device and releases vcx. Any error ends the sequence and is only logged.
    ''' </summary>
    Public Sub halt()
        Try
            TimerGrabFrame.Stop()
            If Not Me.videosaver Is Nothing Then
                If Me.videosave.svactive Then
                    Me.videosave.active = False
                    Me.videosave.svactive = False
                    Me.videosaver.videosave_property = Me.videosave
                    Me.videosaver = Nothing
                End If
            End If
            ' With TimerGrabFrame set to Nothing here, the stop_TimerGrabFrame call inside
            ' cam_open_or_close below throws and is absorbed by its Catch.
            TimerGrabFrame = Nothing

            If kbhooked Then
                globals.doHookKeyboard = False
            End If

            If Not ftpsaver Is Nothing Then
                Try
                    ftpsaver.TimerGrabFrame.Stop()
                Catch ex As Exception
                End Try
            End If
            If Not localsaver Is Nothing Then
                Try
                    localsaver.TimerGrabFrame.Stop()
                Catch ex As Exception
                End Try
            End If
            If vserver.active Then
                vserver_stop()
            End If
            If Me.ptz.active Then
                sphere_open_or_close(False)
            End If
            If Me.cam.active Then
                cam_open_or_close(False)
            End If
            ClosePreviewWindow()
            ptzCloseDevice()
            vcx = Nothing
            If globals.debugactive Then globals.logger.write("vcx halted")
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("fvcx " & camName() & " halt error " & ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Prefers the configured name and falls back to the device name; log lines throughout use it.
    ''' </summary>
    Public Function camName() As String
        Dim retstr As String
        If cam.name > "" Then
            retstr = cam.name
        Else
            retstr = Me.cam.camdevice
        End If
        Return retstr
    End Function

#Region "older"

    ''' <summary>
    ''' Defaults for a motionstruc: auto trigger on, with a fixed trigger of 40 as fallback, and the
    ''' first 10 seconds ignored. Motion is not checked while the head moves. Emails carry the
    ''' picture and go out at most every 2 hours. The idle-user threshold is 30 minutes, and the
    ''' motion sound is motion.wav in the start folder.
    ''' </summary>
    Private Function init_motion() As motionstruc
        Dim motiondefault As motionstruc = Nothing
        motiondefault.motionbeep = False
        motiondefault.motioncheck = False
        motiondefault.motionemail = ""
        motiondefault.motionemailonmotion = False
        motiondefault.motionnomove = True
        motiondefault.motionreplayframerate = 5
        motiondefault.MotionTrigger = 40
        motiondefault.AutoTrigger = True
        motiondefault.musicfile = startpath & "motion.wav"
        motiondefault.MotionIgnoreFirst = 10
        motiondefault.emailserver = ""
        motiondefault.emailpassword = ""
        motiondefault.emailuser = ""
        motiondefault.motionemailpicture = True
        motiondefault.motionemailonnomotion = False
        motiondefault.motionemailhours = 2
        motiondefault.motionidleuserminutes = 30
        motiondefault.motiondetectidleuser = False

        Return motiondefault

    End Function

    ''' <summary>
    ''' The email server may carry a :port suffix, and only the host part is resolved through DNS,
    ''' so "host:25" resolves "host". A failed lookup clears the server and writes a warning.
    ''' Without a server or a recipient, both email flags are turned off. The caller's structure is
    ''' changed through ByRef.
    ''' </summary>
    Private Sub verify_motion(ByRef motion As motionstruc, ByVal register As String)
        'Verify Email Server
        If motion.emailserver > "" Then
            Try
                Dim dns As System.Net.IPAddress()
                Dim emailhost As String
                If motion.emailserver.IndexOf(":") > -1 Then
                    emailhost = motion.emailserver.Substring(0, motion.emailserver.IndexOf(":"))
                Else
                    emailhost = motion.emailserver
                End If
                dns = System.Net.Dns.GetHostAddresses(emailhost)
            Catch ex As Exception
                WarningServerLog = camName() & " " & register & "Email Server DNS Error on " & motion.emailserver & " " & ex.Message
                motion.emailserver = ""
            End Try
        End If
        If motion.emailserver = "" Or motion.motionemail = "" Then
            motion.motionemailonnomotion = False
            motion.motionemailonmotion = False
        End If
    End Sub

#Region "AutoMotionLevel"
    ''' <summary>
    ''' Runs when row 0 of AutoMotionLevel is full. It advances row 1's cursor, wrapping from 11 to
    ''' 1, and stores there a value derived from the sum of the ten raw levels.
    ''' currentAutoMotionLevel becomes the mean of the non-zero row 1 values, at least 1. Values
    ''' above 1.1 × the level before this update count as peaks. With 10 values, two or more peaks
    ''' move the level toward the peak mean by the difference divided by the number of values.
    ''' </summary>
    Private Sub calc_AutoMotionLevel()
        Dim motiontn As Integer = 0
        Dim i As Integer
        Dim amltn As Byte = 0
        Dim peakcount As Byte = 0
        Dim peaksum As Integer = 0

        Dim amlindex As Byte

        Dim amldelta As Byte

        amlindex = AutoMotionLevel(1, 0) + 1
        If amlindex = AutoMotionLevel.GetLength(1) Then
            amlindex = 1
        End If
        AutoMotionLevel(1, 0) = amlindex
        For i = 1 To AutoMotionLevel.GetLength(1) - 1
            motiontn += AutoMotionLevel(0, i)
        Next
        AutoMotionLevel(1, amlindex) = motiontn / (AutoMotionLevel.GetLength(1) - 2)
        motiontn = 0
        'here starts the analysis part
        For i = 1 To AutoMotionLevel.GetLength(1) - 1
            If AutoMotionLevel(1, i) > 0 Then
                motiontn += AutoMotionLevel(1, i)
                If AutoMotionLevel(1, i) > currentAutoMotionLevel * 1.1 Then
                    peakcount += 1
                    peaksum += AutoMotionLevel(1, i)
                End If
                amltn += 1
            End If
        Next
        If motiontn > 0 Then
            If amltn > 0 Then
                currentAutoMotionLevel = Math.Max(1, CByte(motiontn / amltn))
                If peakcount > CByte(amltn * 0.1) Then
                    amldelta = CByte(peaksum / peakcount) - currentAutoMotionLevel
                    currentAutoMotionLevel += amldelta / amltn
                End If
                If globals.debugactive Then
                    globals.logger.write("Current Auto Motion Level set to " & currentAutoMotionLevel & " with " & amltn * AutoMotionLevel.GetLength(1) - 1 & " values")

                    If peakcount > CByte(amltn * 0.1) Then
                        globals.logger.write("peaks: " & (CInt((peakcount / amltn) * 100)) / 100 & "%, avg peak value=" & peaksum / peakcount)
                    End If
                End If
            End If
        End If
    End Sub

    Private fm_im(3) As Image
    Private fm_x As Integer
    Private fm_y As Integer

    ''' <summary>
    ''' Looks where the picture changed and moves the pan/tilt head toward it. fm_im keeps the last
    ''' pictures, newest first. fm_x, fm_y is the middle of the part that changed between the newest
    ''' two, queued as "pos-x,y" the way a click on the picture is. Pictures taken on both sides of
    ''' a head move are not compared.
    ''' </summary>
    Private Sub FollowMotion()
        ' The mover's last move time seen on the previous run; a different value now means the
        ' head moved between the two pictures.
        Static lastmovingseen As Integer
        Try
            Dim current As Image = getCurrentImage()
            If current Is Nothing Or mover Is Nothing Then Exit Sub
            ' A new Bitmap is made from the current image, so the pipeline replacing picnocaption
            ' does not disturb the comparison.
            Dim newest As New Bitmap(current)
            Dim previous As Bitmap
            Dim headmoved As Boolean
            SyncLock fm_im
                For i As Integer = fm_im.Length - 1 To 1 Step -1
                    fm_im(i) = fm_im(i - 1)
                Next
                fm_im(0) = newest
                previous = fm_im(1)
                headmoved = mover.lastmoving <> lastmovingseen
                lastmovingseen = mover.lastmoving
            End SyncLock
            If previous Is Nothing OrElse headmoved OrElse previous.Size <> newest.Size Then Exit Sub

            ' The pictures as a 32 x 24 grid of brightness; a cell changed when it moved by more
            ' than 24 of 255.
            Const gw As Integer = 32
            Const gh As Integer = 24
            Dim changed As Integer = 0
            Dim sumx As Integer = 0
            Dim sumy As Integer = 0
            ' Each picture is scaled down so that one pixel is one cell; GetBrightness gives 0 to
            ' 1, which the test scales by 255.
            Using before As New Bitmap(previous, gw, gh), after As New Bitmap(newest, gw, gh)
                For gy As Integer = 0 To gh - 1
                    For gx As Integer = 0 To gw - 1
                        If Math.Abs(before.GetPixel(gx, gy).GetBrightness - after.GetPixel(gx, gy).GetBrightness) * 255 > 24 Then
                            changed += 1
                            sumx += gx
                            sumy += gy
                        End If
                    Next
                Next
            End Using
            If changed = 0 Then Exit Sub
            ' The centre is the mean changed cell, taken at the cell's middle and scaled to
            ' pixels: a mean column of 10 in a 640-wide picture gives (10 + 0.5) × 640 / 32 = 210.
            fm_x = CInt((sumx / changed + 0.5) * newest.Width / gw)
            fm_y = CInt((sumy / changed + 0.5) * newest.Height / gh)

            Dim xmove, ymove As Integer
            ptzCalculatePos(xmove, ymove, fm_x, fm_y, newest.Width, newest.Height)
            ' A move is queued only while the head reports idle, so no follow move is added while
            ' it is busy.
            If ptzStatus() = "idle" Then
                If globals.debugactive Then globals.logger.write(camName() & " follow motion to " & fm_x & "," & fm_y)
                ptzEnqueue("pos-" & Trim(Str(xmove)) & "," & Trim(Str(ymove)), 0)
            End If
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write(camName() & " FollowMotion error " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Appends one level to row 0 of AutoMotionLevel. The cursor in slot 0 advances through slots 1
    ''' to 10; when it would reach 11, calc_AutoMotionLevel summarises the full row and writing
    ''' starts again at slot 1. A static flag drops a call that arrives while another is in
    ''' progress.
    ''' </summary>
    Private Sub set_AutoMotionLevel(ByVal new_value As Byte)
        Static isProcessing As Boolean = False
        If isProcessing Then Exit Sub
        SyncLock AutoMotionLevel
            isProcessing = True
        End SyncLock
        Dim amlindex As Byte

        amlindex = AutoMotionLevel(0, 0) + 1
        If amlindex = AutoMotionLevel.GetLength(1) Then
            calc_AutoMotionLevel()
            amlindex = 1

        End If
        AutoMotionLevel(0, amlindex) = new_value
        AutoMotionLevel(0, 0) = amlindex
        isProcessing = False


    End Sub
#End Region

#End Region

#Region "get picture string"
    ''' <summary>
    ''' Returns the stored frame as bytes scaled to w x h, or an empty array when PictureMemory is
    ''' not ready within 1 s. A web read may also start a background local save when saveonwebaccess
    ''' is set and maylocalsave allows it.
    ''' </summary>
    Public Function getpicturestring(ByVal caller As String, ByVal w As Integer, ByVal h As Integer, ByVal maylocalsave As Boolean) As Byte()
        Dim picturestring() As Byte = New Byte() {}
        Dim tries As Integer = 10

        While Not Me.PictureMemory.ready And tries > 0
            tries -= 1
            If globals.debugactive Then globals.logger.write("getpicturestring Waiting for PictureMemory to get ready")
            Threading.Thread.Sleep(100)
        End While
        If Me.PictureMemory.ready Then
            SyncLock Me.PictureMemory
                picturestring = Me.PictureMemory.getbytes(w, h)
            End SyncLock
        End If
        If maylocalsave And Me.localsave.active And caller = "web" And Me.localsave.saveonwebaccess Then
            Dim localsavethread As New System.Threading.Thread(AddressOf Me.localsaverwork)
            localsavethread.Priority = Threading.ThreadPriority.BelowNormal
            localsavethread.Name = "localsaverwork 1"
            localsavethread.Start()
        End If
        ' A web access adds one frame to a SingleFrameWeb recording.
        If caller = "web" AndAlso videosaver IsNot Nothing AndAlso videosave.svrecordtype = "SingleFrameWeb" Then videosaver.dovideosave(0, 0)
        Return (picturestring)

    End Function

    ''' <summary>
    ''' Same as the other overload, but returns the bytes at the stored size and starts the local
    ''' save only when bytes came back.
    ''' </summary>
    Public Function getpicturestring(ByVal caller As String, ByVal maylocalsave As Boolean) As Byte()
        Dim picturestring() As Byte = New Byte() {}
        Dim tries As Integer = 10
        While Not Me.PictureMemory.ready And tries > 0
            tries -= 1
            If globals.debugactive Then globals.logger.write("getpicturestring 2 Waiting for PictureMemory to get ready")
            Threading.Thread.Sleep(100)
        End While
        If Me.PictureMemory.ready Then
            SyncLock Me.PictureMemory
                ReDim Preserve picturestring(0 To Me.PictureMemory.getbytes.Length - 1)
                picturestring = Me.PictureMemory.getbytes

            End SyncLock
        End If
        If maylocalsave And Me.localsave.active And caller = "web" And Me.localsave.saveonwebaccess And picturestring.Length > 0 Then
            Dim localsavethread As New System.Threading.Thread(AddressOf Me.localsaverwork)
            localsavethread.Priority = Threading.ThreadPriority.BelowNormal
            localsavethread.Name = "localsaverwork 2"
            localsavethread.Start()
        End If
        If caller = "web" AndAlso videosaver IsNot Nothing AndAlso videosave.svrecordtype = "SingleFrameWeb" Then videosaver.dovideosave(0, 0)
        Return (picturestring)

    End Function

    ''' <summary>
    ''' Runs on a below-normal thread started by getpicturestring; any error, including a localsaver
    ''' dropped in the meantime, is only logged.
    ''' </summary>
    Public Sub localsaverwork()
        Try
            Me.localsaver.doLocalSave()
        Catch ex As Exception
            If globals.debugactive Then globals.logger.write("localsaverwork error " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Zoom, cam_open and reconnect"
    ''' <summary>
    ''' Clamps the factor to cam.minzoom..cam.maxzoom. With driver zoom and an active head, the
    ''' factor goes to the head as (Zoomv - 1) × 100, so 2.0 becomes 100; otherwise the software
    ''' zoomer takes it.
    ''' </summary>
    Public Sub Zoom(ByVal Zoomv As Double)
        If Zoomv > cam.maxzoom Then Zoomv = cam.maxzoom
        If Zoomv < cam.minzoom Then Zoomv = cam.minzoom
        If cam.driverzoom And ptz.active Then
            Dim driverZoom As Integer = (Zoomv - 1) * 100
            ptzEnqueue("zoom", driverZoom)
        Else
            zoomer.zoom = Zoomv
        End If
        statechanged = True
    End Sub


#End Region

#Region "devicelist"

    ''' <summary>
    ''' Fills devicelist with every video device name plus a -1, -2 … suffix, so equal names stay
    ''' distinct: two devices both named Cam become Cam-1 and Cam-2. It then appends the PTZ-only
    ''' and web video pseudo devices. The array has one spare slot left at the end. Returns the
    ''' number of names filled, which is the device count + 2.
    ''' </summary>
    Public Function getDeviceList(ByRef devicelist() As String) As Integer
        Dim dnr As Integer = 0
        ReDim devicelist(vcx.GetVideoDeviceCount + 2)
        If globals.debugactive Then globals.logger.write("getDeviceList")
        Dim i As Integer
        For i = 0 To vcx.GetVideoDeviceCount() - 1
            Dim devstr As String = vcx.GetVideoDeviceName(i)
            Dim found As Boolean = False
            Dim count As Integer = 1
            Dim thisdevstr As String = devstr & "-" & Trim(Str(count))
            If i > 0 Then
                While found = False
                    thisdevstr = devstr & "-" & Trim(Str(count))
                    found = True
                    Dim j As Integer
                    For j = 0 To i - 1
                        If devicelist(j) = thisdevstr Then
                            j = i
                            count += 1
                            found = False
                            Exit For
                        End If
                    Next
                End While
            End If
            devicelist(i) = thisdevstr
            dnr += 1
            If globals.debugactive Then globals.logger.write("devicelist: found device " & thisdevstr)
        Next
        devicelist(dnr) = PTZOnlyDeviceName
        dnr += 1
        devicelist(dnr) = WebVideoDeviceName
        dnr += 1
        If globals.debugactive Then globals.logger.write("getDeviceList summary:")
        For i = devicelist.GetLowerBound(0) To devicelist.GetUpperBound(0)
            If globals.debugactive Then globals.logger.write(i.ToString & " " & devicelist(i))
        Next
        Return dnr
    End Function

#End Region

End Class
