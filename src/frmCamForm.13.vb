Partial Public Class frmCamForm
    ' Re-entry guards of the handlers that set controls while they are being changed.
    Private StateFlagAb As Boolean
    Private StateFlagAc As Boolean
    Private StateFlagAd As Boolean
    Private StateFlagAe As Boolean
    Private StateFlagAf As Boolean
    Private StateFlagAg As Boolean
    Private StateFlagAi As Boolean
    Private StateFlagAj As Boolean
    Private StateFlagAk As Boolean
    Private StateFlagAl As Boolean
    Private StateFlagAm As Boolean
    Private StateFlagAn As Boolean
    Private StateFlagAo As Boolean
    Private StateFlagAp As Boolean
    Private StateFlagAt As Boolean
    Private StateFlagAu As Boolean
    Private StateFlagAv As Boolean
    Private StateFlagT As Boolean
    Private StateFlagU As Boolean
    Private StateFlagV As Boolean
    Private StateFlagZ As Boolean

    ''' <summary>Closing checks the box being edited, as on Windows (Mono's close checks every box).</summary>
    Public Overrides Function ValidateChildren() As Boolean
        Return ValidateActiveControl(Me)
    End Function
End Class
