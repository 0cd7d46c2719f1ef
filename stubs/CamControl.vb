' Stand-in for the USB pan/tilt driver CamControl (Logitech Sphere/Orbit, Creative Live! Motion and
' TrackerPod heads), a Windows-only device driver that can't be had here.
Public Class CamControl
    Public Sub New()
    End Sub

    Public Shared Function GetDevCount() As Integer
        Return 0
    End Function
    Public Shared Function GetDevPath(ByVal index As Integer, ByRef path As String) As Integer
        Return 0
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
    Public Shared Function OpenDevice(ByVal device As String) As Integer
        Return 0
    End Function
    Public Shared Function TPRelax(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPClose(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function CloseDevice(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LSBusy(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LSMove(ByVal handle As Integer, ByVal direction As String, ByVal stepsize As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LSHome(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LSZoom(ByVal handle As Integer, ByVal zoom As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMReadPan(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMReadTilt(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMReadZoom(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMMovePan(ByVal handle As Integer, ByVal pan As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMMoveTilt(ByVal handle As Integer, ByVal tilt As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMMoveZoom(ByVal handle As Integer, ByVal zoom As Integer) As Integer
        Return 0
    End Function
    Public Shared Function LMMoveHome(ByVal handle As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPSetLEDsA(ByVal handle As Integer, ByVal leds As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPSetLEDsB(ByVal handle As Integer, ByVal leds As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPReadPan(ByVal handle As Integer, ByRef value As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPReadTilt(ByVal handle As Integer, ByRef value As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPMovePan(ByVal handle As Integer, ByVal value As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPMoveTilt(ByVal handle As Integer, ByVal value As Integer) As Integer
        Return 0
    End Function
    Public Shared Function TPMoveHome(ByVal handle As Integer) As Integer
        Return 0
    End Function
End Class
