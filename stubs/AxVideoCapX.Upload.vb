' Stand-in for the capture ActiveX control VideoCapX (AxVIDEOCAPXLib.AxVideoCapX): its frame upload
' by FTP and its capture to file. UploadFrame sends the current frame (GrabFrame) as JPEG by FTP;
' StartCapture/StopCapture record GrabFrame frames at CaptureRate into CaptureFileName as a
' Motion-JPEG AVI file, and GetCapFileSize tells the size written so far.
Imports System.IO
Imports System.Linq
Imports System.Drawing.Imaging
Imports System.Text

Namespace AxVIDEOCAPXLib

    Partial Public Class AxVideoCapX
        Public Property CaptureFileName As String = ""
        Private capturefile As MjpegAviFile
        Private capturetimer As System.Threading.Timer

        ''' <summary>Uploads the current frame as dir/file; False on any failure.</summary>
        Public Function UploadFrame(ByVal host As String, ByVal user As String, ByVal password As String, ByVal dir As String, ByVal file As String, ByVal port As Integer, ByVal quality As Integer) As Boolean
            Try
                Dim size As Size
                Dim jpeg() As Byte = FrameJpeg(quality, size)
                If jpeg Is Nothing Then Return False
                Dim target As String = "ftp://" & host & ":" & port & "/" & If(dir > "", dir.Trim("/"c) & "/", "") & file
                Dim request As System.Net.FtpWebRequest = CType(System.Net.WebRequest.Create(target), System.Net.FtpWebRequest)
                request.Method = System.Net.WebRequestMethods.Ftp.UploadFile
                request.Credentials = New System.Net.NetworkCredential(user, password)
                request.UseBinary = True
                request.UsePassive = True
                request.KeepAlive = False
                Using s As Stream = request.GetRequestStream()
                    s.Write(jpeg, 0, jpeg.Length)
                End Using
                Using response As System.Net.FtpWebResponse = CType(request.GetResponse(), System.Net.FtpWebResponse)
                    Return response.StatusCode = System.Net.FtpStatusCode.ClosingData OrElse response.StatusCode = System.Net.FtpStatusCode.FileActionOK
                End Using
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Bytes written so far to the capture file (0 when none is open).</summary>
        Public Function GetCapFileSize() As Long
            Dim f As MjpegAviFile = capturefile
            If f Is Nothing Then Return 0
            Return f.Length
        End Function

        ''' <summary>Starts recording into CaptureFileName; False when the file can't be made.</summary>
        Public Function StartCapture() As Boolean
            StopCapture()
            Try
                capturefile = New MjpegAviFile(CaptureFileName, CaptureRate)
            Catch
                Return False
            End Try
            Dim period As Integer = CInt(1000 / If(CaptureRate > 0, CaptureRate, 5))
            capturetimer = New System.Threading.Timer(AddressOf CaptureTick, Nothing, 0, period)
            RaiseEvent CaptureStart(Me, EventArgs.Empty)
            Return True
        End Function

        Public Sub StopCapture()
            Dim f As MjpegAviFile = capturefile
            If f Is Nothing Then Exit Sub
            capturetimer.Dispose()
            SyncLock f
                capturefile = Nothing
                f.Close()
            End SyncLock
            RaiseEvent CaptureEnd(Me, EventArgs.Empty)
        End Sub

        Private Sub CaptureTick(ByVal state As Object)
            Dim f As MjpegAviFile = capturefile
            If f Is Nothing Then Exit Sub
            Try
                Dim size As Size
                Dim jpeg() As Byte = FrameJpeg(VideoCodecQuality, size)
                If jpeg Is Nothing Then Exit Sub
                SyncLock f
                    If capturefile Is f Then f.AddFrame(jpeg, size.Width, size.Height)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>The current frame as JPEG, its size in size; Nothing without a frame.</summary>
        Private Function FrameJpeg(ByVal quality As Integer, ByRef size As Size) As Byte()
            Dim frame As Image = GrabFrame()
            If frame Is Nothing Then Return Nothing
            Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().First(Function(c) c.MimeType = "image/jpeg")
            Dim parameters As New EncoderParameters(1)
            parameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, CLng(If(quality > 0 And quality <= 100, quality, 80)))
            Using ms As New MemoryStream
                frame.Save(ms, codec, parameters)
                size = frame.Size
                frame.Dispose()
                Return ms.ToArray
            End Using
        End Function
    End Class

    ''' <summary>A Motion-JPEG AVI file (RIFF AVI, one video stream, idx1 index).</summary>
    Friend Class MjpegAviFile
        Private ReadOnly w As BinaryWriter
        Private ReadOnly index As New List(Of Integer())
        Private ReadOnly fps As Integer

        Public Sub New(ByVal path As String, ByVal rate As Double)
            fps = Math.Max(1, CInt(rate))
            w = New BinaryWriter(New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read))
            w.Write(New Byte(223) {})
        End Sub

        Public ReadOnly Property Length As Long
            Get
                Return w.BaseStream.Length
            End Get
        End Property

        Public Sub AddFrame(ByVal jpeg() As Byte, ByVal width As Integer, ByVal height As Integer)
            If index.Count = 0 Then WriteHeader(width, height)
            index.Add(New Integer() {CInt(w.BaseStream.Position) - 220, jpeg.Length})
            w.Write(Encoding.ASCII.GetBytes("00dc"))
            w.Write(jpeg.Length)
            w.Write(jpeg)
            If jpeg.Length Mod 2 = 1 Then w.Write(CByte(0))
        End Sub

        Public Sub Close()
            If index.Count = 0 Then WriteHeader(0, 0)
            Dim moviend As Integer = CInt(w.BaseStream.Position)
            w.Write(Encoding.ASCII.GetBytes("idx1"))
            w.Write(index.Count * 16)
            For Each entry As Integer() In index
                w.Write(Encoding.ASCII.GetBytes("00dc"))
                w.Write(&H10)
                w.Write(entry(0))
                w.Write(entry(1))
            Next
            Dim total As Integer = CInt(w.BaseStream.Position)
            Patch(4, total - 8)
            Patch(48, index.Count)
            Patch(140, index.Count)
            Patch(216, moviend - 220)
            w.Close()
        End Sub

        Private Sub Patch(ByVal pos As Integer, ByVal value As Integer)
            w.Seek(pos, SeekOrigin.Begin)
            w.Write(value)
            w.Seek(0, SeekOrigin.End)
        End Sub

        Private Sub WriteHeader(ByVal width As Integer, ByVal height As Integer)
            w.Seek(0, SeekOrigin.Begin)
            Dim fourcc = Sub(s As String) w.Write(Encoding.ASCII.GetBytes(s))
            fourcc("RIFF") : w.Write(0) : fourcc("AVI ")
            fourcc("LIST") : w.Write(192) : fourcc("hdrl")
            fourcc("avih") : w.Write(56)
            For Each v As Integer In New Integer() {1000000 \ fps, 0, 0, &H10, 0, 0, 1, 0, width, height, 0, 0, 0, 0}
                w.Write(v)
            Next
            fourcc("LIST") : w.Write(116) : fourcc("strl")
            fourcc("strh") : w.Write(56) : fourcc("vids") : fourcc("MJPG")
            For Each v As Integer In New Integer() {0, 0, 0, 1, fps, 0, 0, 0, -1, 0}
                w.Write(v)
            Next
            w.Write(0S) : w.Write(0S) : w.Write(CShort(width)) : w.Write(CShort(height))
            fourcc("strf") : w.Write(40)
            w.Write(40) : w.Write(width) : w.Write(height) : w.Write(CShort(1)) : w.Write(CShort(24))
            fourcc("MJPG") : w.Write(width * height * 3) : w.Write(0) : w.Write(0) : w.Write(0) : w.Write(0)
            fourcc("LIST") : w.Write(0) : fourcc("movi")
        End Sub
    End Class
End Namespace
