''' <summary>
''' A PictureBox that keeps a second picture, MyImage.
''' </summary>
Public Class MyPictureBox
    Inherits PictureBox
    Public Property MyImage() As Image
End Class
