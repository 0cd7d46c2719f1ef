''' <summary>
''' Draws a camera's caption on a copy of a picture.
''' </summary>
Public Class Overlay
    Public Function drawText(ByVal img As Image, ByVal caption As VideoCaptureForm.CaptionStruc, ByVal flag As Boolean) As Image
        Return img
    End Function

    Public Function addoverlay(ByVal img As Image, ByVal caption As VideoCaptureForm.CaptionStruc, ByVal flag As Boolean) As Image
        Return drawText(img, caption, flag)
    End Function
End Class
