''' <summary>
''' The web administration's data: translations, the settings being edited and the special fields.
''' </summary>
Public Class appclass
    Public Translator As New Translator
    Public myData As New myDataClass

    Public Class myDataClass
        Public cam As New camClass
    End Class

    Public Class camClass
        Public camurl As String = ""
    End Class

    Public Sub getConfig(ByVal camnr As Integer)
    End Sub

    Public Function formspecial(ByVal obj As Object, ByVal camnr As Integer, ByVal fieldname As String, ByVal value As String, ByVal register As String, ByVal helptext As String) As String
        Return ""
    End Function

    Public Function setspecialfield(ByVal obj As Object, ByVal camnr As Integer, ByVal field As String, ByVal value As String, ByVal register As String, ByRef msg As String) As Boolean
        Return False
    End Function
End Class

''' <summary>
''' Turns the admin pages' keys into the texts shown.
''' </summary>
Public Class Translator
    Public Function Translate(ByVal key As String) As String
        Return key
    End Function
End Class
