' Stand-in for the global keyboard-hook library ManagedHooks, a Windows-only system-wide hook that
' can't be had here. It sees the keyboard and mouse input of this program only, through a message
' filter, and tells when the last such input came.
Namespace ManagedHooks
    Public Class KeyboardHook
        Implements IMessageFilter

        Private installed As Boolean = False
        Private lastinput As Integer = Environment.TickCount

        Public ReadOnly Property IsHooked() As Boolean
            Get
                Return installed
            End Get
        End Property

        ''' <summary>Milliseconds since the last key or mouse input this program received.</summary>
        Public ReadOnly Property IdleMilliseconds() As Integer
            Get
                Return Environment.TickCount - lastinput
            End Get
        End Property

        Public Sub InstallHook()
            If installed Then Exit Sub
            lastinput = Environment.TickCount
            Application.AddMessageFilter(Me)
            installed = True
        End Sub

        Public Sub UninstallHook()
            If Not installed Then Exit Sub
            Application.RemoveMessageFilter(Me)
            installed = False
        End Sub

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            ' WM_KEYDOWN .. WM_KEYUP, WM_MOUSEMOVE .. WM_MBUTTONDBLCLK
            If (m.Msg >= &H100 AndAlso m.Msg <= &H109) OrElse (m.Msg >= &H200 AndAlso m.Msg <= &H209) Then
                lastinput = Environment.TickCount
            End If
            Return False
        End Function
    End Class
End Namespace
