''' <summary>
''' Edits the web server's protection switch and passwords.
''' </summary>
Public Class frmSecurity
    Inherits System.Windows.Forms.Form
End Class
