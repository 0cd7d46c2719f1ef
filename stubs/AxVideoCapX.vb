' Stand-in for the capture ActiveX control VideoCapX (AxVIDEOCAPXLib.AxVideoCapX, type library
' VIDEOCAPXLib), a Windows-only capture device driver that can't be had here. It is a plain control
' with the members the program calls. It reports two generated devices whose frames are a moving
' test picture with the time on it, and fetches the JPEG at VideoSourceURL for URL cameras
' (VideoDeviceIndex -2); DetectMotion measures the change from the previous call.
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
        ''' <summary>
        ''' Opens or closes the selected source: device 0 .. GetVideoDeviceCount - 1 (a generated
        ''' picture) or, with VideoDeviceIndex -2, the JPEG at VideoSourceURL. Opening a source that
        ''' does not exist or does not answer throws (vcxConnected then reports False).
        ''' </summary>
        Public Property Connected As Boolean
            Get
                Return isconnected
            End Get
            Set(ByVal value As Boolean)
                Dim raise As EventHandler = Nothing
                SyncLock framelock
                    If value = isconnected Then Return
                    If value Then
                        If VideoDeviceIndex = -2 Then
                            If Not (VideoSourceURL Like "http*://*") Then Throw New InvalidOperationException("No video source URL")
                            SetFrame(FetchUrl(VideoSourceURL))
                        ElseIf VideoDeviceIndex >= 0 AndAlso VideoDeviceIndex < GetVideoDeviceCount() Then
                            SetFrame(Nothing)
                        Else
                            Throw New InvalidOperationException("No video device " & VideoDeviceIndex)
                        End If
                        frametime = Environment.TickCount
                        framekey = -1
                        motionreference = Nothing
                        urlfailures = 0
                        isconnected = True
                        raise = CaptureStartEvent
                    Else
                        isconnected = False
                        SetFrame(Nothing)
                        motionreference = Nothing
                        raise = CaptureEndEvent
                    End If
                End SyncLock
                If raise IsNot Nothing Then raise(Me, EventArgs.Empty)
                If IsHandleCreated Then BeginInvoke(New MethodInvoker(AddressOf Invalidate))
            End Set
        End Property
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

        ' The picture source. framelock guards every field below; frames handed out are copies.
        Private ReadOnly framelock As New Object
        Private isconnected As Boolean
        Private frame As Bitmap
        Private frametime As Integer
        Private framekey As Long = -1
        Private motionreference As Byte()
        Private urlfailures As Integer
        Private WithEvents previewtimer As New Timer

        ' The generated devices; both offer the same formats. The second is named as a camera with a
        ' pan/tilt head (a Logitech Orbit), so that its settings window offers the head.
        Private Shared ReadOnly devicenames As String() = {"Generated Camera", "Logitech Orbit (generated)"}
        Private Shared ReadOnly devicesizes As Size() = {New Size(160, 120), New Size(320, 240), New Size(640, 480), New Size(1280, 960)}
        Private Const devicerate As Integer = 30
        ' Colour code 0 is the control's number for RGB24.
        Private Const devicecolour As Integer = 0
        Private Const motiongridwidth As Integer = 32
        Private Const motiongridheight As Integer = 24
        ' A grid cell counts as changed when its brightness moved more than this (of 255).
        Private Const motionthreshold As Integer = 24

        ''' <summary>The current frame (a copy the caller owns); Nothing while not connected.</summary>
        Public Function GrabFrame() As Image
            Dim lost As Boolean
            Dim result As Image = Nothing
            SyncLock framelock
                lost = Not RefreshFrame()
                If frame IsNot Nothing Then result = New Bitmap(frame)
            End SyncLock
            If lost Then RaiseDeviceLost()
            Return result
        End Function

        ''' <summary>
        ''' The share (0-100) of the picture that changed since the previous call; 0 on the first
        ''' call after connecting.
        ''' </summary>
        Public Function DetectMotion() As Integer
            Dim lost As Boolean
            Dim level As Integer = 0
            SyncLock framelock
                lost = Not RefreshFrame()
                If frame IsNot Nothing Then
                    Dim current As Byte() = Brightness(frame)
                    If motionreference IsNot Nothing Then
                        Dim changed As Integer = 0
                        For i As Integer = 0 To current.Length - 1
                            If Math.Abs(CInt(current(i)) - CInt(motionreference(i))) > motionthreshold Then changed += 1
                        Next
                        level = CInt(Math.Round(100.0 * changed / current.Length))
                    End If
                    motionreference = current
                End If
            End SyncLock
            If lost Then RaiseDeviceLost()
            Return level
        End Function

        ''' <summary>The formats of the selected device, one row each: width, height, rate, colour code.</summary>
        Public Function GetVideoCaps() As Object
            If VideoDeviceIndex < 0 OrElse VideoDeviceIndex >= GetVideoDeviceCount() Then Return Nothing
            Dim caps(devicesizes.Length - 1, 3) As Integer
            For i As Integer = 0 To devicesizes.Length - 1
                caps(i, 0) = devicesizes(i).Width
                caps(i, 1) = devicesizes(i).Height
                caps(i, 2) = devicerate
                caps(i, 3) = devicecolour
            Next
            Return caps
        End Function

        ''' <summary>
        ''' 0 when the size was taken: a device takes the sizes GetVideoCaps lists, a URL source any
        ''' size (its pictures are scaled to it).
        ''' </summary>
        Public Function SetVideoFormat(ByVal width As Integer, ByVal height As Integer) As Integer
            If width <= 0 OrElse height <= 0 Then Return -1
            If VideoDeviceIndex <> -2 AndAlso Array.IndexOf(devicesizes, New Size(width, height)) < 0 Then Return -1
            SyncLock framelock
                VideoWidth = width
                VideoHeight = height
                framekey = -1
                If frame IsNot Nothing AndAlso VideoDeviceIndex = -2 Then SetFrame(Scaled(frame, width, height))
                motionreference = Nothing
            End SyncLock
            Return 0
        End Function
        Public Function SetTunerChannel(ByVal channel As Integer) As Integer
            Return -1
        End Function
        Public Function GetVideoDeviceCount() As Integer
            Return devicenames.Length
        End Function
        Public Function GetVideoDeviceName(ByVal index As Integer) As String
            If index < 0 OrElse index >= devicenames.Length Then Return ""
            Return devicenames(index)
        End Function
        ' One audio device (silent) with one input, so audio settings can be made.
        Public Function GetAudioDeviceCount() As Integer
            Return 1
        End Function
        Public Function GetAudioDeviceName(ByVal index As Integer) As String
            Return If(index = 0, "Generated Audio", "")
        End Function
        Public Function GetAudioInputCount() As Integer
            Return If(AudioDeviceIndex = 0, 1, 0)
        End Function
        Public Function GetAudioInputName(ByVal index As Integer) As String
            Return If(index = 0 AndAlso AudioDeviceIndex = 0, "Line In", "")
        End Function
        ' The generated devices have no crossbar inputs.
        Public Function GetVideoInputCount() As Integer
            Return 0
        End Function
        Public Function GetVideoInputName(ByVal index As Integer) As String
            Return ""
        End Function
        Public Function GetAudioCodecCount() As Integer
            Return 1
        End Function
        Public Function GetAudioCodecName(ByVal index As Integer) As String
            Return If(index = 0, "PCM", "")
        End Function
        Public Function GetVideoCodecCount() As Integer
            Return 1
        End Function
        Public Function GetVideoCodecName(ByVal index As Integer) As String
            Return If(index = 0, "Motion JPEG", "")
        End Function
        Public Function GetProfileCount() As Integer
            Return profilenames.Length
        End Function
        Public Function GetProfileName(ByVal index As Integer) As String
            Return If(index >= 0 AndAlso index < profilenames.Length, "Windows Media Video " & WMTVersion & " " & profilenames(index), "")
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

        Private Shared ReadOnly profilenames As String() = {"for Local Area Network (768 Kbps)", "for Broadband (256 Kbps)", "for Dial-up Modems (56 Kbps)"}

        ''' <summary>
        ''' Makes frame the current picture of the source (called under framelock): a generated one
        ''' per frame interval (1 / CaptureRate), or the URL's JPEG fetched anew once the last is
        ''' that old. False when a URL source stopped answering (three failures in a row): it then
        ''' has no picture until it answers again.
        ''' </summary>
        Private Function RefreshFrame() As Boolean
            If Not isconnected Then Return True
            Dim interval As Double = 1000.0 / Math.Max(0.01, Math.Min(CaptureRate, devicerate))
            If VideoDeviceIndex = -2 Then
                If frame IsNot Nothing AndAlso Environment.TickCount - frametime < interval Then Return True
                Try
                    SetFrame(FetchUrl(VideoSourceURL))
                    frametime = Environment.TickCount
                    urlfailures = 0
                Catch ex As Exception
                    urlfailures += 1
                    If urlfailures = 3 Then
                        SetFrame(Nothing)
                        Return False
                    End If
                End Try
                Return True
            End If
            ' The frame number since midnight; the picture is the same within one frame interval.
            Dim key As Long = CLng(Math.Floor(Now.TimeOfDay.TotalMilliseconds / interval))
            If key <> framekey OrElse frame Is Nothing Then
                SetFrame(MakeFrame(VideoDeviceIndex, VideoWidth, VideoHeight, Today.AddMilliseconds(key * interval)))
                framekey = key
                frametime = Environment.TickCount
            End If
            Return True
        End Function

        ''' <summary>Replaces the current frame (under framelock); only copies of it leave the control.</summary>
        Private Sub SetFrame(ByVal newframe As Bitmap)
            If frame IsNot Nothing Then frame.Dispose()
            frame = newframe
        End Sub

        ''' <summary>DeviceLost comes through the control's window when it has one, as the control's events do.</summary>
        Private Sub RaiseDeviceLost()
            If IsHandleCreated Then
                BeginInvoke(New MethodInvoker(Sub() RaiseEvent DeviceLost(Me, EventArgs.Empty)))
            Else
                RaiseEvent DeviceLost(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>A test picture: the device's colours, a ball that moves with the time, and the time.</summary>
        Private Shared Function MakeFrame(ByVal device As Integer, ByVal w As Integer, ByVal h As Integer, ByVal time As Date) As Bitmap
            Dim bm As New Bitmap(w, h)
            Dim hue As Color = If(device Mod 2 = 0, Color.SteelBlue, Color.SeaGreen)
            Dim t As Double = time.TimeOfDay.TotalSeconds
            Using g As Graphics = Graphics.FromImage(bm)
                Using back As New Drawing2D.LinearGradientBrush(New Rectangle(0, 0, w, h), Color.Black, hue, Drawing2D.LinearGradientMode.Vertical)
                    g.FillRectangle(back, 0, 0, w, h)
                End Using
                Using linepen As New Pen(Color.FromArgb(90, Color.White))
                    For x As Integer = 0 To w Step Math.Max(8, w \ 8)
                        g.DrawLine(linepen, x, 0, x, h)
                    Next
                End Using
                Dim r As Integer = Math.Max(4, h \ 5)
                Dim cx As Integer = CInt(w / 2 + (w / 2 - r) * Math.Sin(t * 0.9))
                Dim cy As Integer = CInt(h / 2 + (h / 2 - r) * Math.Sin(t * 1.3 + device))
                g.FillEllipse(Brushes.Orange, cx - r, cy - r, 2 * r, 2 * r)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                Using f As New Font(FontFamily.GenericSansSerif, Math.Max(6, h \ 16), FontStyle.Bold, GraphicsUnit.Pixel)
                    g.DrawString(devicenames(device) & " " & (device + 1) & "  " & time.ToString("HH:mm:ss.f"), f, Brushes.White, 4, 4)
                End Using
            End Using
            Return bm
        End Function

        ''' <summary>The JPEG at url (user and password in the URL are sent as basic authentication), scaled to the video size.</summary>
        Private Function FetchUrl(ByVal url As String) As Bitmap
            Dim uri As New Uri(url)
            ' A plain HTTP/1.0 request on its own connection: the server closes it after the picture.
            Using client As New Net.Sockets.TcpClient(uri.Host, uri.Port)
                client.ReceiveTimeout = 5000
                client.SendTimeout = 5000
                Dim request As String = "GET " & uri.PathAndQuery & " HTTP/1.0" & vbCrLf & "Host: " & uri.Authority & vbCrLf
                If uri.UserInfo > "" Then
                    request &= "Authorization: Basic " & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(Uri.UnescapeDataString(uri.UserInfo))) & vbCrLf
                End If
                Dim bytes As Byte() = System.Text.Encoding.ASCII.GetBytes(request & vbCrLf)
                client.GetStream().Write(bytes, 0, bytes.Length)
                Using copy As New IO.MemoryStream
                    client.GetStream().CopyTo(copy)
                    Dim answer As Byte() = copy.ToArray
                    Dim head As String = System.Text.Encoding.ASCII.GetString(answer)
                    Dim headend As Integer = head.IndexOf(vbCrLf & vbCrLf)
                    If headend < 0 OrElse head.Split(" "c)(1) <> "200" Then Throw New Net.WebException("No picture at " & url)
                    Using body As New IO.MemoryStream(answer, headend + 4, answer.Length - headend - 4), picture As Image = Image.FromStream(body)
                        Return Scaled(picture, VideoWidth, VideoHeight)
                    End Using
                End Using
            End Using
        End Function

        Private Shared Function Scaled(ByVal picture As Image, ByVal w As Integer, ByVal h As Integer) As Bitmap
            Dim bm As New Bitmap(w, h)
            Using g As Graphics = Graphics.FromImage(bm)
                g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
                g.DrawImage(picture, 0, 0, w, h)
            End Using
            Return bm
        End Function

        ''' <summary>The mean brightness of each cell of a motiongridwidth x motiongridheight grid.</summary>
        Private Shared Function Brightness(ByVal picture As Bitmap) As Byte()
            Dim sums(motiongridwidth * motiongridheight - 1) As Long
            Dim counts(sums.Length - 1) As Integer
            Dim data As Imaging.BitmapData = picture.LockBits(New Rectangle(0, 0, picture.Width, picture.Height), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
            Try
                Dim row(data.Stride - 1) As Byte
                For y As Integer = 0 To picture.Height - 1
                    Runtime.InteropServices.Marshal.Copy(data.Scan0 + y * data.Stride, row, 0, row.Length)
                    Dim cellrow As Integer = (y * motiongridheight \ picture.Height) * motiongridwidth
                    For x As Integer = 0 To picture.Width - 1
                        Dim cell As Integer = cellrow + x * motiongridwidth \ picture.Width
                        sums(cell) += (CInt(row(4 * x)) * 114 + CInt(row(4 * x + 1)) * 587 + CInt(row(4 * x + 2)) * 299) \ 1000
                        counts(cell) += 1
                    Next
                Next
            Finally
                picture.UnlockBits(data)
            End Try
            Dim result(sums.Length - 1) As Byte
            For i As Integer = 0 To sums.Length - 1
                If counts(i) > 0 Then result(i) = CByte(sums(i) \ counts(i))
            Next
            Return result
        End Function

        ' The control's own window shows the picture while Preview is on.
        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            previewtimer.Interval = 200
            previewtimer.Start()
        End Sub

        Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
            previewtimer.Stop()
            MyBase.OnHandleDestroyed(e)
        End Sub

        Private Sub previewtimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles previewtimer.Tick
            If Preview AndAlso isconnected AndAlso Visible Then Invalidate()
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            e.Graphics.Clear(Color.Black)
            If Not Preview Then Return
            Using picture As Image = GrabFrame()
                If picture Is Nothing Then Return
                If PreviewScale Then
                    e.Graphics.DrawImage(picture, ClientRectangle)
                Else
                    e.Graphics.DrawImage(picture, 0, 0, picture.Width, picture.Height)
                End If
            End Using
        End Sub
    End Class
End Namespace
