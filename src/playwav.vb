''' <summary>
''' Plays a .wav file; never throws.
''' </summary>
Public Class playwav
    Private file As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal file As String)
        Me.file = file
    End Sub

    Public Sub setfile(ByVal file As String)
        Me.file = file
    End Sub

    ''' <summary>
    ''' Starts playing the file and returns at once. A name without folder is looked up in the
    ''' program folder too; a missing file or sound device leaves it silent.
    ''' </summary>
    Public Sub PlayWav()
        Try
            Dim f As String = If(file, "").Replace("\", IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(f) Then f = IO.Path.Combine(startpath.Replace("\", IO.Path.DirectorySeparatorChar), f)
            If Not IO.File.Exists(f) Then Exit Sub
            Dim player As New System.Media.SoundPlayer(f)
            player.Play()
        Catch ex As Exception
            If debugactive Then logger.write("playwav " & file & ": " & ex.Message)
        End Try
    End Sub
End Class
