''' <summary>
''' Produces a digital zoom for one camera slot by cropping a centered region of each frame and
''' scaling it to a configured output size. Callers supply the input size, the output size as a
''' "WxH" string and the zoom. The zoom setter turns the displayed factor into a crop fraction,
''' which getimage then uses. When the camera driver handles zoom itself, the crop fraction stays 1
''' and getimage only rescales.
''' </summary>
Public Class ImageZoomer
    ''' <summary>
    ''' Fraction of the output size cut from the source frame; 1 means no crop.
    ''' </summary>
    Private currentzoom As Double
    Private showzoom As Double

    Private currentoutputsize As Size
    Private currentinputsize As Size
    Private fvcxnr As Integer

    Public Sub New(ByVal camnr As Integer)
        fvcxnr = camnr
    End Sub

    Public Property zoom() As Double
        Get
            Return showzoom
        End Get
        Set(ByVal Value As Double)

            If debugactive Then logger.write("zoomer set to " & Value.ToString)
            If fvcx(fvcxnr).cam_property.driverzoom Then
                showzoom = Value
                currentzoom = 1
                Exit Property
            End If

            Try
                ' Truncates to two decimals, so 2.345 becomes 2.34, before clamping to the
                ' camera's range.
                Value = Int(Value * 100) / 100
                If (Value >= fvcx(fvcxnr).cam_property.maxzoom) Then Value = fvcx(fvcxnr).cam_property.maxzoom
                If (Value <= fvcx(fvcxnr).cam_property.minzoom) Then Value = fvcx(fvcxnr).cam_property.minzoom
                If Value = 0 Then Value = 1
                showzoom = Value
                If currentinputsize.Width <> currentoutputsize.Width Then
                    ' Rescales the factor by the input-to-output width ratio: with input 640,
                    ' output 320 and zoom 2, Value becomes 1, so the crop is 320 wide, half the
                    ' source.
                    Value = (Value / currentinputsize.Width) * currentoutputsize.Width
                End If
                ' With equal widths, a zoom of 2 gives 0.5, so getimage cuts a region half the
                ' output size.
                currentzoom = 1 / Value
                If globals.debugactive Then logger.write("ImageZoomer: input=" & Str(currentinputsize.Width) & "x" & Str(currentinputsize.Height) & " output=" & Str(currentoutputsize.Width) & "x" & Str(currentoutputsize.Height) & ", showzoom=" & Str(showzoom) & " zoom=" & Str(Me.zoom))

                If debugactive Then logger.write("zoomer set: showzoom " & showzoom.ToString)
            Catch e As Exception
                If debugactive Then logger.write("zoomer set: Exception " & e.Message)
                currentzoom = 1
            End Try


        End Set
    End Property

    Sub OutputSize(ByVal s As String)
        ' Defaults to 320x240, and each part is parsed separately: in input with no "x", indexing
        ' result(1) throws and the height stays 240.
        Dim newsize As New Size(320, 240)
        Dim result() As String
        result = Split(s, "x")
        Try
            newsize.Width = result(0)
        Catch e As Exception
            If debugactive Then logger.write("outputsize width error " & e.Message)
        End Try
        Try
            newsize.Height = result(1)
        Catch e As Exception
            If debugactive Then logger.write("outputsize height error " & e.Message)
        End Try
        currentoutputsize = newsize
    End Sub

    Sub inputSize(ByVal s As Size)
        currentinputsize = s
    End Sub

    Function getimage(ByVal image As Image) As Image
        Dim outputrectangle As New Rectangle(0, 0, currentoutputsize.Width, currentoutputsize.Height)
        ' Returns the caller's own image unchanged when no resize or crop is needed.
        If (currentoutputsize.Width = currentinputsize.Width And _
           currentoutputsize.Height = currentinputsize.Height And _
           currentzoom = 1) Then Return image

        Dim targetGraph As Graphics
        Dim bm As Bitmap
        Dim cutHeight, cutWidth As Integer
        Dim pixelformat As Drawing.Imaging.PixelFormat

        Dim targetrectangle As Rectangle
        Dim croplocation As New Point
        Dim ui As GraphicsUnit = GraphicsUnit.Pixel

        ' The cut region is the output size scaled by currentzoom, centered on the source frame.
        cutWidth = currentoutputsize.Width * currentzoom
        cutHeight = currentoutputsize.Height * currentzoom

        croplocation.X = (image.Width - cutWidth) / 2
        croplocation.Y = (image.Height - cutHeight) / 2

        targetrectangle = New Rectangle(croplocation.X, croplocation.Y, cutWidth, cutHeight)
        ' If the Bitmap constructor throws, bm stays Nothing and Nothing is returned.
        bm = Nothing
        Try
            pixelformat = image.PixelFormat
            bm = New Bitmap(currentoutputsize.Width, currentoutputsize.Height, pixelformat)
            targetGraph = Graphics.FromImage(bm)
            targetGraph.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
            targetGraph.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
            targetGraph.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic

            targetGraph.DrawImage(image, outputrectangle, targetrectangle, ui)
            targetGraph.Dispose()
        Catch e As Exception
            If debugactive Then logger.write("getimage " & e.Message)
        End Try
        Return bm
    End Function

End Class
