Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Threading
Imports ElsymLogger

''' <summary>What a server calls on a client it has attached: batch events and commands.</summary>
Public Interface IFxBClientCallback
    Sub HandleBatchUpdateEvent(ByVal eventItem As Object)
    Sub HandleServerCommand(ByVal command As String)
End Interface

''' <summary>
''' Base of a .NET Remoting client. Connect publishes a callback object on this process's channel
''' (ClientCallbackName is its address), takes the first server in the list whose attach succeeds,
''' and calls ConnectedToServer. The server then pushes batch events and commands to the
''' callback. When no attach succeeds, calls still go to the first server, unsubscribed. When
''' nothing has come from the server for the timeout, or the attach failed, the client connects
''' again. Disconnect stops this.
''' </summary>
Public MustInherit Class FxBRemotingClient
    Implements IxroLor.IRemotingClient

    ''' <summary>The object name used when a server address names none.</summary>
    Public Const DefaultServerObjectUri As String = "FxBServer.rem"

    Private Shared _channel As Channels.Http.HttpChannel
    Private Shared ReadOnly _channelLock As New Object

    Private ReadOnly _lock As New Object
    Private _servers As New List(Of Uri)
    Private _timeout As Integer
    Private _server As Object
    Private _callback As CallbackObject
    Private _monitor As Timer
    Private _connectRequested As Boolean
    Private _lastHeard As Date
    Private _disposed As Boolean

    Public Property SessionID As String
    Public Property ExternalLogger As ThreadLogger
    Public ReadOnly Property Subscribed As Boolean
    Public ReadOnly Property ClientCallbackName As String

    Public Sub Connect(ByVal servers As List(Of Uri), ByVal timeout As Integer, ByVal security As SecurityOptions, ByVal compression As CompressionOptions, ByVal sessionId As String)
        SyncLock _lock
            Me.SessionID = sessionId
            _servers = New List(Of Uri)(servers)
            _timeout = timeout
            For Each server As Uri In _servers
                FxBChannel.RegisterEndpoint(server.GetLeftPart(UriPartial.Authority), security, compression, sessionId)
            Next
            Publish()
            _connectRequested = True
        End SyncLock
        ConnectToServer()
        If _monitor Is Nothing AndAlso _timeout > 0 Then
            Dim period As Integer = Math.Max(1000, _timeout \ 10)
            _monitor = New Timer(AddressOf Watch, Nothing, period, period)
        End If
    End Sub

    Private Sub Publish()
        Dim loopback As Boolean = _servers.Count > 0 AndAlso _servers(0).IsLoopback
        SyncLock _channelLock
            If _channel Is Nothing Then
                _channel = FxBChannel.CreateChannel("FxBClient", 0, If(loopback, "127.0.0.1", Nothing), If(loopback, "127.0.0.1", Nothing))
                ChannelServices.RegisterChannel(_channel, False)
            End If
        End SyncLock
        If _callback Is Nothing Then
            _callback = New CallbackObject(Me)
            Dim objectUri As String = Guid.NewGuid().ToString("N") & ".rem"
            RemotingServices.Marshal(_callback, objectUri)
            _ClientCallbackName = _channel.GetUrlsForUri(objectUri)(0)
        End If
    End Sub

    ''' <summary>Attaches to the first server that accepts; gives False when none does.</summary>
    Private Function ConnectToServer() As Boolean
        For Each server As Uri In _servers
            Try
                Dim url As String = ServerUrl(server)
                SyncLock _lock
                    _server = Activator.GetObject(ServerInterfaceType(), url)
                End SyncLock
                AttachClientToServer()
                _lastHeard = Date.UtcNow
                _Subscribed = True
                WriteSessionLog("Connected to " & url)
                ConnectedToServer()
                Return True
            Catch ex As Exception
                WriteExceptionEntry("Connect to " & server.ToString() & " failed", ex, LogLevel.Debug)
            End Try
        Next
        _Subscribed = False
        If _servers.Count > 0 Then
            SyncLock _lock
                _server = Activator.GetObject(ServerInterfaceType(), ServerUrl(_servers(0)))
            End SyncLock
        End If
        Return False
    End Function

    Private Shared Function ServerUrl(ByVal server As Uri) As String
        If server.AbsolutePath = "/" Then Return server.ToString() & DefaultServerObjectUri
        Return server.ToString()
    End Function

    Private Sub Watch(ByVal state As Object)
        If Not _connectRequested OrElse _disposed Then Exit Sub
        If Subscribed AndAlso Date.UtcNow.Subtract(_lastHeard).TotalMilliseconds < _timeout Then Exit Sub
        WriteSessionLog("Reconnecting", LogLevel.Debug)
        ConnectToServer()
    End Sub

    ''' <summary>The proxy of the connected server, typed as ServerInterfaceType.</summary>
    Protected Function fxbRemotingServer() As Object
        SyncLock _lock
            Return _server
        End SyncLock
    End Function

    ''' <summary>Stops receiving: the callback object is withdrawn and the client is no longer subscribed.</summary>
    Public Sub UnsubscribeMessages()
        _Subscribed = False
        If _callback IsNot Nothing Then
            RemotingServices.Disconnect(_callback)
            _callback = Nothing
        End If
    End Sub

    ''' <summary>Leaves the server; with reconnect True the client connects again right away.</summary>
    Public Sub Disconnect(Optional ByVal reconnect As Boolean = False)
        _connectRequested = reconnect
        UnsubscribeMessages()
        SyncLock _lock
            _server = Nothing
        End SyncLock
        If reconnect AndAlso _servers.Count > 0 Then
            Publish()
            ConnectToServer()
        End If
    End Sub

    Public Overridable Sub Dispose(ByVal disposing As Boolean)
        If _disposed Then Exit Sub
        _disposed = True
        If _monitor IsNot Nothing Then _monitor.Dispose()
        _monitor = Nothing
        If disposing Then Disconnect(False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub WriteSessionLog(ByVal text As String, Optional ByVal level As LogLevel = LogLevel.Info)
        If ExternalLogger IsNot Nothing Then ExternalLogger.SetState(text, level, True)
    End Sub

    Protected Sub WriteExceptionEntry(ByVal text As String, ByVal ex As Exception, ByVal level As LogLevel)
        If ExternalLogger IsNot Nothing Then ExternalLogger.WriteExceptionEntry(text, ex, level)
    End Sub

    ''' <summary>Milliseconds from startTime (UTC) to now, as text.</summary>
    Protected Shared Function timeDelay(ByVal startTime As Date) As String
        Return CLng(Date.UtcNow.Subtract(startTime).TotalMilliseconds).ToString(Globalization.CultureInfo.InvariantCulture) & "ms"
    End Function

    ''' <summary>The interface the server object is reached through.</summary>
    Protected MustOverride Function ServerInterfaceType() As Type

    ''' <summary>Tells the server where ClientCallbackName is; throws when the server refuses.</summary>
    Protected Overridable Sub AttachClientToServer()
    End Sub

    Protected Overridable Sub ConnectedToServer()
    End Sub

    Protected Overridable Sub HandleBatchUpdateEvent(ByVal eventItem As Object)
    End Sub

    Protected Overridable Sub HandleServerCommand(ByVal strCommand As String)
    End Sub

    ''' <summary>The object the server calls back; it lives as long as the client publishes it.</summary>
    Private Class CallbackObject
        Inherits MarshalByRefObject
        Implements IFxBClientCallback

        Private ReadOnly _owner As FxBRemotingClient

        Public Sub New(ByVal owner As FxBRemotingClient)
            _owner = owner
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public Sub HandleBatchUpdateEvent(ByVal eventItem As Object) Implements IFxBClientCallback.HandleBatchUpdateEvent
            _owner._lastHeard = Date.UtcNow
            _owner.HandleBatchUpdateEvent(eventItem)
        End Sub

        Public Sub HandleServerCommand(ByVal command As String) Implements IFxBClientCallback.HandleServerCommand
            _owner._lastHeard = Date.UtcNow
            _owner.HandleServerCommand(command)
        End Sub
    End Class
End Class
