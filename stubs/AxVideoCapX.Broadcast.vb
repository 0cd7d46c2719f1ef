' Stand-in for the broadcast part of the capture ActiveX control VideoCapX (AxVIDEOCAPXLib.AxVideoCapX):
' its Windows Media video server. StartBroadcast listens on a TCP port for viewers, counts them
' against the client limit and reports each one that connects or leaves with ConnectionRequest /
' ConnectionClosed; StartBroadcastPush connects to a publishing point; StopBroadcast ends both and
' frees the port. No Windows Media stream is encoded here.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace AxVIDEOCAPXLib

    Partial Public Class AxVideoCapX
        Private broadcastlistener As TcpListener
        Private broadcastclients As New List(Of TcpClient)
        Private broadcastlimit As Integer
        Private pushclient As TcpClient

        ''' <summary>Listens on port (any address) for up to clients viewers. 0 means started.</summary>
        Public Function StartBroadcast(ByVal port As Integer, ByVal clients As Integer) As Integer
            If broadcastlistener IsNot Nothing Then Return 2
            Try
                Dim listener As New TcpListener(IPAddress.Any, port)
                listener.Start()
                broadcastlistener = listener
                broadcastlimit = clients
                Dim t As New Thread(Sub() AcceptViewers(listener))
                t.IsBackground = True
                t.Name = "VideoCapX broadcast " & port
                t.Start()
                Return 0
            Catch ex As Exception
                Return 1
            End Try
        End Function

        Private Sub AcceptViewers(ByVal listener As TcpListener)
            Do
                Dim client As TcpClient
                Try
                    client = listener.AcceptTcpClient()
                Catch
                    Exit Sub
                End Try
                SyncLock broadcastclients
                    If broadcastclients.Count >= broadcastlimit Then
                        client.Close()
                        Continue Do
                    End If
                    broadcastclients.Add(client)
                End SyncLock
                Dim t As New Thread(Sub() ServeViewer(listener, client))
                t.IsBackground = True
                t.Start()
            Loop
        End Sub

        ' Reports the viewer, reads until it leaves, then reports that unless the server was stopped.
        Private Sub ServeViewer(ByVal listener As TcpListener, ByVal client As TcpClient)
            Dim from As String = CType(client.Client.RemoteEndPoint, IPEndPoint).Address.ToString
            Raise(Sub() RaiseEvent ConnectionRequest(Me, New _DVideoCapXEvents_ConnectionRequestEvent(from)))
            Dim buffer(1023) As Byte
            Try
                Dim stream As NetworkStream = client.GetStream()
                While stream.Read(buffer, 0, buffer.Length) > 0
                End While
            Catch
            End Try
            Dim stillserving As Boolean
            SyncLock broadcastclients
                stillserving = broadcastclients.Remove(client) AndAlso listener Is broadcastlistener
            End SyncLock
            client.Close()
            If stillserving Then Raise(Sub() RaiseEvent ConnectionClosed(Me, New _DVideoCapXEvents_ConnectionClosedEvent(from)))
        End Sub

        ' Events come on the control's own thread, as the ActiveX control raises them.
        Private Sub Raise(ByVal e As Action)
            If IsHandleCreated AndAlso Not IsDisposed Then
                Try
                    BeginInvoke(e)
                    Return
                Catch ex As InvalidOperationException
                End Try
            End If
            e()
        End Sub

        ''' <summary>Connects to the publishing point at url with the user's login. 0 means started.</summary>
        Public Function StartBroadcastPush(ByVal url As String, ByVal user As String, ByVal password As String) As Integer
            If pushclient IsNot Nothing Then Return 2
            Try
                Dim uri As New Uri(url)
                Dim client As New TcpClient
                If Not client.ConnectAsync(uri.Host, uri.Port).Wait(5000) Then
                    client.Close()
                    Return 1
                End If
                Dim login As String = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(user & ":" & password))
                Dim request As Byte() = System.Text.Encoding.ASCII.GetBytes("POST " & uri.PathAndQuery & " HTTP/1.1" & vbCrLf & "Host: " & uri.Authority & vbCrLf & "Authorization: Basic " & login & vbCrLf & "Content-Type: application/x-wms-pushstart" & vbCrLf & vbCrLf)
                client.GetStream().Write(request, 0, request.Length)
                pushclient = client
                Return 0
            Catch ex As Exception
                Return 1
            End Try
        End Function

        ''' <summary>Stops the server or the push, drops the viewers and frees the port.</summary>
        Public Sub StopBroadcast()
            Dim listener As TcpListener = broadcastlistener
            Dim viewers As TcpClient()
            SyncLock broadcastclients
                broadcastlistener = Nothing
                viewers = broadcastclients.ToArray
                broadcastclients.Clear()
            End SyncLock
            If listener IsNot Nothing Then listener.Stop()
            For Each v As TcpClient In viewers
                v.Close()
            Next
            If pushclient IsNot Nothing Then
                pushclient.Close()
                pushclient = Nothing
            End If
        End Sub
    End Class
End Namespace
