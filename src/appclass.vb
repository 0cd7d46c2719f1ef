Imports System.IO
Imports System.Reflection

''' <summary>
''' The web administration's data: translations, the settings being edited and the special fields.
''' myData holds one class per settings register (htmlforms.vb shows the public fields of the
''' LogiSphere classes); getConfig copies the running settings in, setConfig writes one register
''' back through the program's *_property setters.
''' </summary>
Public Class appclass
    Public Translator As New Translator
    Public myData As New myDataClass

    Public Class myDataClass
        Public config As New configClass
        Public cam As New camClass
        Public ptz As New ptzClass
        Public vserver As New vserverClass
        Public ftp As New ftpClass
        Public localsave As New localsaveClass
        Public videosave As New videosaveClass
    End Class

    ''' <summary>Fills myData from config and, for camnr > -1, from that camera.</summary>
    Public Sub getConfig(ByVal camnr As Integer)
        toClass(config_property, myData.config)
        If IsCam(camnr) Then
            With fvcx(camnr)
                toClass(.cam_property, myData.cam)
                toClass(.ptz_property, myData.ptz)
                toClass(.vserver_property, myData.vserver)
                toClass(.ftp_property, myData.ftp)
                toClass(.localsave_property, myData.localsave)
                toClass(.videosave_property, myData.videosave)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes the register's class of myData back: the server settings through config_property
    ''' (MainReconfigured lets the main window show them, MainWriteConfig saves them), a camera's
    ''' through its property (Reconfigured; permanent writes its files).
    ''' </summary>
    Public Sub setConfig(ByVal camnr As Integer, ByVal register As String, ByVal permanent As Boolean)
        If register = "configClass" Then
            config_property = CType(toStruc(myData.config, config_property), frmMain.configstruc)
            MainReconfigured = True
            If permanent Then MainWriteConfig = True
        ElseIf IsCam(camnr) Then
            With fvcx(camnr)
                Select Case register
                    Case "camClass" : .cam_property = CType(toStruc(myData.cam, .cam_property), VideoCaptureForm.camstruc)
                    Case "ptzClass" : .ptz_property = CType(toStruc(myData.ptz, .ptz_property), VideoCaptureForm.PtzSettings)
                    Case "vserverClass" : .vserver_property = CType(toStruc(myData.vserver, .vserver_property), VideoCaptureForm.vserverstruc)
                    Case "ftpClass" : .ftp_property = CType(toStruc(myData.ftp, .ftp_property), VideoCaptureForm.ftpstruc)
                    Case "localsaveClass" : .localsave_property = CType(toStruc(myData.localsave, .localsave_property), VideoCaptureForm.localsavestruc)
                    Case "videosaveClass" : .videosave_property = CType(toStruc(myData.videosave, .videosave_property), VideoCaptureForm.videosavestruc)
                    Case Else : Return
                End Select
                ' The zoomer sizes the pictures, as set_read_values and the settings window hand it the output size.
                If register = "camClass" Then .zoomer.OutputSize(.cam_property.outputsize)
                .Reconfigured = True
                If permanent Then .write_config()
            End With
        End If
    End Sub

    Private Function IsCam(ByVal camnr As Integer) As Boolean
        Return camnr > -1 AndAlso camnr <= fvcx.GetUpperBound(0) AndAlso fvcx(camnr) IsNot Nothing
    End Function

    ''' <summary>Copies the fields of a settings structure into the class fields of the same name.</summary>
    Private Sub toClass(ByVal struc As Object, ByVal cls As Object)
        For Each f As FieldInfo In cls.GetType.GetFields
            Dim sf As FieldInfo = struc.GetType.GetField(f.Name)
            If sf Is Nothing Then Continue For
            If f.FieldType Is GetType(motionClass) Then
                toClass(sf.GetValue(struc), f.GetValue(cls))
            Else
                f.SetValue(cls, sf.GetValue(struc))
            End If
        Next
    End Sub

    ''' <summary>The structure with the class's fields copied in; the other fields stay. (Typed
    ''' ValueType, not Object, so Visual Basic hands SetValue the box itself, not a copy.)</summary>
    Private Function toStruc(ByVal cls As Object, ByVal struc As ValueType) As ValueType
        For Each f As FieldInfo In cls.GetType.GetFields
            Dim sf As FieldInfo = struc.GetType.GetField(f.Name)
            If sf Is Nothing Then Continue For
            If f.FieldType Is GetType(motionClass) Then
                sf.SetValue(struc, toStruc(f.GetValue(cls), CType(sf.GetValue(struc), ValueType)))
            Else
                sf.SetValue(struc, f.GetValue(cls))
            End If
        Next
        Return struc
    End Function

    ''' <summary>
    ''' The input of a field that is not a plain text box: passwords, the record type and the
    ''' camera's video sizes; "" for the plain ones.
    ''' </summary>
    Public Function formspecial(ByVal obj As Object, ByVal camnr As Integer, ByVal fieldname As String, ByVal value As String, ByVal register As String, ByVal helptext As String) As String
        Dim choices() As String = Nothing
        If fieldname.ToLower.EndsWith("password") OrElse fieldname = "campw" Then
            Return "<input type=""password"" name=""" & fieldname & """ size=20 value=""" & System.Net.WebUtility.HtmlEncode(value) & """>"
        ElseIf fieldname = "svrecordtype" Then
            choices = New String() {"RealTime", "SingleFrameWeb", "SingleFrameMotion"}
        ElseIf fieldname = "inputvideosize" AndAlso IsCam(camnr) AndAlso fvcx(camnr).camvideosizes IsNot Nothing Then
            choices = fvcx(camnr).camvideosizes
        End If
        If choices Is Nothing OrElse choices.Length = 0 Then Return ""
        ' As the camera form's FindString: the entry that is the value or starts with it; a value
        ' not listed stays the first entry, so a save keeps it.
        value = If(value, "")
        Dim selected As Integer = Array.IndexOf(choices, value)
        If selected < 0 Then selected = Array.FindIndex(choices, Function(c) value > "" AndAlso c.StartsWith(value))
        If selected < 0 Then
            choices = New String() {value}.Concat(choices).ToArray
            selected = 0
        End If
        Dim sel As New System.Text.StringBuilder("<select name=""" & fieldname & """>")
        For i As Integer = 0 To choices.Length - 1
            sel.Append("<option value=""" & System.Net.WebUtility.HtmlEncode(choices(i)) & """" & If(i = selected, " selected", "") & ">" & System.Net.WebUtility.HtmlEncode(choices(i)) & "</option>")
        Next
        Return sel.Append("</select>").ToString
    End Function

    ''' <summary>
    ''' Sets the fields whose value needs a check; True when handled (msg tells a refusal).
    ''' </summary>
    Public Function setspecialfield(ByVal obj As Object, ByVal camnr As Integer, ByVal field As String, ByVal value As String, ByVal register As String, ByRef msg As String) As Boolean
        If field = "framerates" AndAlso (Val(value) < frameratemin OrElse Val(value) > frameratemax) Then
            msg &= "Frame rate " & value & " refused: it must be between " & frameratemin & " and " & frameratemax & ". "
            Return True
        ElseIf field = "Port" AndAlso (Val(value) < 1 OrElse Val(value) > 65535) Then
            msg &= "Illegal port number " & value & ". "
            Return True
        End If
        Return False
    End Function
End Class

''' <summary>The server settings shown on the web (fields of frmMain.configstruc).</summary>
Public Class configClass
    Public UserName As String
    Public Email As String
    Public HostName As String
    Public Port As Integer
    Public ExternalPort As Integer
    Public PublicScreen As Boolean
    Public ServerProtected As Boolean
    Public ServerPassword As String
    Public CameraPassword As String
    Public ScreenPassword As String
    Public ReplayPassword As String
    Public PTZPassword As String
    Public AdminPassword As String
    Public DataDir As String
    Public AutoDoc As String
    Public AutoSSI As Boolean
    Public AllowCache As Boolean
    Public ThreadSleepTime As Integer
    Public LogFile As String
    Public LogFileActive As Boolean
    Public ShowOrigin As Boolean
    Public AudioFeedback As Boolean
    Public ChatUser As String
    Public ChatLog As Boolean
    Public ChatPopUp As Boolean
    Public SelfCheckInterval As Integer
    Public AutoUpdateListed As Boolean
    Public WebCamPage As String
    Public WebCamPic As String
    Public WebCamText As String
    Public WebCamName As String
    Public LogiSphereURL As String
    Public MinimizeToTray As Boolean
    Public StartMinimized As Boolean
End Class

''' <summary>A camera's capture settings (VideoCaptureForm.camstruc).</summary>
Public Class camClass
    Public active As Boolean
    Public name As String
    Public inputvideosize As String
    Public outputsize As String
    Public videoquality As Integer
    Public camurl As String = ""
    Public camuser As String
    Public campw As String
    Public enablehighres As Boolean
    Public nolimit As Boolean
    Public maxmjpeg As Integer
    Public framerates As Double
    Public driverzoom As Boolean
    Public minzoom As Double
    Public maxzoom As Double
    Public showframerate As Boolean
End Class

''' <summary>Motion detection of a save register (VideoCaptureForm.motionstruc).</summary>
Public Class motionClass
    Public motioncheck As Boolean
    Public motionbeep As Boolean
    Public motionnomove As Boolean
    Public MotionTrigger As Integer
    Public AutoTrigger As Boolean
    Public MotionIgnoreFirst As Integer
    Public motionreplaycount As Integer
    Public motionreplayframerate As Integer
    Public musicfile As String
    Public motionemail As String
    Public emailserver As String
    Public emailuser As String
    Public emailpassword As String
    Public motionemailpicture As Boolean
    Public motionemailonmotion As Boolean
    Public motionemailonnomotion As Boolean
    Public motionemailhours As Double
    Public motiondetectidleuser As Boolean
    Public motionidleuserminutes As Integer
End Class

''' <summary>Pan/tilt settings (VideoCaptureForm.PtzSettings).</summary>
Public Class ptzClass
    Public active As Boolean
    Public invertleftright As Boolean
    Public invertupdown As Boolean
    Public webcampossave As Boolean
    Public webcamposrestore As Boolean
    Public stepdelay As Integer
    Public AlternativeHoming As Boolean
    Public followMotion As Boolean
End Class

''' <summary>Video server settings (VideoCaptureForm.vserverstruc).</summary>
Public Class vserverClass
    Public active As Boolean
    Public vport As String
    Public vclients As String
    Public vsondemand As Boolean
    Public vsbroadcast As Boolean
    Public vsbroadcasturl As String
    Public vsusername As String
    Public vspassword As String
    Public audiofeedback As Boolean
End Class

''' <summary>FTP upload settings (VideoCaptureForm.ftpstruc).</summary>
Public Class ftpClass
    Public active As Boolean
    Public saveinterval As Integer
    Public ftphost As String
    Public ftpport As Integer
    Public ftpdir As String
    Public ftpfile As String
    Public FTPTimeFile As Boolean
    Public ftpuser As String
    Public ftppassword As String
    Public saveonwebaccess As Boolean
    Public SaveCaption As Boolean
    Public motion As New motionClass
End Class

''' <summary>Local save settings (VideoCaptureForm.localsavestruc).</summary>
Public Class localsaveClass
    Public active As Boolean
    Public saveinterval As Integer
    Public LocalSaveDir As String
    Public localsavefile As String
    Public LocalSaveTimeFile As Boolean
    Public saveonwebaccess As Boolean
    Public SaveCaption As Boolean
    Public motion As New motionClass
End Class

''' <summary>Video recording settings (VideoCaptureForm.videosavestruc).</summary>
Public Class videosaveClass
    Public active As Boolean
    Public svdirectory As String
    Public svfilename As String
    Public svfilenametimebased As Boolean
    Public svrecordtype As String
    Public svframerate As Integer
    Public svmotiontrigger As Integer
    Public svautotrigger As Boolean
    Public svtimelimitactive As Boolean
    Public svtimelimit As Integer
    Public svsizelimitactive As Boolean
    Public svsizelimit As Integer
    Public svkeeprecording As Integer
    Public svrecordaudio As Boolean
    Public svcodecquality As Integer
    Public svstorecaption As Boolean
End Class

''' <summary>
''' Turns the admin pages' keys into the texts shown, from startpath\data\translation.txt (lines
''' "key=text"); a key not there is shown as it is, and with /webtranslate it is added to the file
''' for a translator to fill in. A text of 3 characters or fewer hides the field.
''' </summary>
Public Class Translator
    Private table As Hashtable

    Private ReadOnly Property TableFile() As String
        Get
            Return Path.Combine(startpath.Replace("\", Path.DirectorySeparatorChar), "data", "translation.txt")
        End Get
    End Property

    Public Function Translate(ByVal key As String) As String
        SyncLock Me
            If table Is Nothing Then
                table = New Hashtable
                If File.Exists(TableFile) Then
                    For Each line As String In File.ReadAllLines(TableFile)
                        If line.IndexOf("=") > 0 Then table(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
                    Next
                End If
            End If
            If table.ContainsKey(key) Then Return CStr(table(key))
            If SaveWebTranslator Then
                table(key) = key
                Directory.CreateDirectory(Path.GetDirectoryName(TableFile))
                File.AppendAllText(TableFile, key & "=" & key & Environment.NewLine)
            End If
            Return key
        End SyncLock
    End Function
End Class
