' Small working replacement for the maker's WebSocket helper (Zenvitor), which can't be had:
' a server on 127.0.0.1 on WebSocketSharp-netstandard.
Namespace EasyWebsocket
    Public Class EasyWebsocket
        Private m_server As WebSocketServer

        Public ReadOnly Property Port As Integer
            Get
                Return m_server.Port
            End Get
        End Property

        ' False when the port can't be had (Start throws). An exception thrown by onMessage goes to onError.
        Public Function StartServer(port As Integer, onConnected As Action(Of Object, EventArgs), onError As Action(Of Object, Exception),
                                    onDisconnected As Action(Of Object, EventArgs), onMessage As Action(Of String, String), onStarted As Action(Of Object, EventArgs)) As Boolean
            Dim server As New WebSocketServer(Net.IPAddress.Loopback, port, False)
            server.Log.Output = Sub(data, file) CommUtilities.Logger.Comm.i("WebSocket: " & data.Message)
            server.AddWebSocketService(Of Session)("/", Sub(session)
                                                           session.Owner = Me
                                                           session.Connected = onConnected
                                                           session.Failed = onError
                                                           session.Disconnected = onDisconnected
                                                           session.Received = onMessage
                                                       End Sub)
            Try
                server.Start()
            Catch ex As Exception
                Return False
            End Try
            m_server = server
            onStarted(Me, EventArgs.Empty)
            Return True
        End Function

        Public Sub BroadcastToClient(message As String)
            m_server.WebSocketServices("/").Sessions.Broadcast(message)
        End Sub

        ' The JSON text of obj.
        Public Shared Function GetMessage(obj As Object) As String
            Return JsonConvert.SerializeObject(obj)
        End Function

        Private Class Session
            Inherits WebSocketBehavior
            Public Owner As EasyWebsocket
            Public Connected, Disconnected As Action(Of Object, EventArgs)
            Public Failed As Action(Of Object, Exception)
            Public Received As Action(Of String, String)

            Protected Overrides Sub OnOpen()
                Connected(Owner, EventArgs.Empty)
            End Sub

            Protected Overrides Sub OnMessage(e As MessageEventArgs)
                Try
                    Received(ID, e.Data)
                Catch ex As Exception
                    Failed(Owner, ex)
                End Try
            End Sub

            Protected Overrides Sub OnError(e As ErrorEventArgs)
                Failed(Owner, e.Exception)
            End Sub

            Protected Overrides Sub OnClose(e As CloseEventArgs)
                Disconnected(Owner, EventArgs.Empty)
            End Sub
        End Class
    End Class
End Namespace
