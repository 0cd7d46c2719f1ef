' Builds and starts the main form. The constructor creates the shared objects, runs designer setup
' and myinit with the form disabled, then waits in turn for each configured camera that is active
' but not yet running, marking any that never start as inactive. It then shows the setup tab when
' no configuration file exists, shows the chat window if one was created, records the start tick
' count and removes the startup marker file. Closing calls stop_application only when abort is
' set, while disposal also stops the server and releases the tray icon and components.
Imports System.XML
Imports System.Web.Mail
Imports System.Threading
Imports System.Management
Imports System.Net
Imports System.IO

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form



#Region " Start Service on startup "
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        ' abort decides whether closing also runs the shutdown work, and Dispose sets it after its
        ' own stop_application call.
        If abort Then
            'System restart or shutdown imminent
            stop_application()
            If debugactive Then logger.write("Ending application because of session shutdown")
        End If
        'closing is never cancelled
        e.Cancel = False

    End Sub
#End Region

#Region " Windows Form Designer generated code "

    Public scriptwarning As String = "Using external commands can be dangerous. " & vbNewLine & _
                     "Avoid scripts which allow too much to be executed - even format C:" + vbNewLine + vbNewLine + _
                     "LogiSphere does not accept " + vbNewLine + "> and && " + vbNewLine + _
                     "in command URLs to prevent " + vbNewLine + "overwriting of existing files with redirection and " + vbNewLine + _
                     "execution of multiple commands."

    Public listedpopup As String = "You would like to have your webcam listed on" + vbNewLine + _
    "http://www.webcam-directory.example/en/cameras/" + vbNewLine + vbNewLine + _
    "if you start the webserver, listing-server.example will" + vbNewLine + _
    "- connect back to you" + vbNewLine + _
    "- inform you about connection problems (if any)" + vbNewLine + _
    "- access your URLs to make sure they work" + vbNewLine

    ''' <summary>
    ''' Both fields are set during field initialization, before the constructor body runs. The IP
    ''' address is the first entry DNS returns for the host, which may be IPv6 or loopback, and an
    ''' empty address list would throw during construction.
    ''' </summary>
    Public addrtemp As IPHostEntry = Dns.GetHostEntry(Dns.GetHostName())
    Public strIPAddress As String = addrtemp.AddressList.GetValue(0).ToString()
    Public initdone As Boolean = False


    ''' <summary>
    ''' 1234567809 / 10 gives 123456780.9 as a Decimal, and ToString writes it using the current
    ''' culture's decimal separator.
    ''' </summary>
    Public NumString As String = (1234567809D / 10).ToString

    Public liclimit As Integer = 21600
    Public demolimit As Integer = 1800
    Public stepsize As Integer = 5

    ''' <summary>
    ''' This is read during field initialization, so fvcx must already be filled before frmMain is
    ''' created.
    ''' </summary>
    Public fvcxavailable As Integer = fvcx.Length 'number of possible cameras
    Public fvcxused As Integer = 0 ' counts running cameras
    Public currentcamnr As Integer = -1
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 11 slots, indexed 0 to 10.
    ''' </summary>
    Dim videoform(10) As frmCamForm

    Sub New()

        MyBase.New()

        app = New appclass
        mimetypes = New Hashtable

        Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

        ' Str puts a leading space before positive numbers, so Str(0.1) is " .1" and the character
        ' at index 1 is the separator.
        dot = Str(0.1).Substring(1, 1)
        If debugactive Then logger.write("InitializeComponent()")

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ServerLog = New MyRichtextAutoScroll(GroupBoxServerMsg, GroupBoxServerMsg.Size, BorderStyle.None, True, RichTextBoxScrollBars.Vertical, DockStyle.Fill, True, 200)

        If debugactive Then logger.write("start myinit")


        AddHandler ListedUpdate, AddressOf OnListedUpdate
        AddHandler StopApplication, AddressOf stop_application


        ' The form stays disabled through myinit and the camera wait below, and DoEvents in that
        ' wait still lets queued messages run.
        Me.Enabled = False

        Call myinit()
        myinitdone = True
        'wait until all active cams are ready before form is visible
        For v As Integer = configured.GetLowerBound(0) To configured.GetUpperBound(0)
            Try
                If configured(v).device > "" Then
                    ' Only cameras marked active but not yet running are waited on, and blank
                    ' device entries are skipped.
                    If (fvcx(configured(v).fvcxnr).cam_property.active And Not fvcx(configured(v).fvcxnr).cam_property.camrunning) Then
                        Dim max As Integer = 300
                        Dim count As Integer = 0
                        CurrentCamConfiguring = fvcx(configured(v).fvcxnr).camName

                        If debugactive Then logger.write("Waiting for " & fvcx(configured(v).fvcxnr).camName & " to get ready")
                        Activity = "Waiting..."
                        ' Waits at most 301 rounds of 100 ms, about 30 seconds per camera.
                        While count <= max And Not fvcx(configured(v).fvcxnr).cam_property.camrunning
                            count = count + 1
                            ' Pumping messages between sleeps keeps the window processing events
                            ' while the constructor blocks.
                            Application.DoEvents()
                            Thread.Sleep(100)
                        End While
                        If fvcx(configured(v).fvcxnr).cam_property.camrunning Then

                            If debugactive Then logger.write(fvcx(configured(v).fvcxnr).camName & " ok")
                            Activity = "ok"
                        Else
                            Activity = "failed to start"
                            If debugactive Then logger.write(fvcx(configured(v).fvcxnr).camName & " failed to start")
                            ' cam_property is copied to a local, changed and assigned back. If
                            ' camstruc is a structure, setting active directly on the property
                            ' would change only a temporary copy.
                            Dim cpStruc As VideoCaptureForm.camstruc
                            cpStruc = fvcx(configured(v).fvcxnr).cam_property
                            cpStruc.active = False
                            fvcx(configured(v).fvcxnr).cam_property = cpStruc

                        End If
                    End If
                End If
            Catch ex As Exception
                ' An error on one camera is logged and the loop moves on to the next entry.
                If debugactive Then logger.write("Readycheck error on v " & v.ToString & " " & ex.Message)
            End Try
        Next
        CurrentCamConfiguring = ""
        ' A missing config.xml is treated as a first run.
        If Not File.Exists(configdir() & "\config.xml") Then
            'new configuration - show setup tab
            TabControl.SelectedIndex = 1
        End If

        If Not chat Is Nothing Then
            chat.Show()
            chat.BringToFront()
            chat.shift()
            config.ChatEnabled = True
        End If

        initdone = True
        CheckBoxServer.Checked = config.UseServer

        Me.Cursor = System.Windows.Forms.Cursors.Default
        ' TickCount is milliseconds since system start, and it wraps to negative after about 24.9
        ' days.
        starttime = Environment.TickCount

        started = True
        settingschanged = False
        Activity = "Startup completed"

        ' The marker file is deleted only once startup has finished all the steps above.
        If File.Exists(configdir() & "\startup.txt") Then File.Delete(configdir() & "\startup.txt")
        set_visibility()



    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As [Boolean])

        Try

            If disposing Then
                Try
                    ' The application is stopped before abort is set and before the server and
                    ' tray icon are released. The inner catch swallows errors so that
                    ' MyBase.Dispose still runs.
                    stop_application()
                    abort = True
                    Application.DoEvents()
                    manage_server(False)
                    Application.DoEvents()
                    NotifyIcon1.Dispose()
                    Application.DoEvents()
                    If Not (components Is Nothing) Then
                        components.Dispose()
                        Application.DoEvents()
                    End If
                Catch ex As Exception

                End Try

                MyBase.Dispose(disposing)
            End If
        Catch ex As Exception
            ' Errors from the base disposal are only logged when debugging is active, and are
            ' never rethrown.
            If debugactive Then logger.write("error on ending prog " & ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

#End Region

End Class
