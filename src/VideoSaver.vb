''' <summary>
''' Records a camera's pictures into a video file.
''' </summary>
Public Class VideoSaver
    Private fvcxnr As Integer
    Private videosave As VideoCaptureForm.videosavestruc

    Public Sub New(ByVal camnr As Integer)
        fvcxnr = camnr
    End Sub

    Public Property videosave_property() As VideoCaptureForm.videosavestruc
        Get
            Return videosave
        End Get
        Set(ByVal value As VideoCaptureForm.videosavestruc)
            videosave = value
        End Set
    End Property

    Public Sub manage_savevideo(ByVal start As Boolean)
    End Sub

    Public Sub dovideosave(ByVal level As Integer, ByVal autolevel As Integer)
    End Sub
End Class
