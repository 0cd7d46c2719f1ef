Partial Public Class frmMain
    ' Re-entry guards of the main window's handlers.
    Private _licenseInfo As license
    Private _addFvcxForm As frmAddFvcx
    Private _trayEnabled As Boolean
    Private _logFileEnabled As Boolean
    Private _audioEnabled As Boolean

    ''' <summary>
    ''' Creates and starts the configured cameras and starts TimerManager.
    ''' </summary>
    Private Sub myinit()
    End Sub

    ''' <summary>
    ''' Enables the window and shows it, minimized, hidden or in the tray as config says; closes
    ''' the splash screen.
    ''' </summary>
    Public Sub set_visibility()
    End Sub

    ''' <summary>
    ''' Writes config.xml with the cameras, commands and proxies.
    ''' </summary>
    Public Sub write_config()
    End Sub

    ''' <summary>
    ''' Shows the settings of config in the window's controls.
    ''' </summary>
    Public Sub set_read_values()
    End Sub

    ''' <summary>
    ''' Stops the cameras, the web server and the timers.
    ''' </summary>
    Public Sub stop_application()
    End Sub

    ''' <summary>
    ''' A camera's log line goes to the server log.
    ''' </summary>
    Public Shared Sub OnLogEntry(ByVal line As String)
        UpdateServerLog = line
    End Sub

    Public Sub CheckboxChatSetChecked(ByVal enabled As Boolean)
        If CheckBoxChat.InvokeRequired Then
            CheckBoxChat.Invoke(New CheckboxChatSetCheckedCallback(AddressOf CheckboxChatSetChecked), New Object() {enabled})
        Else
            CheckBoxChat.Checked = enabled
        End If
    End Sub
End Class
