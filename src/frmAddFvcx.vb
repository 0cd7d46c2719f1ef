''' <summary>
''' Adds a camera for one of the devices found that is not configured yet.
''' </summary>
Public Class frmAddFvcx
    Inherits System.Windows.Forms.Form
    Public isClosed As Boolean = False
End Class
