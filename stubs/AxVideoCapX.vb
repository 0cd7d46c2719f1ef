' Stand-in for the capture ActiveX control VideoCapX (AxVIDEOCAPXLib.AxVideoCapX, type library
' VIDEOCAPXLib), a Windows-only capture device driver that can't be had here. It is a plain control
' with the members the program calls.
Namespace VIDEOCAPXLib
End Namespace

Namespace AxVIDEOCAPXLib

    Public Class _DVideoCapXEvents_ConnectionRequestEvent
        Public fromAddress As String
        Public Sub New(ByVal fromAddress As String)
            Me.fromAddress = fromAddress
        End Sub
    End Class

    Public Class _DVideoCapXEvents_ConnectionClosedEvent
        Public fromAddress As String
        Public Sub New(ByVal fromAddress As String)
            Me.fromAddress = fromAddress
        End Sub
    End Class

    Public Delegate Sub _DVideoCapXEvents_ConnectionRequestEventHandler(ByVal sender As Object, ByVal e As _DVideoCapXEvents_ConnectionRequestEvent)
    Public Delegate Sub _DVideoCapXEvents_ConnectionClosedEventHandler(ByVal sender As Object, ByVal e As _DVideoCapXEvents_ConnectionClosedEvent)

    Partial Public Class AxVideoCapX
        Inherits Control
        Implements System.ComponentModel.ISupportInitialize

        Public Event ConnectionRequest As _DVideoCapXEvents_ConnectionRequestEventHandler
        Public Event ConnectionClosed As _DVideoCapXEvents_ConnectionClosedEventHandler
        Public Event DeviceLost As EventHandler
        Public Event CaptureStart As EventHandler
        Public Event CaptureEnd As EventHandler

        Public Property OcxState As AxHost.State
        Public Property Connected As Boolean
        Public Property Preview As Boolean
        Public Property PreviewScale As Boolean
        Public Property PreviewAudio As Boolean
        Public Property UseVideoFilter As Integer
        Public Property VideoDeviceIndex As Integer
        Public Property VideoSourceURL As String = ""
        Public Property AudioDeviceIndex As Integer = -1
        Public Property AudioInputIndex As Integer
        Public Property CaptureAudio As Boolean
        Public Property CaptureRate As Double = 5
        Public Property ColorFormat As Integer
        Public Property VideoInputIndex As Integer
        Public Property WMTVersion As Integer
        Public Property ProfileIndex As Integer
        Public Property WMAttributes As String = ""
        Public Property AudioCodecIndex As Integer
        Public Property VideoCodecIndex As Integer
        Public Property VideoCodecQuality As Integer
        Public Property VideoWidth As Integer = 320
        Public Property VideoHeight As Integer = 240
        Public ReadOnly Property Version As String
            Get
                Return "1,0,0,0"
            End Get
        End Property

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Function GrabFrame() As Image
            Return Nothing
        End Function
        Public Function DetectMotion() As Integer
            Return 0
        End Function
        Public Function GetVideoCaps() As Object
            Return Nothing
        End Function
        Public Function SetVideoFormat(ByVal width As Integer, ByVal height As Integer) As Integer
            VideoWidth = width
            VideoHeight = height
            Return 0
        End Function
        Public Function SetTunerChannel(ByVal channel As Integer) As Integer
            Return -1
        End Function
        Public Function GetVideoDeviceCount() As Integer
            Return 0
        End Function
        Public Function GetVideoDeviceName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetAudioDeviceCount() As Integer
            Return 0
        End Function
        Public Function GetAudioDeviceName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetAudioInputCount() As Integer
            Return 0
        End Function
        Public Function GetAudioInputName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetVideoInputCount() As Integer
            Return 0
        End Function
        Public Function GetVideoInputName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetAudioCodecCount() As Integer
            Return 0
        End Function
        Public Function GetAudioCodecName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetVideoCodecCount() As Integer
            Return 0
        End Function
        Public Function GetVideoCodecName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetProfileCount() As Integer
            Return 0
        End Function
        Public Function GetProfileName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function UploadFrame(ByVal host As String, ByVal user As String, ByVal password As String, ByVal dir As String, ByVal file As String, ByVal port As Integer, ByVal quality As Integer) As Boolean
            Return False
        End Function
        Public Function GetCapFileSize() As Long
            Return 0
        End Function
        Public Sub ShowVideoSourceDlg()
        End Sub
        Public Sub ShowVideoFormatDlg()
        End Sub
        Public Sub ShowVideoCodecDlg()
        End Sub
        Public Sub ShowAudioCodecDlg()
        End Sub
        Public Sub ShowTunerDlg()
        End Sub
    End Class
End Namespace
