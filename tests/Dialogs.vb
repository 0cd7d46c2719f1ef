Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the message boxes the program shows while a test runs, as a user would, and keeps
''' "title|text" of each one.
''' </summary>
Public Class Dialogs
    Implements IDisposable

    Public ReadOnly Seen As New List(Of String)
    ''' <summary>Text of the button to press: "OK", "Yes", "No", "Cancel".</summary>
    Public Answer As String
    Private running As Boolean = True
    Private ReadOnly watcher As Thread

    Public Sub New(Optional ByVal answer As String = "OK")
        Me.Answer = answer
        watcher = New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    Private Sub Watch()
        While running
            Try
                For Each f As Form In Application.OpenForms.Cast(Of Form).ToList
                    If f.GetType.Name = "MessageBoxForm" AndAlso f.Visible Then
                        Dim text As Object = f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                        SyncLock Seen
                            Seen.Add(f.Text & "|" & Convert.ToString(text))
                        End SyncLock
                        f.Invoke(Sub() Press(f))
                    End If
                Next
            Catch
            End Try
            Thread.Sleep(50)
        End While
    End Sub

    Private Sub Press(ByVal f As Form)
        Dim buttons = f.Controls.OfType(Of Button).ToList
        Dim b = buttons.FirstOrDefault(Function(x) x.Text = Answer)
        If b Is Nothing Then b = buttons.FirstOrDefault
        If b IsNot Nothing Then b.PerformClick() Else f.Close()
    End Sub

    ''' <summary>True once a message box whose title or text holds part has been answered.</summary>
    Public Function WaitFor(ByVal part As String, Optional ByVal timeoutms As Integer = 10000) As Boolean
        Dim until As Integer = Environment.TickCount + timeoutms
        Do
            SyncLock Seen
                If Seen.Any(Function(s) s.Contains(part)) Then Return True
            End SyncLock
            Application.DoEvents()
            Thread.Sleep(20)
        Loop While Environment.TickCount < until
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
    End Sub
End Class
