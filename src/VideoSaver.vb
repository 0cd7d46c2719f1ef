Imports System.IO
Imports System.Text

''' <summary>
''' Records a camera's pictures into a video file. RealTime lets the capture control record into
''' the file; SingleFrameWeb adds one frame per web access, SingleFrameMotion adds frames (at most
''' svframerate a second) while motion was seen within the last svkeeprecording seconds. Time and
''' size limits stop the recording.
''' </summary>
Public Class VideoSaver
    ''' <summary>
    ''' Index into fvcx for the camera this saver records; every capture, grab and log call goes
    ''' through it.
    ''' </summary>
    Private fvcxnr As Integer
    Private videosave As VideoCaptureForm.videosavestruc
    ''' <summary>
    ''' Fires every 500 ms while a recording runs, so the time and size limits are checked at most
    ''' about half a second late.
    ''' </summary>
    Private WithEvents TimerLimits As New System.Timers.Timer(500)
    Private avi As AviFile
    Private startedtick As Integer
    ''' <summary>
    ''' Tick of the last frame added; it paces SingleFrameMotion to at most svframerate frames a
    ''' second.
    ''' </summary>
    Private lastframetick As Integer

    Public Sub New(ByVal camnr As Integer)
        fvcxnr = camnr
    End Sub

    ''' <summary>A change of active starts or stops the recording; svactive tells whether it runs.</summary>
    Public Property videosave_property() As VideoCaptureForm.videosavestruc
        Get
            Return videosave
        End Get
        Set(ByVal value As VideoCaptureForm.videosavestruc)
            ' svactive is the saver's own: whether a recording runs.
            Dim oldstate As Boolean = videosave.active
            ' The incoming value's svactive is replaced by the current one, so a settings write
            ' can change a recording's options but can't mark it running or stopped.
            Dim running As Boolean = videosave.svactive
            videosave = value
            videosave.svactive = running
            ' Only a change of active starts or stops; writing settings with the same active
            ' leaves a running recording going.
            If oldstate <> videosave.active Then manage_savevideo(videosave.active)
        End Set
    End Property

    ''' <summary>The file the recording goes to: time stamp or svfilename, extension per svfiletype (RealTime) or .avi.</summary>
    Private Function videofilename() As String
        ' RealTime with svfiletype "WMV" gives ".wmv"; any single-frame type gives ".avi" because
        ' AviFile writes it.
        Dim ext As String = "." & If(videosave.svfiletype > "" And videosave.svrecordtype = "RealTime", videosave.svfiletype.ToLower, "avi")
        Dim name As String
        If videosave.svfilenametimebased Or videosave.svfilename = "" Then
            name = utils.myDateString() & ext
        Else
            name = videosave.svfilename
            ' The comparison ignores case, so "garden" becomes "garden.avi" and "Garden.AVI" stays
            ' as it is.
            If Not name.ToLower.EndsWith(ext) Then name &= ext
        End If
        Return Path.Combine(videosave.svdirectory, name)
    End Function

    Public Sub manage_savevideo(ByVal start As Boolean)
        ' The setter, dovideosave and the timer thread serialize here; the lock is reentrant, so
        ' dovideosave can stop the recording from inside its own lock.
        SyncLock Me
            If start Then
                ' A repeated start while recording does nothing, and the file that is open stays
                ' open.
                If videosave.svactive Then Exit Sub
                Dim f As String = videofilename()
                Try
                    If videosave.svrecordtype = "RealTime" Then
                        fvcx(fvcxnr).vcx.CaptureFileName = f
                        ' A capture that won't start is thrown, so it takes the same cleanup path
                        ' as a failing AviFile.
                        If Not fvcx(fvcxnr).vcx.StartCapture() Then Throw New IOException("capture to " & f & " did not start")
                    Else
                        avi = New AviFile(f, videosave.svframerate)
                    End If
                Catch ex As Exception
                    WarningServerLog = "Video Save " & fvcx(fvcxnr).camName() & " failed: " & ex.Message
                    ' Clearing active as well makes the settings show the recording off after a
                    ' failed start.
                    videosave.active = False
                    videosave.svactive = False
                    Exit Sub
                End Try
                videosave.svcaptured = 0
                ' Clears any motion window left from an earlier recording.
                videosave.svkeeprecordinguntil = 0
                startedtick = Environment.TickCount
                videosave.svactive = True
                videosave.lastsvactive = True
                TimerLimits.Start()
                UpdateServerLog = "Start Video Save " & fvcx(fvcxnr).camName() & " to " & f
            Else
                TimerLimits.Stop()
                If videosave.svactive Then
                    ' avi is set only for single-frame types; otherwise the capture control owns
                    ' the file.
                    If avi IsNot Nothing Then
                        avi.Close()
                        avi = Nothing
                    Else
                        fvcx(fvcxnr).vcx.StopCapture()
                    End If
                    UpdateServerLog = "Stop Video Save " & fvcx(fvcxnr).camName()
                End If
                ' The flags are cleared even when nothing ran, so a stop always leaves the saver
                ' inactive.
                videosave.svactive = False
                videosave.lastsvactive = False
                videosave.active = False
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' One step of a single-frame recording: SingleFrameWeb adds the current frame,
    ''' SingleFrameMotion adds a frame grabbed now while motion at or above the trigger (or the auto
    ''' level) was seen within the last svkeeprecording seconds.
    ''' </summary>
    Public Sub dovideosave(ByVal level As Integer, ByVal autolevel As Integer)
        SyncLock Me
            ' RealTime recordings have no AviFile, so they never add frames here.
            If Not videosave.svactive OrElse avi Is Nothing Then Exit Sub
            If videosave.svrecordtype = "SingleFrameMotion" Then
                Dim trigger As Integer = If(videosave.svautotrigger, autolevel, videosave.svmotiontrigger)
                ' level > 0 is required, so a zero trigger can't keep recording without motion;
                ' svkeeprecording 5 extends the window to now + 5000 ms.
                If level > 0 AndAlso level >= trigger Then
                    videosave.svkeeprecordinguntil = Environment.TickCount + videosave.svkeeprecording * 1000
                End If
                If Environment.TickCount > videosave.svkeeprecordinguntil Then Exit Sub
                ' svframerate 4 allows a frame every 250 ms, 3 every 333 ms; zero or less counts
                ' as 1, one a second.
                If Environment.TickCount - lastframetick < 1000 \ Math.Max(1, videosave.svframerate) Then Exit Sub
            ElseIf videosave.svrecordtype <> "SingleFrameWeb" Then
                Exit Sub
            End If
            Dim image As Image = If(videosave.svrecordtype = "SingleFrameMotion", fvcx(fvcxnr).vcxGrabFrame(), fvcx(fvcxnr).getCurrentImage())
            ' SingleFrameWeb falls back to a grab when there is no current image; with neither, no
            ' frame is added.
            If image Is Nothing Then image = fvcx(fvcxnr).vcxGrabFrame()
            If image Is Nothing Then Exit Sub
            If videosave.svstorecaption Then
                image = fvcx(fvcxnr).Overlay.addoverlay(image, fvcx(fvcxnr).CaptionInfo_property, True)
            End If
            avi.AddFrame(img2bytes(image), image.Width, image.Height)
            lastframetick = Environment.TickCount
            videosave.svcaptured += 1
            ' The limit is in MiB, so 10 means 10,485,760 bytes; it is checked after each frame is
            ' written.
            If videosave.svsizelimitactive AndAlso avi.Length > videosave.svsizelimit * 1048576L Then
                manage_savevideo(False)
            End If
        End SyncLock
    End Sub

    Private Sub TimerLimits_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerLimits.Elapsed
        If Not videosave.svactive Then Exit Sub
        ' A svtimelimit of 60 stops after 60000 ms of TickCount since the start.
        If videosave.svtimelimitactive AndAlso Environment.TickCount - startedtick >= videosave.svtimelimit * 1000 Then
            manage_savevideo(False)
        ElseIf videosave.svsizelimitactive AndAlso videosave.svrecordtype = "RealTime" AndAlso fvcx(fvcxnr).vcx.GetCapFileSize() > videosave.svsizelimit * 1048576L Then
            manage_savevideo(False)
        End If
    End Sub
End Class

''' <summary>A Motion-JPEG AVI file (RIFF AVI, one video stream, idx1 index).</summary>
Friend Class AviFile
    Private ReadOnly w As BinaryWriter
    ''' <summary>
    ''' One entry per frame: the offset from the "movi" code at byte 220, and the unpadded length.
    ''' </summary>
    Private ReadOnly index As New List(Of Integer())
    Private ReadOnly fps As Integer

    Public Sub New(ByVal path As String, ByVal rate As Integer)
        fps = Math.Max(1, rate)
        w = New BinaryWriter(New FileStream(path, FileMode.Create, FileAccess.Write, FileShare.Read))
        ' Reserves the 224-byte header, which is written once the first frame gives the size.
        w.Write(New Byte(223) {})
    End Sub

    Public ReadOnly Property Length As Long
        Get
            Return w.BaseStream.Length
        End Get
    End Property

    Public Sub AddFrame(ByVal jpeg() As Byte, ByVal width As Integer, ByVal height As Integer)
        If index.Count = 0 Then WriteHeader(width, height)
        ' The first frame starts at 224, so its offset is 4.
        index.Add(New Integer() {CInt(w.BaseStream.Position) - 220, jpeg.Length})
        w.Write(Encoding.ASCII.GetBytes("00dc"))
        w.Write(jpeg.Length)
        w.Write(jpeg)
        ' RIFF chunks are padded to an even length; the size field and the index keep the real
        ' length.
        If jpeg.Length Mod 2 = 1 Then w.Write(CByte(0))
    End Sub

    Public Sub Close()
        ' An empty recording still gets a header, with a 0×0 size.
        If index.Count = 0 Then WriteHeader(0, 0)
        Dim moviend As Integer = CInt(w.BaseStream.Position)
        w.Write(Encoding.ASCII.GetBytes("idx1"))
        w.Write(index.Count * 16)
        For Each entry As Integer() In index
            w.Write(Encoding.ASCII.GetBytes("00dc"))
            ' 0x10 marks each frame a key frame, as every MJPEG frame stands alone.
            w.Write(&H10)
            w.Write(entry(0))
            w.Write(entry(1))
        Next
        Dim total As Integer = CInt(w.BaseStream.Position)
        ' The RIFF size leaves out its own 8 bytes; byte 48 is avih's total frames and byte 140
        ' strh's length.
        Patch(4, total - 8)
        Patch(48, index.Count)
        Patch(140, index.Count)
        ' The movi size counts from the "movi" code to the index.
        Patch(216, moviend - 220)
        w.Close()
    End Sub

    Private Sub Patch(ByVal pos As Integer, ByVal value As Integer)
        w.Seek(pos, SeekOrigin.Begin)
        w.Write(value)
        ' Returning to the end keeps later writes appending.
        w.Seek(0, SeekOrigin.End)
    End Sub

    Private Sub WriteFourCC(ByVal code As String)
        w.Write(Encoding.ASCII.GetBytes(code))
    End Sub

    Private Sub WriteHeader(ByVal width As Integer, ByVal height As Integer)
        ' Overwrites the reserved zeros; it ends at 224, where the frames follow.
        w.Seek(0, SeekOrigin.Begin)
        WriteFourCC("RIFF")
        w.Write(0)
        WriteFourCC("AVI ")
        WriteFourCC("LIST")
        w.Write(192)
        WriteFourCC("hdrl")
        WriteFourCC("avih")
        w.Write(56)
        ' fps 10 gives 100000 µs per frame; 0x10 says an index exists; 1 is the stream count.
        For Each v As Integer In New Integer() {1000000 \ fps, 0, 0, &H10, 0, 0, 1, 0, width, height, 0, 0, 0, 0}
            w.Write(v)
        Next
        WriteFourCC("LIST")
        w.Write(116)
        WriteFourCC("strl")
        WriteFourCC("strh")
        w.Write(56)
        WriteFourCC("vids")
        WriteFourCC("MJPG")
        ' Scale 1 and rate fps make the stream run fps frames a second; -1 asks for the default
        ' quality.
        For Each v As Integer In New Integer() {0, 0, 0, 1, fps, 0, 0, 0, -1, 0}
            w.Write(v)
        Next
        w.Write(0S)
        w.Write(0S)
        w.Write(CShort(width))
        w.Write(CShort(height))
        WriteFourCC("strf")
        w.Write(40)
        w.Write(40)
        w.Write(width)
        w.Write(height)
        w.Write(CShort(1))
        w.Write(CShort(24))
        WriteFourCC("MJPG")
        ' Image size of a 24-bit picture, 3 bytes a pixel.
        w.Write(width * height * 3)
        For Each v As Integer In New Integer() {0, 0, 0, 0}
            w.Write(v)
        Next
        WriteFourCC("LIST")
        ' The movi size is patched in by Close.
        w.Write(0)
        WriteFourCC("movi")
    End Sub
End Class
