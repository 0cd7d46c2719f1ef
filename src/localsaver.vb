''' <summary>
''' Saves still pictures of one camera, picked by its index into fvcx, to a local folder on a
''' System.Timers.Timer. Setting localsave_property starts or stops the timer through
''' manage_localsave, which also opens a window of MotionIgnoreFirst seconds in which ticks only
''' clear the motion level. After that, each tick either saves when the camera's motion level
''' reaches MotionTrigger, optionally emailing the file, or saves the current frame on every tick.
''' The doLocalSave overloads write the JPEG bytes and record the last save time and path on the
''' camera object.
''' </summary>
Public Class LocalSaver

    Friend WithEvents TimerGrabFrame As New System.Timers.Timer
    ''' <summary>
    ''' The tick reads these settings on every run, so a change applies from the next tick; a failed
    ''' email also clears motionemailonmotion in this copy.
    ''' </summary>
    Private localsave As VideoCaptureForm.localsavestruc = Nothing
    Private errmsg As String
    Private fvcxnr As Integer
    Private motionpic As VideoCaptureForm.motionpicturestruc
    ''' <summary>
    ''' TickCount value before which ticks save nothing; it is 0 until manage_localsave starts the
    ''' timer.
    ''' </summary>
    Private dontSaveUntil As Integer = 0

    Public Sub New(ByVal nr As Integer)
        fvcxnr = nr
    End Sub

    Public Property localsave_property() As VideoCaptureForm.localsavestruc
        Get
            Return localsave
        End Get
        Set(ByVal Value As VideoCaptureForm.localsavestruc)
            ' The timer is started or stopped only when active changes. Asking to turn on while
            ' the camera is inactive still counts as a change, so active is forced back to False
            ' and manage_localsave runs with it off, logging a stop and leaving the timer
            ' disabled.
            Dim oldstate As Boolean = localsave.active
            localsave = Value
            If oldstate <> localsave.active Then
                If localsave.active Then
                    If Not fvcx(fvcxnr).cam_property.active Then
                        localsave.active = False
                    End If
                End If
                Call manage_localsave()
            End If
            ' Interval is in milliseconds, so saveinterval is in seconds: 5 gives 5000. A value of
            ' zero or less leaves the current interval as it is.
            If localsave.saveinterval > 0 Then
                TimerGrabFrame.Interval = localsave.saveinterval * 1000
            End If
        End Set
    End Property

    Public Property errormessage() As String
        Get
            Return errmsg
        End Get
        Set(ByVal Value As String)
            errmsg = Value
        End Set
    End Property


    Public Sub manage_localsave()
        If localsave.active Then
            TimerGrabFrame.Interval = localsave.saveinterval * 1000
            ' Opens the ignore window: MotionIgnoreFirst 10 keeps ticks from saving for 10000 ms
            ' after the start.
            dontSaveUntil = Environment.TickCount + localsave.motion.MotionIgnoreFirst * 1000
            TimerGrabFrame.AutoReset = True
            TimerGrabFrame.Enabled = True
            UpdateServerLog = "Start Local Save timer " & fvcx(fvcxnr).camName()
        Else
            UpdateServerLog = "Stop Local Save timer " & fvcx(fvcxnr).camName()
            TimerGrabFrame.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Reentrancy flag for the Elapsed handler; the timer raises Elapsed on pool threads, so ticks
    ''' can overlap.
    ''' </summary>
    Dim saving As Boolean

    Public Sub TimerGrabFrame_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerGrabFrame.Elapsed
        ' During the ignore window the motion level is zeroed on every tick, so motion seen before
        ' the window ends cannot trigger a save right after it.
        If dontSaveUntil > Environment.TickCount Then
            If debugactive Then logger.write(fvcx(fvcxnr).camName() & " Local Save not saving, not time yet")
            motionpic = fvcx(fvcxnr).motionpiclocalsave
            motionpic.motionlevel = 0
            fvcx(fvcxnr).motionpiclocalsave = motionpic
            Return
        End If
        ' Until started is set, ticks return without stopping the timer, so saving begins on the
        ' first tick after it is set.
        If Not started Then Exit Sub
        ' The settings can be switched off without going through manage_localsave; the tick then
        ' disables the timer itself.
        If Not localsave.active Then
            If debugactive Then logger.write("local save is not active, stop timer")
            TimerGrabFrame.Enabled = False
            Exit Sub
        End If
        ' Reentrancy guard for overlapping ticks. Every path after saving = True must reach saving =
        ' False, otherwise all later ticks exit here.
        If saving Then
            If debugactive Then logger.write("Timer LocalSaver TimerGrabFrame still running?")
            Exit Sub
        End If
        saving = True
        Try
            If localsave.motion.motioncheck Then
                If debugactive Then logger.write("local save timer motion check")
                motionpic = fvcx(fvcxnr).motionpiclocalsave

                ' A save happens only when motion has reached the trigger; for example, level 45
                ' with trigger 30 saves. The level is reset to 0 and written back first, so the
                ' next save needs fresh motion.
                If motionpic.motionlevel >= localsave.motion.MotionTrigger Then
                    motionpic.motionlevel = 0
                    fvcx(fvcxnr).motionpiclocalsave_property = motionpic
                    Dim s As String
                    ' Time file names come from the time stored with the motion picture, not the
                    ' time of saving, and are written through the overload that returns nothing.
                    If localsave.LocalSaveTimeFile Then
                        s = localsave.LocalSaveDir & "\" & motionpic.imagetime & ".jpg"
                        doLocalSave(motionpic.image, s)
                        If fvcx(fvcxnr).localsavelastloc <> s Then s = ""
                    Else
                        s = doLocalSave(img2bytes(motionpic.image))
                    End If
                    ' s is "" after a failed save (the byte overload returns "", and a time file
                    ' counts as saved only once it is the last saved location), so no email is
                    ' sent for it.
                    If localsave.motion.motionemailonmotion And s > "" Then
                        Try
                            fvcx(fvcxnr).motionemail_send(s, localsave.motion, True, "", "")
                            If debugactive Then
                                logger.write("sent picture by email to " & localsave.motion.motionemail)
                            End If
                        Catch ex As Exception
                            ' MsgBox blocks this tick until it is dismissed, and saving stays True
                            ' meanwhile, so later ticks skip. Email on motion is then switched off so
                            ' the dialog does not repeat every tick.
                            MsgBox("Picture Email " & fvcx(fvcxnr).camName() & " failed " & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Picture Email")
                            localsave.motion.motionemailonmotion = False
                            If debugactive Then logger.write("failed to email picture " & ex.Message)
                        End Try
                    End If
                End If
            Else
                If debugactive Then logger.write("local save timer")
                doLocalSave()
            End If
        Finally
            saving = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes one image to the given path. Last save time and location are recorded only after the
    ''' write and close succeed; on failure they keep their old values and a warning goes to the
    ''' server log.
    ''' </summary>
    Private Sub doLocalSave(ByVal image As Image, ByVal f As String)
        Dim localsavewriter As System.IO.BinaryWriter

        Try
            localsavewriter = New System.IO.BinaryWriter(System.IO.File.Create(f))
            UpdateServerLog = fvcx(fvcxnr).camName() & " saved " & f
            localsavewriter.Write(img2bytes(image))
            localsavewriter.Close()
            localsavewriter = Nothing
            fvcx(fvcxnr).localsavelastsave = Now
            fvcx(fvcxnr).localsavelastloc = f

        Catch ex As Exception
            If localsavewriter IsNot Nothing Then localsavewriter.Close()
            WarningServerLog = "Error saving picture: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes finished JPEG bytes to a name built from the settings and returns that path, or empty
    ''' on any exception. File.Create truncates an existing file, so a fixed localsavefile is
    ''' overwritten on each save.
    ''' </summary>
    Public Function doLocalSave(ByVal b As Byte()) As String
        Dim localsavewriter As System.IO.BinaryWriter
        Dim f As String
        Try
            If localsave.LocalSaveTimeFile Then
                f = localsave.LocalSaveDir & "\" & myDateString() & ".jpg"
            Else
                f = localsave.LocalSaveDir & "\" & localsave.localsavefile
                ' The extension is appended unless .jpg appears anywhere in the path: cam1 becomes
                ' cam1.jpg, while cam1.jpg stays as it is.
                If f.IndexOf(".jpg") < 0 Then f = f & ".jpg"
            End If
            localsavewriter = New System.IO.BinaryWriter(System.IO.File.Create(f))
            UpdateServerLog = fvcx(fvcxnr).camName() & " saved " & f
            localsavewriter.Write(b)
            localsavewriter.Close()
            localsavewriter = Nothing
            fvcx(fvcxnr).localsavelastsave = Now
            fvcx(fvcxnr).localsavelastloc = f

        Catch ex As Exception
            If localsavewriter IsNot Nothing Then localsavewriter.Close()
            If debugactive Then logger.write("local save error " & ex.Message)
            Return ""
        End Try
        Return f
    End Function

    ''' <summary>
    ''' Grabs the camera's current image, adds the caption overlay when SaveCaption is set, and
    ''' saves it through the byte overload. Returns the saved path, or empty when the camera is
    ''' inactive or any step throws.
    ''' </summary>
    Public Function doLocalSave() As String
        Dim ret As String = ""
        Try
            If fvcx(fvcxnr).cam_property.active Then
                Dim image As Image = fvcx(fvcxnr).getCurrentImage()
                If localsave.SaveCaption Then
                    image = fvcx(fvcxnr).Overlay.addoverlay(image, fvcx(fvcxnr).CaptionInfo_property, True)
                End If
                ret = doLocalSave(img2bytes(image))
                image = Nothing
            End If
        Catch ex As Exception
            If debugactive Then logger.write("doLocalSave Error " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
        Return ret
    End Function

End Class
