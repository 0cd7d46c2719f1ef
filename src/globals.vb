' Holds the state that the forms and worker classes share: default settings, limits, device names
' and id strings, status flags, return-code constants, fixed-size arrays indexed by device,
' command or proxy slot, and references to the main form, logger and capture forms. Assigning
' config_property instead of config compares the old and new settings and starts the matching side
' effects on the main form. send_email builds an SMTP message with a plain-text view and, when
' HTML is given, an HTML view carrying an icon and an optional picture, then sends it and reports
' the result through the server log.
Imports Microsoft.VisualBasic
Imports System.Collections
Imports System.Threading
Imports System.Net
Imports Microsoft.Win32
Imports System.Net.Mail

Module globals
    Public SplashThread As Thread
    Public FormMain As frmMain
    Public Hooks As clsHooks
    Public myinitdone As Boolean = False
    Public doHookKeyboard As Boolean = False
    Public abort As Boolean = False
    Public machineid As String
    ''' <summary>
    ''' Assigning this field directly skips the visibility, autostart and server side effects that
    ''' the config_property setter runs.
    ''' </summary>
    Public config As frmMain.configstruc
    Public vcxversion As String
    Public mimetypes As Collections.Hashtable
    Public starttime As Integer
    Public hDevice As Long
    Public devicelist() As String
    Public TPdeviceslist() As String
    Public Const defaultport As String = "8080"
    Public Const defaultvclients As String = "2"
    Public Const defaulthost As String = "localhost"
	Public const defaultlisted as boolean = False
	Public const defaultwebcampage as string = "http://localhost:8080/"
	Public const defaultwebcampic as string = "http://localhost:8080/current.jpg"
	Public const defaultLogiSphereURL as string = "http://localhost:8080"
	Public const defaultwebcamtext as string = "I am a LogiSphere novice"
	Public const defaultwebcamname as string = "logisphere"
	Public const defaultframerate as string = "5"
Public Const frameratemin As Decimal = 0.00333333333333333D
Public Const frameratemax As integer = 30
	Public const defaultoutputsize as string = "320x240"
 	Public const defaultmaxzoom as Double = 2
 	Public const defaultminzoom as Double = 1
Public Const defaultdevice As String = ""
Public Const defaultuseserver As Boolean = False
Public Const defaultlazydelay As Integer = 5000
Public Const defaultpublicscreen As Boolean = False
Public Const defaultdir As String = "wwwroot"
Public Const defaultlogfile As String = "access.log"
Public Const defaultlogfileactive As Boolean = False
Public Const defaultautodoc As String = "index.html"
Public Const defaultdelay As Integer = 30
Public Const defaultmotionreplay As Integer = 50
Public Const defaultshoworigin As Boolean = True

Private Const defaultlogisphere As String = "http://server.camproject.example/cgi/"
Public Const buylogisphere As String = "http://www.camproject.example/buy"
Private Const defaultstepdelay As Integer = 200
Public Const showframe As Boolean = False
Public Const webvideo As Integer = 1
Public Const tpzonly As Integer = 1

Public Const WM_QUERYENDSESSION As Integer = &H11 'Sent when user is logging off or shutting down
Public Const WM_SHOWWINDOW As Integer = &H18  'Sent when window is made visible or invisible
Public Const MaxDevices As Integer = 10
Public Const TimerManagerinterval As Integer = 1000
Public Const timerselfcheckintervaldefault As Integer = 600
Public Const timercontinueintervaldefault As Integer = 7200000

Public Const hour As Integer = 3600
Public Const soundhit As String = "hit.wav"
Public Const soundwmvstart As String = "wmvstart.wav"
Public Const soundwmvstop As String = "wmvstop.wav"
Public Const cheight As Integer = 180
Public Const cwidth As Integer = 240
Public Const maxcommands As Integer = 10
Public Const maxproxies As Integer = 10
''' <summary>
''' VB array bounds are inclusive, so these declarations give exactly maxcommands and maxproxies
''' entries, indices 0 to 9.
''' </summary>
Public CurrentCommands(maxcommands - 1) As frmMain.CommandEntry
Public CurrentProxies(maxproxies - 1) As frmMain.ProxyEntry
''' <summary>
''' Ends with a backslash so that callers can append a file name directly.
''' </summary>
Public startpath As String = Application.StartupPath & "\"
''' <summary>
''' Upper bound MaxDevices * 2 = 20, so this array has 21 entries, indices 0 to 20.
''' </summary>
Public TPdevicesnames(MaxDevices * 2) As String
Public Const kcd1min As Integer = 1
Public Const kcd1max As Integer = 15
Public Const kcd1plus As Integer = 2
Public Const kcd1minus As Integer = 11
Public Const kcd2min As Integer = 2
Public Const kcd2max As Integer = 12
Public Const kcd2plus As Integer = 3
Public Const kcd2minus As Integer = 9

Public Const lcd1min As Integer = 2
Public Const lcd1max As Integer = 23
Public Const lcd1plus As Integer = 4
Public Const lcd1minus As Integer = 7

Public Const lcd2min As Integer = 3
Public Const lcd2max As Integer = 8
Public Const lcd2plus As Integer = 6
Public Const lcd2minus As Integer = 11

Public Const WebVideoDeviceName As String = "Web Video"
Public Const PTZOnlyDeviceName As String = "TPZOnly"

Public Const phpexe As String = "c:\php\php-cgi.exe"
Public debugactive As Boolean = False
Public webthreadswindow As Boolean = False
Public webphpsupport As Boolean = False

Public started As Boolean = False
Public haveTrackerPod As Boolean = False
'Logitech SphereMP
Public Const spherestring As String = "vid_046d&pid_08b5"
Public Const spherestring2 As String = "vid_046d&pid_08c2"
Public Const spherestring3 As String = "vid_046d&pid_08cc"
'Creative LiveMotion
Public Const livemostring As String = "vid_041e&pid_4041"

Public Const vfwkey As String = "SOFTWARE\Microsoft\VfWWDM Mapper"
Public Const spherename As String = "Logitech PTZ"
Public Const spherename2 As String = "QuickCam Orbit/Sphere MP"
Public Const LiMoname As String = "Creative Live! Motion"
Public Const TraPoName As String = "TrackerPod"

''' <summary>
''' Both intervals start at their default constants but are variables, so they can be changed at
''' runtime.
''' </summary>
Public timerselfcheckinterval As Integer = timerselfcheckintervaldefault
Public timercontinueinterval As Integer = timercontinueintervaldefault

Public Const retok As Integer = 0
Public Const retwebex As Integer = 1
Public Const retex As Integer = 10
Public Const retmsg As Integer = 20
Public Const retintmsg As Integer = 25
Public Const retnolic As Integer = 40
Public Const retstopit As Integer = 50

Public Const retnothing As Integer = 99

Public TPdevicescount As Integer = 0
Public Mainminimized As Boolean = False
Public settingschanged As Boolean = False
Public MainReconfigured As Boolean = False
Public MainWriteConfig As Boolean = False
''' <summary>
''' Declared with upper bound maxdevices, which is the same identifier as MaxDevices in VB, so
''' indices 0 to 10 are valid; the same holds for fvcx, audiodevices and each dimension of
''' audiochannels.
''' </summary>
Public configured(maxdevices) As frmMain.camentry

Public requestcount As Integer = 0
Public framesSent As Integer = 0

Public CamConfiguring As String = ""
Public ActiveRegister As String = ""
Public ActiveView As String = ""

Public logger As Log
Public chat As frmChat
Public securityform As frmSecurity
Public ServerLog As MyRichtextAutoScroll
Public MySplashScreen As frmSplashScreen
Public hHwnd As Integer
Public gotspheredevices As Boolean = False
Public serverrunning As Boolean = False
Public Active As Boolean = False
''' <summary>
''' ftpworker binds its UploadOneFrame event to the entry at its camera number when it is
''' constructed.
''' </summary>
Public fvcx(maxdevices) As VideoCaptureForm
Public dosave As Boolean = False
Public doReconnect As Boolean = False
Public app As appclass
Public noaudio As Boolean
Public audiodevices(maxdevices) As String
Public audiochannels(maxdevices, maxdevices) As String
Public maxcams As Integer = 0
Public onlinecams As Integer = 0
''' <summary>
''' The private default is reachable from outside this module only through this variable.
''' </summary>
Public logispherecgi As String = defaultlogisphere
Public stepdelay As Integer = defaultstepdelay
Public rebuildListViewDevices As Boolean = False
Public Projectinfo As String = "LogiSphere  2.0.8"
''' <summary>
''' Built once from Projectinfo when the module initialises, so later changes to Projectinfo do not
''' update it.
''' </summary>
Public projecturl As String = "http://www.camproject.example/?" & Projectinfo
Public caller_address As String = ""
Public ServerLogQueue As Queue

Public saveTranslator As Boolean = False
Public SaveWebTranslator As Boolean = False
Public SaveFormElements As Boolean = False


Public Property config_property() As frmMain.configstruc
    Get
        config_property = config
    End Get
    Set(ByVal Value As frmMain.configstruc)
        ' The previous settings are kept before the assignment, because every check below compares
        ' them with the new ones.
        Dim oldconfig As frmMain.configstruc
        oldconfig = config
        config = Value
        ' Runs after config is replaced, so set_visibility sees the new StartHidden value; a
        ' failure is only logged, and only when debugging.
        If oldconfig.StartHidden <> config.StartHidden Then
            Try
                FormMain.set_visibility()
            Catch ex As Exception
                If debugactive = True Then logger.write("config property set_visibility failed")
            End Try
        End If
        ' A change to either AutoStart or StartHidden re-registers startup, but only the AutoStart
        ' value is passed.
        If oldconfig.AutoStart <> config.AutoStart Or oldconfig.StartHidden <> config.StartHidden Then
            runonstartup(config.AutoStart)
        End If
        ' A UseServer change is handled by manage_server alone, so a Listed change made in the
        ' same assignment sends no list or unlist request.
        If oldconfig.UseServer <> config.UseServer Then
            FormMain.manage_server(config.UseServer)
        Else
            ' List or unlist is sent only when Listed changed while the server is in use; the
            ' reply from Sendlicense goes to react.
            If config.Listed <> oldconfig.Listed And config.UseServer = True Then
                If config.Listed = True Then
                    FormMain.react(licenser.Sendlicense("list"))
                Else
                    FormMain.react(licenser.Sendlicense("unlist"))
                End If
            End If
        End If
    End Set
End Property


''' <summary>
''' Returns True unless the server text cannot be split into host and port or the send throws; both
''' failures are reported through WarningServerLog.
''' </summary>
Public Function send_email(ByVal sender As String, ByVal receiver As String, ByVal server As String, ByVal MailUser As String, ByVal MailPassword As String, ByVal subject As String, ByVal body As String, ByVal bodyhtml As String, ByVal filename As String) As Boolean
    send_email = True
    Dim oMail As SmtpClient = New SmtpClient()
    Dim oMessage As System.Net.Mail.MailMessage = New MailMessage()

    Dim objCreds As New System.Net.NetworkCredential()
    ' Credentials are set only when both user and password are given; otherwise an empty
    ' NetworkCredential is assigned.
    If MailUser > "" And MailPassword > "" Then
        objCreds = New System.Net.NetworkCredential(MailUser, MailPassword)
    End If

    Dim myPort As Integer
    myPort = 0

    ' The text after the first colon is taken as the port: for "mailhost:2525", myPort becomes
    ' 2525 and the host becomes "mailhost". For "mailhost:abc" or "mailhost:", CInt throws and the
    ' function returns False without sending.
    If (server.IndexOf(":") > -1) Then
        Try
            myPort = CInt(server.Substring(server.IndexOf(":") + 1))
            server = server.Substring(0, server.IndexOf(":"))
        Catch ex As Exception
            WarningServerLog = "Sending Email to " & receiver & ": Could not convert " & server & " to Server Name and Port"
            send_email = False
            Exit Function
        End Try
    End If
    oMail.Host = server
    ' A port of 0 or below, including the case with no colon, leaves SmtpClient on its default
    ' port.
    If myPort > 0 Then
        oMail.Port = myPort
    End If
    oMail.Credentials = objCreds
    oMessage.To.Add(receiver)
    oMessage.From = New System.Net.Mail.MailAddress(sender)
    If bodyhtml > "" Then
        oMessage.IsBodyHtml = True
    End If
    oMessage.Subject = subject
    If bodyhtml > "" Then
        ' The footer's image refers to cid:icon, which matches the ContentId given to the icon
        ' resource below.
        bodyhtml = bodyhtml & "<hr>" & config.Projectinfo & "<a href=""http://www.camproject.example""><img src=""cid:icon"" border=""0""></a> by <a href=""http://www.camsoft.example"">Camsoft Labs</a> "
    End If

    Dim avHtml As AlternateView = Nothing
    If bodyhtml > "" Then
        avHtml = AlternateView.CreateAlternateViewFromString(bodyhtml, Nothing, "text/html")
    End If
    Dim avText As AlternateView = AlternateView.CreateAlternateViewFromString(body, Nothing, "text/plain")
    Dim imagelr As LinkedResource

    ' The picture is attached only to HTML mail, under ContentId aPicture, so the caller's HTML
    ' can show it through cid:aPicture; plain-text mail ignores filename.
    If filename > "" And bodyhtml > "" Then
        imagelr = New LinkedResource(filename, "image/jpeg")
        imagelr.ContentId = "aPicture"
        avHtml.LinkedResources.Add(imagelr)
    End If
    ' The icon resource is created for every message, even plain-text mail, because the Finally
    ' block disposes it on both paths.
    Dim icon As LinkedResource = New LinkedResource(startpath & "/img/icon.gif", System.Net.Mime.MediaTypeNames.Image.Gif)
    icon.ContentId = "icon"
    If bodyhtml > "" Then
        avHtml.LinkedResources.Add(icon)
    End If
    ' The plain-text view always goes first; HTML mail adds its view after it (a lone HTML view
    ' would go out without its linked resources).
    oMessage.AlternateViews.Add(avText)
    If bodyhtml > "" Then
        oMessage.AlternateViews.Add(avHtml)
    End If
    ' Only the send is guarded here; an exception raised earlier, while building the views or
    ' resources, reaches the caller instead of producing a False result.
    Try
        oMail.Send(oMessage)
        UpdateServerLog = "Sent email to " & receiver
    Catch ex As Exception
        send_email = False
        WarningServerLog = "send email error : " & ex.Message
        If debugactive = True Then logger.write("problems sending email: " & ex.Message)
    Finally
        ' The message disposes its views and their linked resources; the icon of plain-text mail
        ' is in none of them.
        oMessage.Dispose()
        icon.Dispose()
    End Try
End Function
End Module
