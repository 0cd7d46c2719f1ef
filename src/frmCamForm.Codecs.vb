Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.win32
Imports Microsoft.VisualBasic
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Resources
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Imports System.Management

Partial Public Class frmCamForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' Fills both codec combo boxes for camera camnr. The list is taken from codecs.xml if that
    ''' file can be read, or else gathered from the capture driver and saved to it.
    ''' </summary>
    Private Sub InitCodecs(ByVal camnr As Integer)

        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Dim m As Integer
        Dim xmlcodecs As String
        Dim line As String
        Dim codecList As New Codecs
        Dim codecdir As String
        Dim readok As Boolean = False
        Dim configerror As String

        codecdir = configdir() 'calculate the directory name
        ' The file name does not include camnr, so once the file is saved, every camera gets the same list.
        xmlcodecs = codecdir & "\codecs.xml"
        configerror = ""

        ''update the codecs list
        LabelReadingCodecs.visible = True
        LabelReadingCodecs2.visible = True
        ' Update() paints the labels now, because the UI thread stays busy until the lists are
        ' filled.
        GroupBoxVideoOptions.Update()
        Cursor = Cursors.WaitCursor

        If debugactive = True Then logger.write("InitCodecs")
        If System.IO.Directory.Exists(codecdir) = True AndAlso System.IO.File.Exists(xmlcodecs) = True Then
            'read the array of codecs from xml
            If debugactive = True Then logger.write("Reading codecs from file " & xmlcodecs)
            codecList = CType(ReadConfig(codecList, xmlcodecs, configerror), Codecs)
            ' This is set even if the read failed, so the configerror check below is what catches
            ' a broken file.
            readok = True
        End If

        ' Any non-empty error text counts as a failure, so the list is built again from the
        ' driver.
        If readok = False Or configerror > "" Then
            'the file does not exist, create information on codecs

            If debugactive = True Then logger.write("Creating Codec information")

            ReDim codecList.AudioCodecs(fvcx(camnr).vcx.GetAudioCodecCount - 1)
            For i = 0 To fvcx(camnr).vcx.GetAudioCodecCount - 1
                line = fvcx(camnr).vcx.GetAudioCodecName(i)
                codecList.AudioCodecs(i) = line
                LabelReadingCodecs2.Text = "Audio " & line
                ' Forces a repaint for each codec name, since no messages are handled during the
                ' loop.
                LabelReadingCodecs2.Update()
            Next

            ReDim codecList.VideoCodecs(fvcx(camnr).vcx.GetVideoCodecCount - 1)
            For j = 0 To fvcx(camnr).vcx.GetVideoCodecCount - 1
                line = fvcx(camnr).vcx.GetVideoCodecName(j)
                LabelReadingCodecs2.Text = "Video " & line
                LabelReadingCodecs2.Update()
                codecList.VideoCodecs(j) = line
            Next


            ' Nothing is written when the directory is missing, so the driver is queried again on
            ' the next call.
            If System.IO.Directory.Exists(codecdir) = True Then
                'If a codecs xml file can be saved - save it
                If debugactive = True Then logger.write("Save " & xmlcodecs)
                SaveConfig(codecList, xmlcodecs, True)
            End If
        End If


        'in any case restore values from array
        ComboBoxAudioCodec.Items.Clear()
        For l = 0 To codecList.AudioCodecs.Length - 1
            ComboBoxAudioCodec.Items.Add(codecList.AudioCodecs(l))
        Next
        ComboBoxVideoCodec.Items.Clear()
        For m = 0 To codecList.VideoCodecs.Length - 1
            ComboBoxVideoCodec.Items.Add(codecList.VideoCodecs(m))
        Next

        If debugactive = True Then logger.write("done InitCodecs")

        Cursor = Cursors.Default
        LabelReadingCodecs.Visible = False
        LabelReadingCodecs2.Visible = False
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

#End Region

End Class
