''' <summary>
''' Edits the address, user and password of a web video camera.
''' </summary>
Public Class frmWebVideoURL
    Inherits System.Windows.Forms.Form
    Private fvcxnr As Integer
    Public isClosed As Boolean = False

    Public Sub New(ByVal camnr As Integer)
        fvcxnr = camnr
    End Sub
End Class
