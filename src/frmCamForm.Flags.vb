Partial Public Class frmCamForm
    ' Re-entry guards of the handlers that set controls while they are being changed, overlap guards
    ' of the two timers, and the blink state of the recording label.
    Private spherebusy As Boolean
    Private cambusy As Boolean
    Private vserverbusy As Boolean
    Private previewaudiobusy As Boolean
    Private captureratebusy As Boolean
    Private videosavedirbusy As Boolean
    Private videofilenamebusy As Boolean
    Private timelimitbusy As Boolean
    Private sizelimitbusy As Boolean
    Private videosecondsbusy As Boolean
    Private videosizelimitbusy As Boolean
    Private keeprecordingbusy As Boolean
    Private videocaptionbusy As Boolean
    Private localsavebusy As Boolean
    Private saveonwebbusy As Boolean
    Private localsavetimefilebusy As Boolean
    Private ftpbusy As Boolean
    Private recordingblink As Boolean
    Private timermanagebusy As Boolean
    Private timerframebusy As Boolean
    Private savecamposbusy As Boolean

    ''' <summary>Closing checks the box being edited, as on Windows (Mono's close checks every box).</summary>
    Public Overrides Function ValidateChildren() As Boolean
        Return ValidateActiveControl(Me)
    End Function
End Class
