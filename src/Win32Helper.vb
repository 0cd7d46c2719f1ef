''' <summary>
''' Window helpers.
''' </summary>
Public Class Win32Helper
    ''' <summary>Brings the program's window with this title to the front.</summary>
    Public Shared Sub BringToFront(ByVal title As String, ByVal flag As Boolean)
        For Each f As Form In Application.OpenForms
            If f.Text = title Then
                f.BringToFront()
                Exit For
            End If
        Next
    End Sub
End Class
