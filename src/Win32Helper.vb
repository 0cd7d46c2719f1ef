''' <summary>
''' Window helpers.
''' </summary>
Public Class Win32Helper
    ''' <summary>
    ''' Brings the program's window with this title to the front, restored if it was minimized;
    ''' with activate it also takes the focus. Callable from any thread.
    ''' </summary>
    Public Shared Sub BringToFront(ByVal title As String, ByVal activate As Boolean)
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
            If f.Text = title Then
                If f.InvokeRequired Then
                    f.BeginInvoke(New Action(Sub() Raise(f, activate)))
                Else
                    Raise(f, activate)
                End If
                Exit For
            End If
        Next
    End Sub

    Private Shared Sub Raise(ByVal f As Form, ByVal activate As Boolean)
        If f.WindowState = FormWindowState.Minimized Then f.WindowState = FormWindowState.Normal
        f.BringToFront()
        If activate Then f.Activate()
    End Sub
End Class
