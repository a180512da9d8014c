' Stand-in for the SuperWebSocket library's WebSocketServer and WebSocketSession: only the members
' RposServis calls. The WebSocket traffic itself is handed on to WebSocketSharp-netstandard.
Imports WebSocketSharp
Imports WebSocketSharp.Server

''' <summary>
''' One client connection. A session made with New() has no connection, and Send on it does nothing.
''' </summary>
Public Class WebSocketSession
    Inherits WebSocketBehavior

    Friend Sunucu As WebSocketServer

    Public Overloads Sub Send(mesaj As String)
        If State = WebSocketState.Open Then MyBase.Send(mesaj)
    End Sub

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        If e.IsText Then Sunucu.MesajBildir(Me, e.Data)
    End Sub
End Class

''' <summary>
''' Listens on all addresses of one port, path "/", and raises NewMessageReceived for each text message.
''' </summary>
Public Class WebSocketServer
    Public Event NewMessageReceived(session As WebSocketSession, value As String)
    Private dinleyici As WebSocketSharp.Server.WebSocketServer

    Public Function Setup(port As Integer) As Boolean
        dinleyici = New WebSocketSharp.Server.WebSocketServer(port)
        dinleyici.AddWebSocketService(Of WebSocketSession)("/", Sub(s)
                                                                s.Sunucu = Me
                                                                s.IgnoreExtensions = True
                                                            End Sub)
        Return True
    End Function

    Public Function Start() As Boolean
        dinleyici.Start()
        Return dinleyici.IsListening
    End Function

    Public Sub [Stop]()
        dinleyici.Stop()
    End Sub

    Friend Sub MesajBildir(session As WebSocketSession, value As String)
        RaiseEvent NewMessageReceived(session, value)
    End Sub
End Class
