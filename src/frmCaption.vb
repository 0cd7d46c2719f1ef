''' <summary>
''' Edits a camera's caption.
''' </summary>
Public Class frmCaption
    Inherits System.Windows.Forms.Form
    Private fvcxnr As Integer

    Public Sub New(ByVal img As Image, ByVal camnr As Integer)
        fvcxnr = camnr
    End Sub
End Class
