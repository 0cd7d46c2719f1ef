' Stand-in for the USB pan/tilt driver CamControl (Logitech Sphere/Orbit, Creative Live! Motion and
' TrackerPod heads), a Windows-only device driver that can't be had here. It simulates one
' Logitech Sphere head on USB: pan and tilt -100..100, zoom 50..200, kept in memory. Each move
' keeps the head busy (LSBusy > 0) for a moment that grows with the distance. No TrackerPod is
' attached, so the TP enumeration finds nothing and TPOpen fails.
Public Class CamControl
    ' The device path the driver reports.
    Public Const HeadPath As String = "\\?\usb#vid_046d&pid_08b5#5&2b7c1a0&0&2#{a5dcbf10-6530-11d2-901f-00c04fb951ed}"
    Public Const PanMin As Integer = -100
    Public Const PanMax As Integer = 100
    Public Const TiltMin As Integer = -100
    Public Const TiltMax As Integer = 100
    Public Const ZoomMin As Integer = 50
    Public Const ZoomMax As Integer = 200

    Private Shared ReadOnly headlock As New Object
    Private Shared handle As Integer = 0
    Private Shared nexthandle As Integer = 1
    Private Shared pan As Integer = 0
    Private Shared tilt As Integer = 0
    Private Shared zoom As Integer = ZoomMin
    Private Shared busyuntil As Integer = 0

    Public Shared Function GetDevCount() As Integer
        Return 1
    End Function

    ''' <summary>Writes the path of device index over the start of the buffer path (the rest of it stays); returns its length, 0 for no device.</summary>
    Public Shared Function GetDevPath(ByVal index As Integer, ByRef path As String) As Integer
        If index <> 0 Then Return 0
        If path IsNot Nothing AndAlso path.Length > HeadPath.Length Then path = HeadPath & path.Substring(HeadPath.Length) Else path = HeadPath
        Return HeadPath.Length
    End Function

    Public Shared Function TPIndex(ByVal previous As Integer) As Integer
        Return -1
    End Function
    Public Shared Function TPGetPath(ByVal index As Integer, ByRef path As String) As Integer
        Return 0
    End Function
    Public Shared Function TPOpen(ByVal device As String) As Integer
        Return 0
    End Function

    ''' <summary>Opens the head when device names its path (padding is ignored); returns the handle or 0.</summary>
    Public Shared Function OpenDevice(ByVal device As String) As Integer
        If device Is Nothing Then Return 0
        If Not String.Equals(device.Trim, HeadPath, StringComparison.OrdinalIgnoreCase) Then Return 0
        SyncLock headlock
            If handle = 0 Then
                handle = nexthandle
                nexthandle += 1
            End If
            Return handle
        End SyncLock
    End Function

    Public Shared Function TPRelax(ByVal handle As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPClose(ByVal handle As Integer) As Integer
        Return -999
    End Function
    Public Shared Function CloseDevice(ByVal h As Integer) As Integer
        SyncLock headlock
            If h = 0 OrElse h <> handle Then Return -1
            handle = 0
            Return 0
        End SyncLock
    End Function

    Private Shared Function IsOpen(ByVal h As Integer) As Boolean
        Return h <> 0 AndAlso h = handle
    End Function

    ' Sets the new position and keeps the head busy while it travels there.
    Private Shared Function MoveTo(ByVal h As Integer, ByVal newpan As Integer, ByVal newtilt As Integer, ByVal newzoom As Integer) As Integer
        SyncLock headlock
            If Not IsOpen(h) Then Return -1
            newpan = Math.Max(PanMin, Math.Min(PanMax, newpan))
            newtilt = Math.Max(TiltMin, Math.Min(TiltMax, newtilt))
            newzoom = Math.Max(ZoomMin, Math.Min(ZoomMax, newzoom))
            Dim distance As Integer = Math.Max(Math.Abs(newpan - pan), Math.Max(Math.Abs(newtilt - tilt), Math.Abs(newzoom - zoom)))
            pan = newpan
            tilt = newtilt
            zoom = newzoom
            busyuntil = Environment.TickCount + 50 + 2 * distance
            Return 0
        End SyncLock
    End Function

    Public Shared Function LSBusy(ByVal h As Integer) As Integer
        SyncLock headlock
            If IsOpen(h) AndAlso busyuntil - Environment.TickCount > 0 Then Return 1
            Return 0
        End SyncLock
    End Function
    ''' <summary>Relative move: direction "L", "R", "U" or "D" by stepsize.</summary>
    Public Shared Function LSMove(ByVal h As Integer, ByVal direction As String, ByVal stepsize As Integer) As Integer
        Select Case UCase(direction)
            Case "L" : Return MoveTo(h, pan - stepsize, tilt, zoom)
            Case "R" : Return MoveTo(h, pan + stepsize, tilt, zoom)
            Case "U" : Return MoveTo(h, pan, tilt + stepsize, zoom)
            Case "D" : Return MoveTo(h, pan, tilt - stepsize, zoom)
        End Select
        Return -1
    End Function
    Public Shared Function LSHome(ByVal h As Integer) As Integer
        Return MoveTo(h, 0, 0, zoom)
    End Function
    Public Shared Function LSZoom(ByVal h As Integer, ByVal z As Integer) As Integer
        Return MoveTo(h, pan, tilt, z)
    End Function
    Public Shared Function LMReadPan(ByVal h As Integer) As Integer
        Return If(IsOpen(h), pan, 0)
    End Function
    Public Shared Function LMReadTilt(ByVal h As Integer) As Integer
        Return If(IsOpen(h), tilt, 0)
    End Function
    Public Shared Function LMReadZoom(ByVal h As Integer) As Integer
        Return If(IsOpen(h), zoom, 0)
    End Function
    Public Shared Function LMMovePan(ByVal h As Integer, ByVal p As Integer) As Integer
        Return MoveTo(h, p, tilt, zoom)
    End Function
    Public Shared Function LMMoveTilt(ByVal h As Integer, ByVal t As Integer) As Integer
        Return MoveTo(h, pan, t, zoom)
    End Function
    Public Shared Function LMMoveZoom(ByVal h As Integer, ByVal z As Integer) As Integer
        Return MoveTo(h, pan, tilt, z)
    End Function
    Public Shared Function LMMoveHome(ByVal h As Integer) As Integer
        Return MoveTo(h, 0, 0, zoom)
    End Function

    ' TrackerPod calls: no TrackerPod is attached, so no TP handle is ever open.
    Public Shared Function TPSetLEDsA(ByVal handle As Integer, ByVal leds As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPSetLEDsB(ByVal handle As Integer, ByVal leds As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPReadPan(ByVal handle As Integer, ByRef value As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPReadTilt(ByVal handle As Integer, ByRef value As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPMovePan(ByVal handle As Integer, ByVal value As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPMoveTilt(ByVal handle As Integer, ByVal value As Integer) As Integer
        Return -999
    End Function
    Public Shared Function TPMoveHome(ByVal handle As Integer) As Integer
        Return -999
    End Function
End Class
