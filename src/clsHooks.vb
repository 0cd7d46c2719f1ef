Imports ManagedHooks

''' <summary>
''' The keyboard hook: tells how long the user has been idle.
''' </summary>
Public Class clsHooks
    Private keyboardHook As New KeyboardHook

    Public ReadOnly Property ishooked() As Boolean
        Get
            Return keyboardHook.IsHooked
        End Get
    End Property

    ''' <summary>Seconds since the last input, 0 while not hooked.</summary>
    Public Function idleseconds() As Integer
        If Not keyboardHook.IsHooked Then Return 0
        Return keyboardHook.IdleMilliseconds \ 1000
    End Function

    Public Sub doHookKeyboard(ByVal hook As Boolean)
        If hook Then
            keyboardHook.InstallHook()
        Else
            keyboardHook.UninstallHook()
        End If
    End Sub

    Public Sub dispose()
        keyboardHook.UninstallHook()
    End Sub
End Class
