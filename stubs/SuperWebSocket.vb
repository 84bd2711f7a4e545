' Stand-in for the SuperWebSocket and SuperSocket libraries, which no package registry serves.
' It carries only the members the program calls and hands the WebSocket protocol on to
' WebSocketSharp-netstandard.
Imports System.Collections.Concurrent
Imports System.Net

Namespace Global.SuperSocket.SocketBase
    Public Enum SocketMode
        Tcp
        Udp
    End Enum

    Public Enum CloseReason
        Unknown
        ServerShutdown
        ClientClosing
        TimeOut
    End Enum
End Namespace

Namespace Global.SuperSocket.SocketBase.Config
    Public Class RootConfig
    End Class

    Public Class ServerConfig
        Public Property Name As String
        Public Property ServerTypeName As String
        Public Property Ip As String
        Public Property Port As Integer
        Public Property Mode As SocketMode
        Public Property ClearIdleSession As Boolean
        Public Property ClearIdleSessionInterval As Integer
        Public Property IdleSessionTimeOut As Integer
    End Class
End Namespace

Namespace Global.SuperSocket.SocketEngine
    Public Class SocketServerFactory
    End Class
End Namespace

Namespace Global.SuperWebSocket
    ''' <summary>
    ''' One object per client connection, from open to close.
    ''' </summary>
    Public Class WebSocketSession
        Friend Behavior As SessionBehavior
        Friend LastActiveTime As DateTime = DateTime.Now
        ''' <summary>Taken at open, so it can still be read once the connection is closed.</summary>
        Public RemoteEndPoint As IPEndPoint

        Public ReadOnly Property SessionID As String
            Get
                Return Behavior.ID
            End Get
        End Property

        Public Sub Send(message As String)
            Behavior.SendText(message)
        End Sub
    End Class

    Public Class SessionBehavior
        Inherits WebSocketSharp.Server.WebSocketBehavior
        Friend Server As WebSocketServer
        Private session As New WebSocketSession

        ''' <summary>A message to a connection that is no longer open is dropped; its close event follows.</summary>
        Friend Sub SendText(message As String)
            Try
                Send(message)
            Catch ex As InvalidOperationException
            End Try
        End Sub

        Protected Overrides Sub OnOpen()
            session.Behavior = Me
            session.RemoteEndPoint = Context.UserEndPoint
            Server.Opened(session)
        End Sub

        Protected Overrides Sub OnMessage(e As WebSocketSharp.MessageEventArgs)
            session.LastActiveTime = DateTime.Now
            Server.Received(session, e)
        End Sub

        Protected Overrides Sub OnClose(e As WebSocketSharp.CloseEventArgs)
            Server.Closed(session)
        End Sub
    End Class

    Public Class WebSocketServer
        Private server As WebSocketSharp.Server.WebSocketServer
        Private config As SuperSocket.SocketBase.Config.ServerConfig
        Private sessions As New ConcurrentDictionary(Of String, WebSocketSession)
        Private idleTimer As Threading.Timer

        Public Event NewSessionConnected(session As WebSocketSession)
        Public Event NewMessageReceived(session As WebSocketSession, value As String)
        Public Event NewDataReceived(session As WebSocketSession, value As Byte())
        Public Event SessionClosed(session As WebSocketSession, value As SuperSocket.SocketBase.CloseReason)

        ''' <summary>
        ''' SuperSocket's Setup uses its root configuration and socket server factory and can fail
        ''' on a bad configuration, but this stub ignores both and returns True every time. It
        ''' builds the listener from Ip ("Any" or a parsed address) and Port alone.
        ''' </summary>
        Public Function Setup(rootConfig As Object, config As SuperSocket.SocketBase.Config.ServerConfig, socketServerFactory As Object,
                              ParamArray unused As Object()) As Boolean
            Me.config = config
            Dim address As IPAddress = If(config.Ip = "Any", IPAddress.Any, IPAddress.Parse(config.Ip))
            server = New WebSocketSharp.Server.WebSocketServer(address, config.Port)
            server.ReuseAddress = True
            ' Only the configured idle clearing closes sessions, not the library's own sweep of those
            ' that miss a ping (under load a busy client misses it).
            server.KeepClean = False
            ' The per-message deflate offer of clients is not taken up: they get plain text frames.
            server.AddWebSocketService(Of SessionBehavior)("/", Sub(behavior)
                                                                     behavior.Server = Me
                                                                     behavior.IgnoreExtensions = True
                                                                 End Sub)
            Return True
        End Function

        Public Function Start() As Boolean
            Try
                server.Start()
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
                Return False
            End Try
            If config.ClearIdleSession Then
                idleTimer = New Threading.Timer(AddressOf ClearIdleSessions, Nothing, config.ClearIdleSessionInterval * 1000, config.ClearIdleSessionInterval * 1000)
            End If
            Return server.IsListening
        End Function

        Public Sub [Stop]()
            If idleTimer IsNot Nothing Then idleTimer.Dispose()
            server.Stop()
        End Sub

        Public Function GetAllSessions() As IEnumerable(Of WebSocketSession)
            Return sessions.Values
        End Function

        Public ReadOnly Property SessionCount As Integer
            Get
                Return sessions.Count
            End Get
        End Property

        Private Sub ClearIdleSessions(state As Object)
            For Each session In sessions.Values
                If (DateTime.Now - session.LastActiveTime).TotalSeconds > config.IdleSessionTimeOut Then
                    session.Behavior.Context.WebSocket.Close()
                End If
            Next
        End Sub

        Friend Sub Opened(session As WebSocketSession)
            sessions(session.SessionID) = session
            Handle(Sub() RaiseEvent NewSessionConnected(session))
        End Sub

        Friend Sub Received(session As WebSocketSession, e As WebSocketSharp.MessageEventArgs)
            If e.IsText Then
                Handle(Sub() RaiseEvent NewMessageReceived(session, e.Data))
            Else
                Handle(Sub() RaiseEvent NewDataReceived(session, e.RawData))
            End If
        End Sub

        Friend Sub Closed(session As WebSocketSession)
            Dim removed As WebSocketSession = Nothing
            If sessions.TryRemove(session.SessionID, removed) Then
                ' Every close is reported as ClientClosing in this stub, including one made by the
                ' idle clearing. SuperSocket passes the actual reason, such as TimeOut.
                Handle(Sub() RaiseEvent SessionClosed(session, SuperSocket.SocketBase.CloseReason.ClientClosing))
            End If
        End Sub

        ''' <summary>
        ''' An exception in a handler is logged and the server goes on.
        ''' </summary>
        Private Sub Handle(handler As Action)
            Try
                handler()
            Catch ex As Exception
                Console.Error.WriteLine(ex.ToString)
            End Try
        End Sub
    End Class
End Namespace
