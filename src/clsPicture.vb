Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The latest served frame of one camera, safe to use from several threads.
''' </summary>
Public Class clsPicture
    Private ReadOnly lockobj As New Object
    Private camnr As Integer
    Private image As Image
    Private quality As Integer = 80
    Private bytes() As Byte
    Private mytick As Integer
    Private updating As Boolean = False

    Public Sub New(ByVal camnr As Integer)
        Me.camnr = camnr
    End Sub

    Public Sub setCamNr(ByVal camnr As Integer)
        Me.camnr = camnr
    End Sub

    ''' <summary>True while nobody is changing the picture.</summary>
    Public ReadOnly Property ready() As Boolean
        Get
            Return Not updating
        End Get
    End Property

    ''' <summary>
    ''' True once the picture was fetched since it was set (True before the first picture, so the
    ''' first one is made at once).
    ''' </summary>
    Public Property read() As Boolean = True

    ''' <summary>When the picture was set (Environment.TickCount).</summary>
    Public ReadOnly Property tick() As Integer
        Get
            Return mytick
        End Get
    End Property

    ''' <summary>Keeps a copy of img; quality (0-100) is the JPEG quality getbytes uses.</summary>
    Public Sub setimage(ByVal img As Image, ByVal quality As Integer)
        If img Is Nothing Then Exit Sub
        Dim copy As Image = New Bitmap(img)
        SyncLock lockobj
            updating = True
            If image IsNot Nothing Then image.Dispose()
            image = copy
            If quality > 0 AndAlso quality <= 100 Then Me.quality = quality
            bytes = Nothing
            mytick = Environment.TickCount
            read = False
            updating = False
        End SyncLock
    End Sub

    ''' <summary>A copy of the picture the caller owns; Nothing before the first picture.</summary>
    Public Function getimage() As Image
        SyncLock lockobj
            If image Is Nothing Then Return Nothing
            read = True
            Return New Bitmap(image)
        End SyncLock
    End Function

    ''' <summary>The picture as JPEG; an empty array before the first picture.</summary>
    Public Function getbytes() As Byte()
        SyncLock lockobj
            If image Is Nothing Then Return New Byte() {}
            If bytes Is Nothing Then bytes = jpeg(image, quality)
            read = True
            Return bytes
        End SyncLock
    End Function

    ''' <summary>The picture as JPEG scaled to w x h; 0 for either keeps the picture's own size.</summary>
    Public Function getbytes(ByVal w As Integer, ByVal h As Integer) As Byte()
        SyncLock lockobj
            If image Is Nothing OrElse w <= 0 OrElse h <= 0 OrElse (w = image.Width AndAlso h = image.Height) Then Return getbytes()
            read = True
            Using scaled As New Bitmap(w, h, PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(scaled)
                    g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                    g.DrawImage(image, 0, 0, w, h)
                End Using
                Return jpeg(scaled, quality)
            End Using
        End SyncLock
    End Function

    Private Shared Function jpeg(ByVal img As Image, ByVal quality As Integer) As Byte()
        Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
        Using parameters As New EncoderParameters(1), ms As New MemoryStream
            parameters.Param(0) = New EncoderParameter(Encoder.Quality, CLng(quality))
            img.Save(ms, codec, parameters)
            Return ms.ToArray
        End Using
    End Function
End Class
