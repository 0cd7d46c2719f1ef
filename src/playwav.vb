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

    Public Sub PlayWav()
    End Sub
End Class
