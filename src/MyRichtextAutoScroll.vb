''' <summary>
''' A read-only text box that adds itself to its parent, keeps at most maxLines lines and scrolls
''' to the newest.
''' </summary>
Public Class MyRichtextAutoScroll
    Inherits RichTextBox
    Private maxLines As Integer

    Public Sub New(ByVal parent As Control, ByVal size As Size, ByVal border As BorderStyle, ByVal isreadonly As Boolean, ByVal scrollbars As RichTextBoxScrollBars, ByVal dock As DockStyle, ByVal wordwrap As Boolean, ByVal maxLines As Integer)
        Me.maxLines = maxLines
        Me.Size = size
        Me.BorderStyle = border
        Me.ReadOnly = isreadonly
        Me.ScrollBars = scrollbars
        Me.Dock = dock
        Me.WordWrap = wordwrap
        parent.Controls.Add(Me)
    End Sub

    Public WriteOnly Property AddText() As String
        Set(ByVal value As String)
            AppendText(value & vbLf)
            ' The text ends with a line feed, so Lines has one empty entry after the last line.
            Dim excess As Integer = Lines.Length - 1 - maxLines
            If maxLines > 0 AndAlso excess > 0 Then
                Dim all As String = Text
                Dim cut As Integer = 0
                For n As Integer = 1 To excess
                    cut = all.IndexOf(vbLf, cut) + 1
                Next
                Text = all.Substring(cut)
            End If
            SelectionStart = TextLength
            ScrollToCaret()
        End Set
    End Property
End Class
