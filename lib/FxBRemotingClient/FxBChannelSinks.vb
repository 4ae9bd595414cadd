Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Http
Imports System.Runtime.Remoting.Messaging
Imports System.Security.Cryptography
Imports System.Text

''' <summary>How a client's messages are protected: not at all, or signed and encrypted with a key made from the session id.</summary>
Public Enum SecurityOptions
    pSec_None = 0
    pSec_SignAndEncryptMessage = 1
End Enum

''' <summary>Whether a client's messages are compressed (deflate).</summary>
Public Enum CompressionOptions
    pComp_None = 0
    pComp_High = 1
End Enum

''' <summary>
''' The channel both ends of a connection use: HTTP with the binary formatter, and a sink that
''' compresses and signs/encrypts each message as the options registered for its address ask.
''' A receiving sink undoes what the message's headers name and answers in kind. Keys come from
''' session ids registered with RegisterSession on each end.
''' </summary>
Public NotInheritable Class FxBChannel
    Friend Const EncodingHeader As String = "X-FxB-Encoding"
    Friend Const KeyHeader As String = "X-FxB-Key"
    Private Shared ReadOnly _sessions As New Dictionary(Of String, String)
    Private Shared ReadOnly _endpoints As New List(Of KeyValuePair(Of String, Object()))

    Private Sub New()
    End Sub

    ''' <summary>An HTTP channel listening on port (0: any free port) for objects this process serves.</summary>
    Public Shared Function CreateChannel(ByVal name As String, ByVal port As Integer, ByVal bindTo As String, ByVal machineName As String) As HttpChannel
        Dim props As New Hashtable
        props("name") = name
        props("port") = port
        If Not String.IsNullOrEmpty(bindTo) Then props("bindTo") = bindTo
        If Not String.IsNullOrEmpty(machineName) Then props("machineName") = machineName
        Dim clientProvider As New BinaryClientFormatterSinkProvider()
        clientProvider.Next = New FxBClientSinkProvider()
        Dim serverProvider As New FxBServerSinkProvider()
        serverProvider.Next = New BinaryServerFormatterSinkProvider() With {.TypeFilterLevel = Runtime.Serialization.Formatters.TypeFilterLevel.Full}
        Return New HttpChannel(props, clientProvider, serverProvider)
    End Function

    ''' <summary>Makes the session's key known to this process's sinks.</summary>
    Public Shared Sub RegisterSession(ByVal sessionId As String)
        SyncLock _sessions
            _sessions(KeyId(sessionId)) = sessionId
        End SyncLock
    End Sub

    ''' <summary>Messages sent to addresses starting with url use these options.</summary>
    Public Shared Sub RegisterEndpoint(ByVal url As String, ByVal security As SecurityOptions, ByVal compression As CompressionOptions, ByVal sessionId As String)
        If security <> SecurityOptions.pSec_None Then RegisterSession(sessionId)
        SyncLock _endpoints
            _endpoints.RemoveAll(Function(e) e.Key = url)
            _endpoints.Add(New KeyValuePair(Of String, Object())(url, New Object() {security, compression, sessionId}))
        End SyncLock
    End Sub

    Friend Shared Function FindEndpoint(ByVal url As String) As Object()
        SyncLock _endpoints
            For Each e In _endpoints
                If url IsNot Nothing AndAlso url.StartsWith(e.Key, StringComparison.OrdinalIgnoreCase) Then Return e.Value
            Next
        End SyncLock
        Return Nothing
    End Function

    Friend Shared Function KeyId(ByVal sessionId As String) As String
        Return BitConverter.ToString(Hash("id:" & sessionId), 0, 8).Replace("-", "")
    End Function

    Private Shared Function Hash(ByVal text As String) As Byte()
        Using sha As SHA256 = SHA256.Create()
            Return sha.ComputeHash(Encoding.UTF8.GetBytes(text))
        End Using
    End Function

    ''' <summary>Compresses and/or encrypts the stream and names what was done in the headers.</summary>
    Friend Shared Function Encode(ByVal data As Stream, ByVal compress As Boolean, ByVal sessionId As String, ByVal headers As ITransportHeaders) As Stream
        Dim bytes As Byte() = ReadAll(data)
        Dim applied As New List(Of String)
        If compress Then
            Using ms As New MemoryStream()
                Using z As New DeflateStream(ms, CompressionLevel.Optimal, True)
                    z.Write(bytes, 0, bytes.Length)
                End Using
                bytes = ms.ToArray()
            End Using
            applied.Add("deflate")
        End If
        If sessionId IsNot Nothing Then
            Using aes As Aes = Aes.Create()
                aes.Key = Hash("enc:" & sessionId)
                aes.GenerateIV()
                Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(bytes, 0, bytes.Length)
                Dim body As Byte() = aes.IV.Concat(cipher).ToArray()
                Using mac As New HMACSHA256(Hash("mac:" & sessionId))
                    bytes = mac.ComputeHash(body).Concat(body).ToArray()
                End Using
            End Using
            applied.Add("aes")
            headers(KeyHeader) = KeyId(sessionId)
        End If
        If applied.Count > 0 Then headers(EncodingHeader) = String.Join(",", applied)
        Return New MemoryStream(bytes)
    End Function

    ''' <summary>Undoes what the headers name; gives the session whose key was used, or Nothing.</summary>
    Friend Shared Function Decode(ByRef data As Stream, ByVal headers As ITransportHeaders) As String
        Dim applied As String = If(headers Is Nothing, Nothing, CStr(headers(EncodingHeader)))
        If data Is Nothing Then Return Nothing
        Dim bytes As Byte() = ReadAll(data)
        ' The stream is read to its end and closed, so the connection it came on is free again.
        data.Close()
        data = New MemoryStream(bytes)
        If String.IsNullOrEmpty(applied) Then Return Nothing
        Dim sessionId As String = Nothing
        If applied.Contains("aes") Then
            SyncLock _sessions
                If Not _sessions.TryGetValue(CStr(headers(KeyHeader)), sessionId) Then Throw New RemotingException("Message signed with an unknown session key.")
            End SyncLock
            Using mac As New HMACSHA256(Hash("mac:" & sessionId))
                Dim body As Byte() = bytes.Skip(32).ToArray()
                If bytes.Length < 48 OrElse Not mac.ComputeHash(body).SequenceEqual(bytes.Take(32)) Then Throw New RemotingException("Message signature does not match.")
                Using aes As Aes = Aes.Create()
                    aes.Key = Hash("enc:" & sessionId)
                    aes.IV = body.Take(16).ToArray()
                    bytes = aes.CreateDecryptor().TransformFinalBlock(body, 16, body.Length - 16)
                End Using
            End Using
        End If
        If applied.Contains("deflate") Then
            Using z As New DeflateStream(New MemoryStream(bytes), CompressionMode.Decompress), ms As New MemoryStream()
                z.CopyTo(ms)
                bytes = ms.ToArray()
            End Using
        End If
        data = New MemoryStream(bytes)
        Return sessionId
    End Function

    Private Shared Function ReadAll(ByVal data As Stream) As Byte()
        Using ms As New MemoryStream()
            data.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function
End Class

Public Class FxBClientSinkProvider
    Implements IClientChannelSinkProvider

    Public Property [Next] As IClientChannelSinkProvider Implements IClientChannelSinkProvider.Next

    Public Function CreateSink(ByVal channel As IChannelSender, ByVal url As String, ByVal remoteChannelData As Object) As IClientChannelSink Implements IClientChannelSinkProvider.CreateSink
        Return New FxBClientSink(Me.Next.CreateSink(channel, url, remoteChannelData), url)
    End Function
End Class

Friend Class FxBClientSink
    Implements IClientChannelSink

    Private ReadOnly _properties As New Hashtable()
    Public ReadOnly Property Properties As IDictionary Implements IChannelSinkBase.Properties
        Get
            Return _properties
        End Get
    End Property

    Private ReadOnly _next As IClientChannelSink
    Private ReadOnly _url As String

    Public Sub New(ByVal nextSink As IClientChannelSink, ByVal url As String)
        _next = nextSink
        _url = url
    End Sub

    Private Function Prepare(ByVal headers As ITransportHeaders, ByVal stream As Stream) As Stream
        Dim options As Object() = FxBChannel.FindEndpoint(_url)
        If options Is Nothing Then Return stream
        Dim secure As Boolean = CType(options(0), SecurityOptions) <> SecurityOptions.pSec_None
        Return FxBChannel.Encode(stream, CType(options(1), CompressionOptions) <> CompressionOptions.pComp_None, If(secure, CStr(options(2)), Nothing), headers)
    End Function

    Public Sub ProcessMessage(ByVal msg As IMessage, ByVal requestHeaders As ITransportHeaders, ByVal requestStream As Stream, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As Stream) Implements IClientChannelSink.ProcessMessage
        requestStream = Prepare(requestHeaders, requestStream)
        _next.ProcessMessage(msg, requestHeaders, requestStream, responseHeaders, responseStream)
        FxBChannel.Decode(responseStream, responseHeaders)
    End Sub

    Public Sub AsyncProcessRequest(ByVal sinkStack As IClientChannelSinkStack, ByVal msg As IMessage, ByVal headers As ITransportHeaders, ByVal stream As Stream) Implements IClientChannelSink.AsyncProcessRequest
        stream = Prepare(headers, stream)
        sinkStack.Push(Me, Nothing)
        _next.AsyncProcessRequest(sinkStack, msg, headers, stream)
    End Sub

    Public Sub AsyncProcessResponse(ByVal sinkStack As IClientResponseChannelSinkStack, ByVal state As Object, ByVal headers As ITransportHeaders, ByVal stream As Stream) Implements IClientChannelSink.AsyncProcessResponse
        FxBChannel.Decode(stream, headers)
        sinkStack.AsyncProcessResponse(headers, stream)
    End Sub

    Public Function GetRequestStream(ByVal msg As IMessage, ByVal headers As ITransportHeaders) As Stream Implements IClientChannelSink.GetRequestStream
        Return Nothing
    End Function

    Public ReadOnly Property NextChannelSink As IClientChannelSink Implements IClientChannelSink.NextChannelSink
        Get
            Return _next
        End Get
    End Property
End Class

Public Class FxBServerSinkProvider
    Implements IServerChannelSinkProvider

    Public Property [Next] As IServerChannelSinkProvider Implements IServerChannelSinkProvider.Next

    Public Function CreateSink(ByVal channel As IChannelReceiver) As IServerChannelSink Implements IServerChannelSinkProvider.CreateSink
        Return New FxBServerSink(Me.Next.CreateSink(channel))
    End Function

    Public Sub GetChannelData(ByVal channelData As IChannelDataStore) Implements IServerChannelSinkProvider.GetChannelData
    End Sub
End Class

Friend Class FxBServerSink
    Implements IServerChannelSink

    Private ReadOnly _properties As New Hashtable()
    Public ReadOnly Property Properties As IDictionary Implements IChannelSinkBase.Properties
        Get
            Return _properties
        End Get
    End Property

    Private ReadOnly _next As IServerChannelSink

    Public Sub New(ByVal nextSink As IServerChannelSink)
        _next = nextSink
    End Sub

    Public Function ProcessMessage(ByVal sinkStack As IServerChannelSinkStack, ByVal requestMsg As IMessage, ByVal requestHeaders As ITransportHeaders, ByVal requestStream As Stream, ByRef responseMsg As IMessage, ByRef responseHeaders As ITransportHeaders, ByRef responseStream As Stream) As ServerProcessing Implements IServerChannelSink.ProcessMessage
        Dim applied As String = CStr(requestHeaders(FxBChannel.EncodingHeader))
        Dim sessionId As String = FxBChannel.Decode(requestStream, requestHeaders)
        Dim state As Object() = {applied, sessionId}
        sinkStack.Push(Me, state)
        Dim result As ServerProcessing = _next.ProcessMessage(sinkStack, requestMsg, requestHeaders, requestStream, responseMsg, responseHeaders, responseStream)
        If result = ServerProcessing.Complete Then
            sinkStack.Pop(Me)
            responseStream = Answer(state, responseHeaders, responseStream)
        End If
        Return result
    End Function

    Private Shared Function Answer(ByVal state As Object(), ByRef headers As ITransportHeaders, ByVal stream As Stream) As Stream
        Dim applied As String = CStr(state(0))
        If String.IsNullOrEmpty(applied) OrElse stream Is Nothing Then Return stream
        If headers Is Nothing Then headers = New TransportHeaders()
        Return FxBChannel.Encode(stream, applied.Contains("deflate"), CStr(state(1)), headers)
    End Function

    Public Sub AsyncProcessResponse(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders, ByVal stream As Stream) Implements IServerChannelSink.AsyncProcessResponse
        stream = Answer(CType(state, Object()), headers, stream)
        sinkStack.AsyncProcessResponse(msg, headers, stream)
    End Sub

    Public Function GetResponseStream(ByVal sinkStack As IServerResponseChannelSinkStack, ByVal state As Object, ByVal msg As IMessage, ByVal headers As ITransportHeaders) As Stream Implements IServerChannelSink.GetResponseStream
        Return Nothing
    End Function

    Public ReadOnly Property NextChannelSink As IServerChannelSink Implements IServerChannelSink.NextChannelSink
        Get
            Return _next
        End Get
    End Property
End Class
