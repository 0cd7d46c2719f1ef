''' <summary>
''' Shows where the last caller's address is from.
''' </summary>
Public Class ctrlCountryLookup
    Inherits UserControl
    Private address As String = ""

    Public Property UseCompatibleTextRendering() As Boolean

    Public WriteOnly Property setIpAddress() As String
        Set(ByVal value As String)
            address = value
        End Set
    End Property
End Class
