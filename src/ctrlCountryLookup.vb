Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Shows where the last caller's address is from. It is looked up only when the address changes,
''' and only from what the address itself tells (no lookup service can be reached): this computer,
''' the local network, link-local, or the Internet.
''' </summary>
Public Class ctrlCountryLookup
    Inherits UserControl
    Private address As String = ""
    Private ReadOnly LabelOrigin As New Label

    Public Sub New()
        LabelOrigin.Dock = DockStyle.Fill
        LabelOrigin.TextAlign = ContentAlignment.MiddleLeft
        Controls.Add(LabelOrigin)
    End Sub

    Public Property UseCompatibleTextRendering() As Boolean
        Get
            Return LabelOrigin.UseCompatibleTextRendering
        End Get
        Set(ByVal value As Boolean)
            LabelOrigin.UseCompatibleTextRendering = value
        End Set
    End Property

    ''' <summary>The caller's address, with or without a port.</summary>
    Public WriteOnly Property setIpAddress() As String
        Set(ByVal value As String)
            If value Is Nothing Then value = ""
            If value = address Then Exit Property
            address = value
            If address = "" Then
                LabelOrigin.Text = ""
            Else
                LabelOrigin.Text = "Last caller: " & address & " (" & Origin(address) & ")"
            End If
        End Set
    End Property

    ''' <summary>What the address alone tells about where it is from.</summary>
    Private Function Origin(ByVal text As String) As String
        Dim ip As IPAddress = Nothing
        If Not IPAddress.TryParse(text, ip) Then
            ' "a.b.c.d:port" or "[v6]:port"
            Dim host As String = text
            If host.StartsWith("[") AndAlso host.IndexOf("]") > 0 Then
                host = host.Substring(1, host.IndexOf("]") - 1)
            ElseIf host.IndexOf(":") = host.LastIndexOf(":") AndAlso host.IndexOf(":") > 0 Then
                host = host.Substring(0, host.IndexOf(":"))
            End If
            If Not IPAddress.TryParse(host, ip) Then Return "not an address"
        End If
        If ip.IsIPv4MappedToIPv6 Then ip = ip.MapToIPv4()
        If IPAddress.IsLoopback(ip) Then Return "this computer"
        If ip.AddressFamily = AddressFamily.InterNetwork Then
            Dim b As Byte() = ip.GetAddressBytes()
            If b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) <= 31) OrElse (b(0) = 192 AndAlso b(1) = 168) Then Return "local network"
            If b(0) = 169 AndAlso b(1) = 254 Then Return "link-local"
        Else
            If ip.IsIPv6LinkLocal Then Return "link-local"
            If (ip.GetAddressBytes()(0) And &HFE) = &HFC Then Return "local network"
        End If
        Return "Internet, country unknown"
    End Function
End Class
