''' <summary>
''' Draws a camera's caption on a copy of a picture.
''' </summary>
Public Class Overlay
    ''' <summary>
    ''' The caption (date, time and text, placed at caption.Position) on a copy of img. Size is the
    ''' text height in percent of the picture height. always True is for pictures that are saved or
    ''' sent: they get the caption even when it is switched off for the served picture.
    ''' </summary>
    Public Function drawText(ByVal img As Image, ByVal caption As VideoCaptureForm.CaptionStruc, ByVal always As Boolean) As Image
        If img Is Nothing Then Return Nothing
        Dim copy As New Bitmap(img.Width, img.Height)
        Using g As Graphics = Graphics.FromImage(copy)
            g.DrawImage(img, 0, 0, img.Width, img.Height)
            Dim text As String = captiontext(caption)
            If Not (caption.Active Or always) OrElse text = "" Then Return copy

            Dim familyname As String = "Arial"
            Dim style As FontStyle = FontStyle.Regular
            If caption.Font IsNot Nothing Then
                familyname = caption.Font.Name
                style = caption.Font.Style
            End If
            Dim percent As Integer = If(caption.Size > 0, caption.Size, 5)
            Dim em As Single = Math.Max(6, img.Height * percent / 100.0F)
            Using f As New Font(familyname, em, style, GraphicsUnit.Pixel)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
                Dim textsize As SizeF = g.MeasureString(text, f)
                Dim margin As Single = em / 3
                Dim alignment As ContentAlignment = ContentAlignment.BottomCenter
                If Not [Enum].TryParse(Of ContentAlignment)(caption.Position, True, alignment) Then alignment = ContentAlignment.BottomCenter
                Dim x As Single = margin
                Dim y As Single = margin
                Select Case alignment
                    Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                        x = (img.Width - textsize.Width) / 2
                    Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                        x = img.Width - textsize.Width - margin
                End Select
                Select Case alignment
                    Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                        y = (img.Height - textsize.Height) / 2
                    Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                        y = img.Height - textsize.Height - margin
                End Select
                If Not caption.Transparent Then
                    Using band As New SolidBrush(Color.FromArgb(128, Color.Black))
                        g.FillRectangle(band, x - margin / 2, y, textsize.Width + margin, textsize.Height)
                    End Using
                End If
                If caption.Shadow Then
                    Dim offset As Single = Math.Max(1, em / 12)
                    g.DrawString(text, f, Brushes.Black, x + offset, y + offset)
                End If
                Using textbrush As New SolidBrush(If(caption.Color.A = 0, Color.White, caption.Color))
                    g.DrawString(text, f, textbrush, x, y)
                End Using
            End Using
        End Using
        Return copy
    End Function

    Public Function addoverlay(ByVal img As Image, ByVal caption As VideoCaptureForm.CaptionStruc, ByVal always As Boolean) As Image
        Return drawText(img, caption, always)
    End Function

    ''' <summary>
    ''' Date and time before or after the text as DateFront/TimeFront say; with FromFile the text
    ''' names a file whose content is shown.
    ''' </summary>
    Private Function captiontext(ByVal caption As VideoCaptureForm.CaptionStruc) As String
        Dim text As String = If(caption.Text, "")
        If caption.FromFile Then
            Try
                text = IO.File.ReadAllText(text.Replace("\", IO.Path.DirectorySeparatorChar)).Trim
            Catch ex As Exception
                text = ""
            End Try
        End If
        Dim parts As New List(Of String)
        Dim now As Date = Date.Now
        If caption.DateShow And caption.DateFront Then parts.Add(now.ToShortDateString)
        If caption.TimeShow And caption.TimeFront Then parts.Add(now.ToLongTimeString)
        If text > "" Then parts.Add(text)
        If caption.DateShow And Not caption.DateFront Then parts.Add(now.ToShortDateString)
        If caption.TimeShow And Not caption.TimeFront Then parts.Add(now.ToLongTimeString)
        Return String.Join(" ", parts)
    End Function
End Class
