''' <summary>
''' Shown while the program starts: the version and what it is doing.
''' </summary>
Public Class frmSplashScreen
    Inherits System.Windows.Forms.Form

    Public Sub LabelProjectSetText(ByVal text As String)
    End Sub
End Class
