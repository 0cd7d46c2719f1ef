Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' The latest served frame of one camera, safe to use from several threads.
''' </summary>
Public Class clsPicture
    Private ReadOnly lockobj As New Object
    Private camnr As Integer
    Private image As Image
    Private quality As Integer = 80
    Private bytes() As Byte
    Private mytick As Integer

    Public Sub New(ByVal camnr As Integer)
        Me.camnr = camnr
    End Sub

    Public Sub setCamNr(ByVal camnr As Integer)
        Me.camnr = camnr
    End Sub

    ''' <summary>True while nobody is changing the picture.</summary>
    Public ReadOnly Property ready() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>True once the picture was fetched as bytes since it was set.</summary>
    Public Property read() As Boolean

    ''' <summary>When the picture was set (Environment.TickCount).</summary>
    Public ReadOnly Property tick() As Integer
        Get
            Return mytick
        End Get
    End Property

    Public Sub setimage(ByVal img As Image, ByVal quality As Integer)
    End Sub

    Public Function getimage() As Image
        Return Nothing
    End Function

    Public Function getbytes() As Byte()
        Return Nothing
    End Function

    Public Function getbytes(ByVal w As Integer, ByVal h As Integer) As Byte()
        Return Nothing
    End Function
End Class
