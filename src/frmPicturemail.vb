''' <summary>
''' Edits the motion mail settings of a camera's Local Save or FTP target.
''' </summary>
Public Class frmPicturemail
    Inherits System.Windows.Forms.Form
    Private fvcxnr As Integer
    Private target As String

    Public Sub New(ByVal camnr As Integer, ByVal target As String)
        fvcxnr = camnr
        Me.target = target
    End Sub
End Class
