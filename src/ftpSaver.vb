''' <summary>
''' Uploads a camera's pictures by FTP, every interval or on motion: the FTP twin of LocalSaver.
''' </summary>
Public Class ftpSaver
    Friend WithEvents TimerGrabFrame As New System.Timers.Timer
    Private fvcxnr As Integer
    Private ftp As VideoCaptureForm.ftpstruc

    Public Sub New(ByVal nr As Integer)
        fvcxnr = nr
    End Sub

    Public Property ftp_property() As VideoCaptureForm.ftpstruc
        Get
            Return ftp
        End Get
        Set(ByVal value As VideoCaptureForm.ftpstruc)
            ftp = value
        End Set
    End Property
End Class
