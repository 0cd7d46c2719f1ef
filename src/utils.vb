Imports System.IO
Imports System.Drawing.Imaging
Imports System.Xml.Serialization

''' <summary>
''' Helpers shared by all parts of the program: the server log, the config folder and files, XML
''' settings, pictures and small conversions.
''' </summary>
Module utils
    Private ReadOnly logLock As New Object
    Private debuglogger As Log

    ''' <summary>What the program is busy with, shown on the splash screen.</summary>
    Public Activity As String = ""
    ''' <summary>The camera being configured at start-up, shown on the splash screen.</summary>
    Public Property CurrentCamConfiguring() As String
        Get
            Return CamConfiguring
        End Get
        Set(ByVal value As String)
            CamConfiguring = value
        End Set
    End Property

    Public ReadOnly Property newline() As String
        Get
            Return Environment.NewLine
        End Get
    End Property

    ''' <summary>A line for the server log; written from any thread, shown by TimerManager.</summary>
    Public WriteOnly Property UpdateServerLog() As String
        Set(ByVal value As String)
            EnqueueLog(value)
        End Set
    End Property

    ''' <summary>A warning for the server log; written from any thread.</summary>
    Public WriteOnly Property WarningServerLog() As String
        Set(ByVal value As String)
            EnqueueLog("Warning: " & value)
        End Set
    End Property

    ''' <summary>Queues the line with the time; TimerManager takes it off under the same lock.</summary>
    Private Sub EnqueueLog(ByVal line As String)
        If ServerLogQueue IsNot Nothing Then
            SyncLock ServerLogQueue
                ServerLogQueue.Enqueue(TimeString & " " & line)
            End SyncLock
        End If
        ' The debug log writes its own time stamp.
        If debugactive AndAlso logger IsNot Nothing Then logger.write(line)
    End Sub

    ''' <summary>Appends a line as it is to the server log window; UI thread only.</summary>
    Public WriteOnly Property UpdateServerLogNoTime() As String
        Set(ByVal value As String)
            If ServerLog IsNot Nothing Then ServerLog.AddText = value
        End Set
    End Property

    ''' <summary>The per-user config folder, created when missing, without a trailing separator.</summary>
    Public Function configdir() As String
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "LogiSphere")
        If Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
        Return dir
    End Function

    Public Function readfile(ByVal filename As String) As String
        Return File.ReadAllText(filename)
    End Function

    Public Sub writefile(ByVal filename As String, ByVal text As String)
        File.WriteAllText(filename, text)
    End Sub

    ''' <summary>The number in text, or defaultvalue when text is not a whole number.</summary>
    Public Function myCint(ByVal text As String, ByVal defaultvalue As Integer) As Integer
        Dim result As Integer
        If Integer.TryParse(Trim(text), result) Then Return result
        Return defaultvalue
    End Function

    ''' <summary>Reads obj's type from an XML file; Nothing with errortext set on failure.</summary>
    Public Function ReadConfig(ByVal obj As Object, ByVal filename As String, ByRef errortext As String) As Object
        Try
            Dim serializer As New XmlSerializer(obj.GetType)
            Using reader As New StreamReader(filename)
                Return serializer.Deserialize(reader)
            End Using
        Catch ex As Exception
            errortext = ex.Message & If(ex.InnerException IsNot Nothing, " " & ex.InnerException.Message, "")
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes obj to an XML file; with showerror a failure is shown to the user.</summary>
    Public Sub SaveConfig(ByVal obj As Object, ByVal filename As String, ByVal showerror As Boolean)
        Try
            Dim serializer As New XmlSerializer(obj.GetType)
            Using writer As New StreamWriter(filename, False)
                serializer.Serialize(writer, obj)
            End Using
        Catch ex As Exception
            WarningServerLog = "Saving " & filename & " failed: " & ex.Message
            If showerror Then MsgBox("Saving " & filename & " failed" & newline & ex.Message, MsgBoxStyle.Critical, "Configuration Error")
        End Try
    End Sub

    ''' <summary>The image as JPEG bytes.</summary>
    Public Function img2bytes(ByVal img As Image) As Byte()
        Using ms As New MemoryStream
            img.Save(ms, ImageFormat.Jpeg)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>The time now as a stamp that can stand in a file name.</summary>
    Public Function myDateString() As String
        Return Now.ToString("yyyyMMdd-HHmmss-fff")
    End Function

    Public Sub writeDebug(ByVal text As String)
        If logger IsNot Nothing Then logger.write(text)
    End Sub

    Public Function IsValidEmail(ByVal email As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(email, "^[^@\s]+@[^@\s]+\.[^@\s]+$")
    End Function

    ''' <summary>Lets the user pick a folder; "" on cancel.</summary>
    Public Function GetPath(Optional ByVal startfolder As String = "", Optional ByVal description As String = "") As String
        Using dialog As New FolderBrowserDialog
            dialog.Description = description
            If startfolder > "" AndAlso Directory.Exists(startfolder) Then dialog.SelectedPath = startfolder
            If dialog.ShowDialog = DialogResult.OK Then Return dialog.SelectedPath
        End Using
        Return ""
    End Function

    ''' <summary>
    ''' Turns the debug log in the config folder on or off as config.Debug says; each line is on
    ''' disk once written.
    ''' </summary>
    Public Sub set_debug()
        debugactive = config.Debug
        If logger Is Nothing Then Exit Sub
        If debugactive Then
            If logger.LogFile = "" Then logger.LogFile = configdir() & "\debug.log"
            logger.setFlushmode(True)
        Else
            logger.close()
        End If
    End Sub

    ''' <summary>
    ''' Start with Windows. Stand-in: there is no Windows Run key here, so the wish is only kept in
    ''' config.AutoStart (saved with the configuration) and noted in the server log.
    ''' </summary>
    Public Sub runonstartup(ByVal enable As Boolean)
        UpdateServerLog = "Run at start-up " & If(enable, "on", "off") & " (no Run key on this system)"
    End Sub

    ''' <summary>
    ''' The number of cameras switched on, not counting exceptCam; with running only those whose
    ''' capture is running.
    ''' </summary>
    Public Function OnlineCamCounter(ByVal exceptCam As Integer, ByVal running As Boolean) As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To fvcx.Length - 1
            If i <> exceptCam AndAlso fvcx(i) IsNot Nothing Then
                Try
                    If fvcx(i).cam_property.active AndAlso (fvcx(i).cam_property.camrunning Or Not running) Then count += 1
                Catch
                End Try
            End If
        Next
        Return count
    End Function

    ''' <summary>Runs a command and returns what it printed.</summary>
    Public Function command_results(ByVal command As String, ByVal parameter As String) As String
        Try
            Dim psi As New ProcessStartInfo(command, parameter)
            psi.UseShellExecute = False
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True
            psi.CreateNoWindow = True
            Using p As Process = Process.Start(psi)
                Dim output As String = p.StandardOutput.ReadToEnd() & p.StandardError.ReadToEnd()
                p.WaitForExit()
                Return output
            End Using
        Catch ex As Exception
            Return "Command " & command & " failed: " & ex.Message
        End Try
    End Function

    ''' <summary>A page of the program's web service; "" when it can't be had.</summary>
    Public Function GetPage(ByVal page As String) As String
        Try
            Using client As New System.Net.WebClient
                Return client.DownloadString(logispherecgi & page)
            End Using
        Catch ex As Exception
            ' No answer: the callers take a short reply as none.
            WarningServerLog = "Could not get " & logispherecgi & page & ": " & ex.Message
            Return ""
        End Try
    End Function

    ''' <summary>True when the two pictures differ.</summary>
    Public Function ImageDifferent(ByVal a As Image, ByVal b As Image) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return Not (a Is b)
        Dim ba As Byte() = img2bytes(a)
        Dim bb As Byte() = img2bytes(b)
        If ba.Length <> bb.Length Then Return True
        For i As Integer = 0 To ba.Length - 1
            If ba(i) <> bb(i) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Draws where the camera's pan/tilt head points within a w x h aim box.</summary>
    Public Sub DrawPTZRect(ByVal camnr As Integer, ByVal g As Graphics, ByVal w As Integer, ByVal h As Integer, ByVal size As Integer)
        ' The head positions run from -100 (left, down) to 100 (right, up), the inverse of
        ' ptzCalculatePos: pan 0, tilt 0 is the middle of the box.
        Dim x As Integer = CInt((fvcx(camnr).ptzHpos() + 100) / 200 * w)
        Dim y As Integer = CInt((100 - fvcx(camnr).ptzVpos()) / 200 * h)
        Using p As New Pen(Color.Red, 2)
            g.DrawRectangle(p, x - size \ 2, y - size \ 2, size, size)
        End Using
    End Sub

    ''' <summary>Raises Validating of the form's box being edited; False when its handler cancels.</summary>
    Public Function ValidateActiveControl(ByVal form As ContainerControl) As Boolean
        If form.ActiveControl Is Nothing Then Return True
        Dim e As New System.ComponentModel.CancelEventArgs
        GetType(Control).GetMethod("OnValidating", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form.ActiveControl, New Object() {e})
        Return Not e.Cancel
    End Function
End Module
