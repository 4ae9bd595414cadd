' Acts as the client side of a remoting link to a trading server. It sends requests to the server:
' reports, deal-flow subscriptions, executions, quotes and statistics. It also takes in the
' server's batched events and server commands. Each incoming batch goes into a per-event-type
' queue under _eventQueueLock and is drained on the scheduler's threads by ProcessEventQueue. That
' method splits the payload into lines and hands each line to the spreads, configuration,
' liquidity-provider or account loaders, raises this class's events, or forwards it to
' CBridgeTrader. RunReport and ProcessEventQueue share _reportResults under _reportLock, using
' Monitor wait and pulse so a waiting report caller wakes when its result arrives. Settings stored
' in _reconnectSettings during attach and subscribe are read back by ConnectedToServer, which
' resubscribes deal flow and sends statistics after each connection.
Imports System.IO
Imports System.Runtime.Remoting
Imports System.Threading
Imports System.Xml
Imports BridgeTraderInterfaces
Imports ElsymLogger
Imports IxroLor
Imports SynchronizerNS

Public Class BTRemotingClient
    Inherits FxBRemotingClient.FxBRemotingClient
    Implements IBTRemotingClient
    Implements IAccountInfoList

#Region "Event Subscriptions..."
    Private Const ExpiredSession As String = "expired_session"
    Private Const MarkToMarketDone As String = "mark_to_market_done"
    Private Const MarginUpdateComplete As String = "margin_update_complete"
    Private Const SubscribedFlag As String = "subscribed"
    Private Const SubscribedDealflow As String = "subsribed_dealflow"
    Private Const SendFullSpreads As String = "send_full_spreads"
    Private Const SendNewConfigXml As String = "send_new_config_xml"
    Private Const ResendConfigurationConfig As String = "resend_configuration_config"
    Private Const MinimumDatetime As String = "minimum_datetime"
    ''' <summary>
    ''' Seconds between server clock refreshes in ServerTime; 300 means the server is asked again at
    ''' most every five minutes while subscribed.
    ''' </summary>
    Private Const SyncIntervalSeconds As Integer = 300

    ''' <summary>
    ''' Sentinel meaning no server time has been taken yet; ServerTime compares both clock fields
    ''' against it.
    ''' </summary>
    Private Const UnknownServerTime As Date = #1/1/2000#

    Public Event DealCreated As DealCreatedEventHandler Implements IBTRemotingClient.DealCreated
    Public Event PersonMarginUpdate As PersonMarginUpdateEventHandler Implements IBTRemotingClient.PersonMarginUpdate

    ''' <summary>
    ''' Runs event-queue draining and server-command handling off the thread that delivered the
    ''' callback; Dispose shuts it down first.
    ''' </summary>
    Private _schedulers As FxBThreadPoolScheduler
    ''' <summary>
    ''' Created lazily in AttachClientToServer; the ReconnectSetting setter silently does nothing
    ''' while this is Nothing, and Dispose or ConnectedToServer can set it back to Nothing.
    ''' </summary>
    Private _reconnectSettings As Hashtable
    ''' <summary>
    ''' Last clock value read from the server, paired with the local UTC instant in
    ''' _serverTimeTakenAt so ServerTime can extrapolate between refreshes.
    ''' </summary>
    Private _serverTime As Date = UnknownServerTime
    Private _serverTimeTakenAt As Date = UnknownServerTime
    Private _bridgeTrader As CBridgeTrader
    Private _liquidityProviders As CLiquidityProviders = New CLiquidityProviders
    Private _configuration As CConfiguration
    Private _configurationLoaded As Boolean
    Private _accountInfo As CAccountInfoList = New CAccountInfoList
    Private _spreads As CSpreads
    ''' <summary>
    ''' Starts at Date.MinValue so the first ConnectedToServer sees a huge elapsed time and tries to
    ''' send statistics right away.
    ''' </summary>
    Private _lastStatsReport As Date = Date.MinValue
    ''' <summary>
    ''' Report payloads keyed by report key; filled by be_fix_string lines in ProcessEventQueue and
    ''' removed by RunReport once read. Access only under _reportLock, which is also the Monitor
    ''' object that RunReport waits on.
    ''' </summary>
    Private _reportResults As New Dictionary(Of String, String)
    Private _reportLock As Object = New Object
    ''' <summary>
    ''' One FIFO queue per event type, so items of one type keep their order while different types
    ''' drain independently; guarded by _eventQueueLock.
    ''' </summary>
    Private _eventQueues As New Dictionary(Of fxbEventType, Queue(Of fxbServerEventItem))
    Private _eventQueueLock As Object = New Object
    ''' <summary>
    ''' Optional injected server proxy; while it is Nothing, BTServer falls back to the base class's
    ''' proxy.
    ''' </summary>
    Private _server As IBTRemotingServer = Nothing

    ''' <summary>
    ''' Builds the configuration and spreads holders with a back-reference to this client, and
    ''' creates the scheduler that later runs queued work.
    ''' </summary>
    Public Sub New(ByRef bridgeTrader As CBridgeTrader)
        _bridgeTrader = bridgeTrader
        _configuration = New CConfiguration(Me, bridgeTrader)
        _spreads = New CSpreads(Me)
        _schedulers = New FxBThreadPoolScheduler(New ElsymLogger.StatFactory)
    End Sub

    ''' <summary>
    ''' Yields Nothing when no bridge trader is attached, for example after Dispose, so SendStats
    ''' and ConnectedToServer check it before use.
    ''' </summary>
    Private ReadOnly Property FXBStats() As CFXBStats
        Get
            If _bridgeTrader Is Nothing Then
                Return Nothing
            End If

            Return _bridgeTrader.Stats
        End Get
    End Property

    Private Sub SetServer(ByRef server As IBTRemotingServer)
        _server = server
    End Sub

    ''' <summary>
    ''' Every server call goes through here, so an injected proxy from SetServer takes precedence
    ''' over the base connection's proxy.
    ''' </summary>
    Private Function BTServer() As IBTRemotingServer
        If _server Is Nothing Then
            Return DirectCast(MyBase.fxbRemotingServer(), IBTRemotingServer)
        End If

        Return _server
    End Function

    ''' <summary>
    ''' Estimates the current server time as the last server reading plus the local time elapsed
    ''' since it was taken. Example: the server reported 12:00:00 when local UTC was 11:59:58; 90
    ''' seconds later, local is 12:01:28 and the result is 12:01:30. When not subscribed, no refresh
    ''' happens, and the stale snapshot keeps being extrapolated.
    ''' </summary>
    Friend Function ServerTime() As Date
        Dim currentTime As Date
        Dim elapsed As TimeSpan

        If Subscribed Then
            'Take the server time when it is still unknown, then refresh it periodically
            If _serverTime.Equals(UnknownServerTime) OrElse DateTime.UtcNow.Subtract(_serverTimeTakenAt).TotalSeconds >= SyncIntervalSeconds Then
                _serverTime = BTServer().ServerDateTime()
                _serverTimeTakenAt = DateTime.UtcNow
                WriteSessionLog("" & _serverTime.ToString(""))
            End If
        End If

        ' With no reading ever taken, local UTC is the best available estimate.
        If _serverTime.Equals(UnknownServerTime) Then
            Return DateTime.UtcNow
        End If

        currentTime = DateTime.UtcNow
        elapsed = currentTime.Subtract(_serverTimeTakenAt)
        Return _serverTime.AddMilliseconds(elapsed.TotalMilliseconds)
    End Function

    Public Function GetConfiguration(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String) As String Implements IBTRemotingClient.GetConfiguration
        Return _configuration.GetConfiguration(AccountNumber, Symbol, Category, Tag)
    End Function

    Public ReadOnly Property AccountInfo() As CAccountInfoList
        Get
            Return _accountInfo
        End Get
    End Property

    Public Function GetAccounts() As Hashtable Implements IAccountInfoList.GetAccounts
        Return _accountInfo.GetAccounts()
    End Function

#End Region

#Region "Send requests to BridgeTrader"

#Region "Reports etc"

    ''' <summary>
    ''' Asks the server to run the report asynchronously and blocks until ProcessEventQueue stores
    ''' the result under the returned key. If the async call throws or the wait times out, it falls
    ''' back to a blocking synchronous call. If the async call succeeded but no session is logged
    ''' in, the result is empty and the synchronous fallback is not attempted.
    ''' </summary>
    Function RunReport(ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String Implements IBTRemotingClient.RunReport

        Dim sessionId As String = ""
        Dim strResult As String = ""

        Dim dateReportStartTime As DateTime
        Dim dateReportFinishTime As DateTime
        Dim timeDifference As TimeSpan

        Dim flagAttempted As Boolean = True

        ' The lock is held across the request and the wait; Monitor.Wait releases it while
        ' sleeping, which lets ProcessEventQueue add the result and pulse.
        SyncLock _reportLock

            Try
                sessionId = BTServer().RunReportAsync(Me.SessionID, reportName, personNumber, referenceDate, dateCoverage, reportFormat)
            Catch eException As Exception
                WriteExceptionEntry("", eException, LogLevel.Debug)
                flagAttempted = False
            End Try

            If IsSessionLoggedIn Then
                If flagAttempted And sessionId.Length > 0 Then

                    ' This is a loop because PulseAll wakes every waiting report caller for any
                    ' arriving result, so each caller must re-check for its own key.
                    While Not _reportResults.ContainsKey(sessionId)

                        If Not IsSessionLoggedIn Then
                            Exit While
                        End If

                        dateReportStartTime = DateTime.UtcNow

                        ' The wait is bounded by TimeoutReports in milliseconds, and a pulse from
                        ' DisconnectAndReleaseWaiters also ends it early so the logged-in check
                        ' above can stop the loop.
                        Monitor.Wait(_reportLock, DirectCast(_bridgeTrader, IBridgeTrader).TimeoutReports)

                        dateReportFinishTime = DateTime.UtcNow

                        timeDifference = dateReportFinishTime.Subtract(dateReportStartTime)

                        ' Each wait is timed on its own. Example: with a 30000 ms timeout, a pulse
                        ' for another report after 20000 ms starts a fresh 30000 ms wait, so total
                        ' waiting can exceed the timeout when unrelated results keep arriving.
                        If timeDifference.TotalMilliseconds >= DirectCast(_bridgeTrader, IBridgeTrader).TimeoutReports Then
                            flagAttempted = False
                            Exit While
                        End If
                    End While

                    ' Removing the entry after reading keeps the dictionary from growing with
                    ' results that were already delivered.
                    If _reportResults.ContainsKey(sessionId) Then
                        strResult = _reportResults.Item(sessionId)
                        _reportResults.Remove(sessionId)
                    End If
                End If
            End If

        End SyncLock

        ' The fallback runs outside the lock so a slow synchronous report does not block result
        ' delivery to other waiting callers; a RemotingException is retried once with the same
        ' call.
        If flagAttempted = False Then
            Try
                WriteSessionLog("" & flagAttempted & "" & sessionId & "")

                strResult = BTServer().RunReport(Me.SessionID, reportName, personNumber, referenceDate, dateCoverage, reportFormat)
            Catch ex As RemotingException
                WriteSessionLog("")
                strResult = BTServer().RunReport(Me.SessionID, reportName, personNumber, referenceDate, dateCoverage, reportFormat)
            Catch eException As Exception
                WriteExceptionEntry("", eException, LogLevel.Debug)
                strResult = ""
            End Try
        End If

        Return strResult

    End Function

    ''' <summary>
    ''' True while the bridge trader holds a non-empty session id; RunReport uses it to decide
    ''' whether waiting for an async result is worthwhile.
    ''' </summary>
    Private ReadOnly Property IsSessionLoggedIn() As Boolean
        Get
            Return String.IsNullOrEmpty(DirectCast(_bridgeTrader, IBridgeTrader).SessionID) = False
        End Get
    End Property

    Public Function GetConfigRows(ByVal tag As String) As List(Of CConfiguration.CConfigurationRow)
        Return _configuration.GetConfigRows(tag)
    End Function

#End Region

#End Region

#Region "Callbacks"

#Region "Dealflow"

    ''' <summary>
    ''' Attaches the callback to the server, first with a settings table, then, only on a
    ''' RemotingException, through the overload without settings. Any other exception type skips the
    ''' retry. A reconnect flag is recorded only when one of the attempts succeeds.
    ''' </summary>
    Protected Overrides Sub AttachClientToServer()
        Dim attachSettings As Hashtable
        Dim attachException As Exception = Nothing

        ' Created here rather than in the constructor, so reconnect bookkeeping starts only once a
        ' connection has been attached.
        If _reconnectSettings Is Nothing Then
            _reconnectSettings = New Hashtable
        End If

        attachSettings = New Hashtable
        attachSettings("") = ""
        attachSettings("") = ""
        attachSettings("") = ""

        Try
            WriteSessionLog("")
            BTServer().AttachClient(SessionID, ClientCallbackName, attachSettings)
        Catch ex As Exception
            WriteExceptionEntry("", ex, LogLevel.Debug)
            attachException = ex
        End Try

        ' Only remoting failures are retried, and the retry clears the earlier error so that its
        ' own outcome alone decides the flag below.
        If attachException IsNot Nothing AndAlso TypeOf attachException Is RemotingException Then
            Try
                attachException = Nothing

                WriteSessionLog("")

                BTServer().AttachClient(SessionID, ClientCallbackName)
            Catch ex As Exception
                WriteExceptionEntry("", ex, LogLevel.Debug)
                attachException = ex
            End Try
        End If

        If attachException Is Nothing Then
            ReconnectSetting("") = True
        End If
    End Sub

    ''' <summary>
    ''' Stores the settings as a reconnect setting before calling the server, so ConnectedToServer
    ''' can resubscribe with them even if this call fails. A RemotingException triggers the overload
    ''' without a session id. Other failures are logged and not rethrown. The Finally logs the delay
    ''' from the ServerTime taken on entry.
    ''' </summary>
    Public Sub SubscribeDealFlow(ByVal settings As Hashtable) Implements IBTRemotingClient.SubscribeDealFlow
        Dim startTime As Date = ServerTime()

        If Not Subscribed Then Exit Sub

        Try
            Try
                ReconnectSetting("") = settings

                Try
                    BTServer().SubscribeDealFlow(SessionID, settings)
                Catch ex As RemotingException
                    WriteSessionLog("")
                    BTServer().SubscribeDealFlow(settings)
                End Try

            Catch ex As Exception
                WriteExceptionEntry("", ex, LogLevel.Debug)
            End Try
        Finally
            WriteSessionLog("" & SessionID & "" & timeDelay(startTime))
        End Try

    End Sub

    ''' <summary>
    ''' Removes the reconnect setting before calling the server, so a later reconnect does not
    ''' resubscribe even when the unsubscribe call itself fails; errors are logged, not rethrown.
    ''' </summary>
    Public Sub UnsubscribeDealFlow() Implements IBTRemotingClient.UnsubscribeDealFlow
        Dim startTime As Date = ServerTime()

        If Not Subscribed Then Exit Sub
        Try

            Try
                RemoveReconnectSetting("")
                Try
                    BTServer().UnsubscribeDealFlow(SessionID)
                Catch ex As RemotingException
                    WriteExceptionEntry("", ex, LogLevel.Debug)
                    BTServer().UnsubscribeDealFlow()
                End Try
            Catch eException As Exception
                WriteExceptionEntry("", eException, LogLevel.Debug)
            End Try
        Finally
            WriteSessionLog("" & SessionID & "" & timeDelay(startTime))
        End Try
    End Sub

    ''' <summary>
    ''' Makes a remote round trip on every read, and returns False without contacting the server
    ''' when not subscribed.
    ''' </summary>
    Public ReadOnly Property DealFlowSubscribed() As Boolean Implements IBTRemotingClient.DealFlowSubscribed
        Get
            If Not Subscribed Then
                Return False
            End If

            Return BTServer().DealFlowSubscribed(SessionID)
        End Get
    End Property

#End Region

#Region "Batch updates"

    ''' <summary>
    ''' Public entry that feeds an item through the same queueing path the base class uses for
    ''' server callbacks.
    ''' </summary>
    Public Sub FireBatchUpdateEvent(ByVal eventItem As Object)
        HandleBatchUpdateEvent(eventItem)
    End Sub

    ''' <summary>
    ''' Queues a server event for its type and schedules ProcessEventQueue. eventItem must be an
    ''' fxbServerEventItem, or the cast throws.
    ''' </summary>
    Protected Overrides Sub HandleBatchUpdateEvent(ByVal eventItem As Object)
        Dim queueCount As Integer

        Dim batchItem As fxbServerEventItem = DirectCast(eventItem, fxbServerEventItem)
        Dim queue As Queue(Of fxbServerEventItem)

        queueCount = 0

        SyncLock _eventQueueLock
            queue = Nothing

            ' Queues are created on first use of each event type and are never removed.
            If _eventQueues.TryGetValue(batchItem.eventType, queue) = False Then
                queue = New Queue(Of fxbServerEventItem)
                _eventQueues.Item(batchItem.eventType) = queue
            End If

            If queue Is Nothing Then Exit Sub

            ' These types carry complete state, so older pending items are dropped and only the
            ' newest is applied. Other types, such as deals, executions and messages, are queued
            ' and applied in order.
            If batchItem.eventType = fxbEventType.account_info Or batchItem.eventType = fxbEventType.configuration Or batchItem.eventType = fxbEventType.liquidity_providers Or batchItem.eventType = fxbEventType.spreads Then
                queue.Clear()
            End If

            queue.Enqueue(batchItem)
            queueCount = queue.Count

            ' Scheduling happens for every enqueued item, yet one ProcessEventQueue pass drains
            ' everything queued so far, so later work items can find an empty queue and return at
            ' once.
            _schedulers.QueueUserWorkItem("", batchItem.eventType.ToString(), AddressOf ProcessEventQueue, New EventQueueKey(batchItem.eventType), True)
        End SyncLock

        ' Logging happens after the lock is released, so slow logging does not delay other
        ' producers.
        WriteSessionLog("" & Left(batchItem.eventType.ToString(), 3) & "" & queueCount & "", LogLevel.Debug)
    End Sub

    ''' <summary>
    ''' Carries the event type as scheduler state so ProcessEventQueue knows which queue to drain.
    ''' </summary>
    Private Class EventQueueKey

        Public ReadOnly EventType As fxbEventType

        Public Sub New(ByVal eventType As fxbEventType)
            Me.EventType = eventType
        End Sub

    End Class

    ''' <summary>
    ''' Drains one event type's queue. Each item is dequeued under the lock but processed outside
    ''' it, so producers are not blocked during slow handlers. The loop continues while items
    ''' remained at the last dequeue, and remaining starts at 1 only to enter the loop.
    ''' </summary>
    Private Sub ProcessEventQueue(ByVal state As Object)
        Dim benchmark As Benchmarker
        Dim remaining As Integer
        Dim eventItem As fxbServerEventItem
        Dim dataLength As Integer
        Dim reconnectConfiguration As Hashtable
        Dim executionOrders As IOrders
        Dim deserializationException As Exception
        Dim executionStatus As ExecutionStatusEventArgs
        Dim failedResult As IOrderResult
        Dim unknownResults As List(Of IOrderResult)
        Dim quoteOrders As IOrders
        Dim quoteResponse As QuoteResponseEventArgs
        Dim separatorIndex As Integer
        Dim reportKey As String

        Dim queueKey As EventQueueKey = DirectCast(state, EventQueueKey)
        Dim queue As Queue(Of fxbServerEventItem)

        benchmark = New Benchmarker
        remaining = 1
        queue = Nothing

        While remaining > 0

            Try
                SyncLock _eventQueueLock

                    'Exit if nothing to process
                    If Not _eventQueues.TryGetValue(queueKey.EventType, queue) Then Return

                    ' An empty queue is normal when an earlier work item already drained it.
                    If queue.Count = 0 Then Return

                    eventItem = queue.Dequeue()
                    ' Items enqueued after this count are still processed, either by a later turn
                    ' of this loop or by the work item scheduled for them.
                    remaining = queue.Count

                End SyncLock

                ' A payload can carry several records; each line is handled on its own with the
                ' item's event type.
                Dim lines() As String = Split(eventItem.strData, "")

                For lineIndex As Integer = 0 To lines.Length - 1

                    Dim line As String = lines(lineIndex)

                    benchmark.Mark("")

                    'Handle each line of event content
                    Select Case eventItem.eventType

                        Case fxbEventType.deal_created
                            ' If a reconnect settings table is stored, the current ServerTime is
                            ' written into it before the deal is raised, so a resubscription after
                            ' reconnect carries the time of the latest deal seen.
                            reconnectConfiguration = TryCast(ReconnectSetting(""), Hashtable)

                            If reconnectConfiguration IsNot Nothing Then
                                reconnectConfiguration("") = ServerTime()
                                ReconnectSetting("") = reconnectConfiguration
                            End If

                            ' Handlers run on the scheduler thread, not on any UI thread.
                            RaiseEvent DealCreated(line)

                        Case fxbEventType.spreads
                            LoadSpreads(line)

                        Case fxbEventType.message
                            Try
                                ' Display failures are logged and swallowed, so the remaining
                                ' lines of the batch are still processed.
                                _bridgeTrader.ShowServerMessage(line, "", "", "", "")
                            Catch ex As Exception
                                WriteSessionLog("")
                                WriteExceptionEntry("", ex, LogLevel.Debug)
                            End Try

                        Case fxbEventType.configuration
                            ' With several lines, the flag reflects only the last configuration
                            ' line loaded.
                            _configurationLoaded = LoadConfiguration(line, True)

                        Case fxbEventType.file_data
                            ' Each line is base64-decoded and written to the same path under
                            ' AppDataPath, so the last line wins. Invalid base64 throws into the
                            ' outer catch, which stops this pass.
                            Dim fileData As Byte() = Convert.FromBase64String(line)
                            File.WriteAllBytes(_bridgeTrader.AppDataPath() & "", fileData)

                        Case fxbEventType.liquidity_providers
                            LoadLiquidityProviders(line)

                        Case fxbEventType.account_info
                            LoadAccountInfo(line)

                        Case fxbEventType.executions
                            ' A deserialization failure still produces a notification: Orders is
                            ' Nothing and UnknownResults holds one result carrying the exception
                            ' message, so the bridge trader always hears about the execution
                            ' batch.
                            executionOrders = New COrders()
                            deserializationException = Nothing

                            Try
                                executionOrders = CType(DirectCast(executionOrders, COrders).Deserialize(line), IOrders)
                            Catch ex As Exception
                                WriteExceptionEntry("", ex, LogLevel.Debug)
                                executionOrders = Nothing
                                deserializationException = ex
                            End Try

                            executionStatus = New ExecutionStatusEventArgs()
                            executionStatus.Orders = executionOrders

                            If executionOrders Is Nothing Then
                                failedResult = New COrderResult()
                                DirectCast(failedResult, COrderResult).SetExceptionMessage(deserializationException.Message)

                                unknownResults = New List(Of IOrderResult)
                                unknownResults.Add(failedResult)

                                executionStatus.UnknownResults = unknownResults
                            Else
                                executionStatus.UnknownResults = executionOrders.UnknownResults
                            End If

                            _bridgeTrader.ReTranslateEventArgs(executionStatus.Orders, executionStatus.UnknownResults)

                        ' Unlike executions, a quote response that fails to deserialize is logged
                        ' and dropped without any event.
                        Case fxbEventType.oi
                            quoteOrders = New COrders()

                            Try
                                quoteOrders = CType(DirectCast(quoteOrders, COrders).Deserialize(line), IOrders)
                            Catch ex As Exception
                                WriteExceptionEntry("", ex, LogLevel.Debug)
                                quoteOrders = Nothing
                            End Try

                            quoteResponse = New QuoteResponseEventArgs()

                            If quoteOrders IsNot Nothing Then
                                quoteResponse.Orders = quoteOrders
                                _bridgeTrader.OnQuoteResponse(quoteResponse)
                            End If

                        Case fxbEventType.oq_cancel
                            ' Empty lines are skipped, and deserialization failures are logged
                            ' along with the offending line.
                            If Not String.IsNullOrEmpty(line) Then
                                Try
                                    Dim requestStatus As QuoteRequestStatusEventArgs = CType(modBridgeTraderHelper.DeserializeDataContract(line, GetType(QuoteRequestStatusEventArgs)), QuoteRequestStatusEventArgs)
                                    _bridgeTrader.OnQuoteRequestStatus(requestStatus)
                                Catch exSerialization As Exception
                                    WriteExceptionEntry("" & line & "", exSerialization, LogLevel.Debug)
                                End Try
                            End If

                        Case fxbEventType.be_fix_string
                            ' A line is a report key, a separator and a payload. Requiring an
                            ' index above 0 rejects lines with no separator or an empty key.
                            ' Example: with the separator at index 3, the key is characters 0 to 2
                            ' and the payload starts at index 4.
                            separatorIndex = line.IndexOf("")
                            If separatorIndex > 0 Then

                                reportKey = line.Substring(0, separatorIndex)

                                SyncLock _reportLock

                                    ' A repeated key replaces the stored result instead of making
                                    ' Add throw.
                                    If _reportResults.ContainsKey(reportKey) Then _reportResults.Remove(reportKey)

                                    _reportResults.Add(reportKey, line.Substring(separatorIndex + 1))

                                    ' Wakes every RunReport waiter; each one re-checks for its own
                                    ' key.
                                    Monitor.PulseAll(_reportLock)

                                End SyncLock

                            Else
                                WriteSessionLog("")
                            End If

                    End Select

                    benchmark.Mark("")

                Next lineIndex

            Catch eException As Exception
                ' Wrapping and rethrowing ends this pass; items still in the queue wait for the
                ' next scheduled work item.
                Throw New Exception("", eException)
            End Try

            ' -1 marks an item with no data in the log line.
            dataLength = -1

            If eventItem.strData IsNot Nothing Then
                dataLength = eventItem.strData.Length
            End If

            WriteSessionLog("" & Left(eventItem.eventType.ToString(), 3) & "" & dataLength.ToString() & "" & benchmark.AllTagStats(), LogLevel.Debug)
        End While
    End Sub

#End Region

#Region "Loads"

    ''' <summary>
    ''' Replaces spreads from XML, then notifies listeners. Unlike the other loaders, exceptions are
    ''' not caught here and reach the caller, such as ProcessEventQueue's wrapper.
    ''' </summary>
    Public Sub LoadSpreads(ByVal SpreadData As String) Implements IBTRemotingClient.LoadSpreads

        _spreads.ImportXML(SpreadData)

        RaiseEvent SpreadsEvent()
    End Sub

    Public Event SpreadsEvent As SpreadsEventHandler Implements IBTRemotingClient.SpreadsEvent
    Public Event ServerEvent As ServerEventHandler Implements IBTRemotingClient.ServerEvent
    Public Event LPConfigurationEvent As LPConfigurationEventHandler Implements IBTRemotingClient.LPConfigurationEvent
    Public Event AccountUpdateEvent As AccountUpdateEventHandler Implements IBTRemotingClient.AccountUpdateEvent
    Public Event ConfigurationEvent As ConfigurationEventHandler Implements IBTRemotingClient.ConfigurationEvent

    ''' <summary>
    ''' Returns False for Nothing without raising an event. Otherwise it wraps the text in an
    ''' XmlReader, delegates to the reader overload, and disposes the XmlReader before the
    ''' StringReader it reads from.
    ''' </summary>
    Public Function LoadAccountInfo(ByVal AccountData As String) As Boolean Implements IBTRemotingClient.LoadAccountInfo

        Dim flagLoaded As Boolean

        flagLoaded = True

        If AccountData Is Nothing Then
            flagLoaded = False
            Return flagLoaded
        End If

        Dim stringReader As New StringReader(AccountData)

        Try
            Dim xmlReader As XmlReader = XmlReader.Create(stringReader)

            Try
                flagLoaded = LoadAccountInfo(xmlReader)
            Finally
                If xmlReader Is Nothing = False Then
                    xmlReader.Dispose()
                End If
            End Try

        Finally
            If stringReader Is Nothing = False Then
                stringReader.Dispose()
            End If
        End Try

        Return flagLoaded

    End Function

    ''' <summary>
    ''' Exceptions are logged and give False. AccountUpdateEvent fires whenever ReadAccounts
    ''' returns, even if it returned False.
    ''' </summary>
    Public Function LoadAccountInfo(ByVal AccountReader As XmlReader) As Boolean Implements IBTRemotingClient.LoadAccountInfo

        Dim flagLoaded As Boolean = False

        Try
            flagLoaded = _accountInfo.ReadAccounts(AccountReader)

            RaiseEvent AccountUpdateEvent()
        Catch eException As Exception
            WriteSessionLog("")
            WriteExceptionEntry("", eException, LogLevel.Debug)
        End Try

        Return flagLoaded

    End Function

    ''' <summary>
    ''' Same pattern as the account loader: exceptions are logged and give False, and the event
    ''' fires only when loading did not throw.
    ''' </summary>
    Public Function LoadLiquidityProviders(ByVal LPData As String) As Boolean Implements IBTRemotingClient.LoadLiquidityProviders

        Dim loaded As Boolean = False

        Try

            loaded = _liquidityProviders.LoadLiquidityProviders(LPData)

            RaiseEvent LPConfigurationEvent()

        Catch eException As Exception
            WriteSessionLog("")
            WriteExceptionEntry("", eException, LogLevel.Debug)
        End Try

        Return loaded

    End Function

#End Region

#Region "Configuration messages"
    ''' <summary>
    ''' String entry point: returns False for Nothing, otherwise parses through an XmlReader and
    ''' disposes both readers in reverse order of creation.
    ''' </summary>
    Public Function LoadConfiguration(ByVal ConfigurationData As String, ByVal checkCalendarVersion As Boolean) As Boolean Implements IBTRemotingClient.LoadConfiguration

        Dim flagLoaded As Boolean = False

        If ConfigurationData Is Nothing Then
            flagLoaded = False
            Return flagLoaded
        End If

        Dim stringReader As New StringReader(ConfigurationData)

        Try
            Dim xmlReader As XmlReader = XmlReader.Create(stringReader)

            Try
                flagLoaded = LoadConfiguration(xmlReader, checkCalendarVersion)
            Finally
                If xmlReader Is Nothing = False Then
                    xmlReader.Dispose()
                End If
            End Try

        Finally
            If stringReader Is Nothing = False Then
                stringReader.Dispose()
            End If
        End Try

        Return flagLoaded

    End Function

    ''' <summary>
    ''' Interface overload; the export XML cache is not built.
    ''' </summary>
    Public Function LoadConfiguration(ByVal ConfigurationReader As XmlReader, ByVal checkCalendarVersion As Boolean) As Boolean Implements IBTRemotingClient.LoadConfiguration
        Return LoadConfiguration(ConfigurationReader, checkCalendarVersion, False)
    End Function

    ''' <summary>
    ''' Loads the configuration, then, if asked, reads the user's calendar version setting. When it
    ''' differs from the loaded one, the new version is recorded and the server is asked to act via
    ''' CheckCalendarVersion. A failure in the version step is only logged, so the load result
    ''' stands and ConfigurationEvent still fires.
    ''' </summary>
    Public Function LoadConfiguration(ByVal ConfigurationReader As XmlReader, ByVal checkCalendarVersion As Boolean, ByVal createExportXMLCache As Boolean) As Boolean

        Dim flagLoaded As Boolean = False
        Dim newVersion As Version = Nothing

        Try
            flagLoaded = _configuration.Load(ConfigurationReader, createExportXMLCache)

            If _bridgeTrader IsNot Nothing Then

                If checkCalendarVersion Then
                    Try
                        Dim csCalendarVersion As String = _configuration.GetConfigurationString(CInt(DirectCast(_bridgeTrader, IBridgeTrader).UserID), Nothing, "", "", "")

                        If String.IsNullOrEmpty(csCalendarVersion) = False Then
                            newVersion = New Version(csCalendarVersion)

                            ' Example: loaded 1.2 and configured 1.3 differ, so 1.3 becomes the
                            ' loaded version and the check runs; an equal version skips the check.
                            If _bridgeTrader.LoadedCalendarVersion Is Nothing OrElse newVersion <> _bridgeTrader.LoadedCalendarVersion Then
                                _bridgeTrader.LoadedCalendarVersion = newVersion
                                Me.CheckCalendarVersion()
                            End If

                        End If

                    Catch ex As Exception
                        WriteExceptionEntry("", ex, LogLevel.Debug)
                    End Try

                End If
            End If

            RaiseEvent ConfigurationEvent()

        Catch eException As Exception
            WriteSessionLog("")
            WriteExceptionEntry("", eException, LogLevel.Debug)
        End Try

        Return flagLoaded

    End Function

    ''' <summary>
    ''' Compares the loaded calendar version with the bridge trader's CalendarVersion. Only when the
    ''' loaded one is older is an instruction sent to the server; a newer loaded version is just
    ''' logged. Example: loaded 1.2 and CalendarVersion 1.3 send the instruction; 1.4 against 1.3
    ''' only logs. Nothing happens if either version is Nothing.
    ''' </summary>
    Friend Sub CheckCalendarVersion()
        Dim instruction As Hashtable

        If _bridgeTrader IsNot Nothing Then

            If _bridgeTrader.LoadedCalendarVersion IsNot Nothing AndAlso _bridgeTrader.CalendarVersion IsNot Nothing Then
                If _bridgeTrader.LoadedCalendarVersion < _bridgeTrader.CalendarVersion Then

                    WriteSessionLog("" & _bridgeTrader.LoadedCalendarVersion.ToString() & "", LogLevel.Debug)

                    instruction = New Hashtable()
                    instruction("") = ""

                    BTServer().SendInstruction(SessionID, instruction)
                ElseIf _bridgeTrader.LoadedCalendarVersion > _bridgeTrader.CalendarVersion Then
                    WriteSessionLog("" & _bridgeTrader.LoadedCalendarVersion.ToString() & "", LogLevel.Debug)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Hands the command to the scheduler so the server's callback thread returns at once; the
    ''' command runs later in HandleServerCommandWork.
    ''' </summary>
    Protected Overrides Sub HandleServerCommand(ByVal strCommand As String)

        _schedulers.QueueUserWorkItem("", "", AddressOf HandleServerCommandWork, strCommand, False)
        WriteSessionLog("" & strCommand & "", LogLevel.Debug)

    End Sub

    ''' <summary>
    ''' Dispatches a command by matching its text; unmatched commands are ignored.
    ''' </summary>
    Private Sub HandleServerCommandWork(ByVal state As Object)

        Dim command As String = CStr(state)

        If command.Equals("") Then
            WriteSessionLog("")
            Thread.Sleep(500)

            ' Disconnecting and releasing report waiters before CloseApp is raised means blocked
            ' RunReport callers wake instead of running out their timeout while the app closes.
            DisconnectAndReleaseWaiters()

            RaiseEvent ServerEvent(BridgeTraderServerEvents.CloseApp)
        ElseIf command.Equals("") Then
            RaiseEvent ServerEvent(BridgeTraderServerEvents.RestartApp)
        ElseIf command.StartsWith("") Then

            'Command can either be just the event name, or the event name and parameters
            Dim parameter As Integer = -1
            ' Parameters follow a semicolon. Example: a command ending in ";42" raises
            ' PersonMarginUpdate(42). A missing, non-numeric or non-positive parameter raises
            ' nothing, and tokens after the second are ignored.
            Dim tokens As String() = command.Split(New Char() {";"c})

            If tokens.Length > 1 Then
                If Integer.TryParse(tokens(1), parameter) Then
                    If parameter > 0 Then
                        RaiseEvent PersonMarginUpdate(parameter)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' After disconnecting, PulseAll wakes every RunReport waiter so each re-evaluates its loop
    ''' instead of waiting for the full timeout.
    ''' </summary>
    Friend Sub DisconnectAndReleaseWaiters()
        Disconnect()

        SyncLock _reportLock
            WriteSessionLog("", LogLevel.Debug)
            Monitor.PulseAll(_reportLock)
        End SyncLock
    End Sub

#End Region

    ''' <summary>
    ''' Thread-safe access to the reconnect table through its SyncRoot. A missing key or a Nothing
    ''' table reads as Nothing, and writes are dropped while the table is Nothing.
    ''' </summary>
    Private Property ReconnectSetting(ByVal key As String) As Object
        Get
            Dim settingValue As Object = Nothing

            If _reconnectSettings IsNot Nothing Then
                SyncLock _reconnectSettings.SyncRoot
                    If _reconnectSettings.ContainsKey(key) Then settingValue = _reconnectSettings.Item(key)
                End SyncLock
            End If

            Return settingValue
        End Get
        Set(ByVal value As Object)
            If _reconnectSettings IsNot Nothing Then
                SyncLock _reconnectSettings.SyncRoot
                    _reconnectSettings.Item(key) = value
                End SyncLock
            End If
        End Set
    End Property

    ''' <summary>
    ''' Removal is locked like the other accessors, and any exception from it is swallowed.
    ''' </summary>
    Private Sub RemoveReconnectSetting(ByVal key As String)
        If _reconnectSettings IsNot Nothing Then
            SyncLock _reconnectSettings.SyncRoot
                Try
                    _reconnectSettings.Remove(key)
                Catch ex As Exception
                End Try
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Stops the scheduler first so no further queued work starts. It then clears reconnect
    ''' settings so nothing resubscribes, disconnects, and finally drops the helper references.
    ''' FXBStats yields Nothing afterwards.
    ''' </summary>
    Public Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then

            If _schedulers IsNot Nothing Then
                _schedulers.Dispose()
            End If
            _reconnectSettings = Nothing

            WriteSessionLog("")

            WriteSessionLog("")
            Try
                Disconnect()
            Catch eException As Exception
                WriteExceptionEntry("", eException, LogLevel.Debug)
            End Try

            _configuration = Nothing

            _bridgeTrader = Nothing
            _spreads = Nothing
            _liquidityProviders = Nothing
            _accountInfo = Nothing
        End If

        MyBase.Dispose(disposing)
    End Sub

#End Region

    Public ReadOnly Property LPs() As ILiquidityProviders Implements IBTRemotingClient.LPs
        Get
            Return _liquidityProviders
        End Get
    End Property

    Public Function LiquidityProviders() As Hashtable Implements IBTRemotingClient.LiquidityProviders
        Return _liquidityProviders.GetLiquidityProviders()
    End Function

    Public Function Configuration() As IConfiguration Implements IBTRemotingClient.Configuration

        Return _configuration

    End Function

    ''' <summary>
    ''' Reports False whenever not subscribed, whatever the last configuration load returned.
    ''' </summary>
    Private ReadOnly Property ConfigurationLoaded() As Boolean Implements IBTRemotingClient.ConfigurationLoaded
        Get
            If Not Subscribed Then Return False

            Return _configurationLoaded
        End Get
    End Property

#Region "sup_requests"

    ''' <summary>
    ''' Orders must be a COrders, or the cast throws; results come back later as executions events
    ''' handled in ProcessEventQueue.
    ''' </summary>
    Public Sub ExecuteAsync(ByVal Orders As IOrders) Implements IBTRemotingClient.ExecuteAsync
        Dim strOrders As String = DirectCast(Orders, COrders).Serialize(True)

        BTServer().ExecuteAsync(SessionID, strOrders)
    End Sub

    ''' <summary>
    ''' Stamps the performance start time before serializing, so the timing covers the round trip.
    ''' The ByRef arguments are not reassigned; responses arrive later as oi events.
    ''' </summary>
    Friend Sub RequestQuote(ByRef orders As IOrders, ByRef requestSettings As Hashtable)

        DirectCast(orders, COrders).PerformanceStart = DateTime.UtcNow
        DirectCast(orders, COrders).PerformanceLabel = ""
        Dim strOrders As String = DirectCast(orders, COrders).Serialize(True)

        BTServer().QuoteRequest(SessionID, strOrders, requestSettings)

    End Sub

    Friend Sub CancelQuote(ByVal quoteId As Guid)
        BTServer().QuoteCancel(SessionID, quoteId)
    End Sub

    Private Function Spreads() As ISpreads Implements IBTRemotingClient.Spreads
        Return _spreads
    End Function

#End Region

#Region "Timer-based banner"

    ''' <summary>
    ''' Sends the serialized statistics to the server when they are ready and there are any, or when
    ''' force is set. _lastStatsReport is updated before the send, so a failed send still resets the
    ''' interval that ConnectedToServer checks. The count is captured before SerializeAndClear so
    ''' the log shows how many were sent.
    ''' </summary>
    Friend Sub SendStats(ByVal force As Boolean)

        If FXBStats Is Nothing Then Exit Sub

        If Not Subscribed Then Exit Sub

        If Not (FXBStats.ReadyToSend AndAlso (FXBStats.StatCount > 0 Or force)) Then Exit Sub

        Dim benchmark As Benchmarker = New Benchmarker()
        benchmark.Mark("")
        _lastStatsReport = DateTime.UtcNow

        Dim statCount As Integer = FXBStats.StatCount
        Dim statStr As String

        Try
            statStr = FXBStats.SerializeAndClear(force)

            BTServer().ReportStats(SessionID, statStr)

        Catch ex As Exception
            _bridgeTrader.LogException("", ex, LogLevel.Debug)
        End Try

        benchmark.Mark("")
        _bridgeTrader.LogMessage("" & statCount & "" & benchmark.AllTagStats(), LogLevel.Debug, False)
    End Sub

#End Region

#Region "Backs..."

    ''' <summary>
    ''' After each connection, deal flow is resubscribed with the stored settings when such a table
    ''' exists, and then statistics are flushed when at least a minute has passed since the last
    ''' report. Example: a last report 4 minutes ago with 0 statistics sends a heartbeat, then calls
    ''' SendStats(False).
    ''' </summary>
    Protected Overrides Sub ConnectedToServer()

        If _reconnectSettings IsNot Nothing Then

            Dim resubscribe As Boolean = False
            Dim reconnectConfiguration As Hashtable = Nothing

            SyncLock _reconnectSettings.SyncRoot
                If _reconnectSettings.ContainsKey("") Then
                    resubscribe = True
                End If

                If _reconnectSettings.ContainsKey("") Then
                    reconnectConfiguration = TryCast(_reconnectSettings.Item(""), Hashtable)
                    resubscribe = True
                End If
            End SyncLock

            ' A reconnect flag alone sets resubscribe, but the server is called only when a
            ' settings table is also present.
            If resubscribe Then
                Try
                    If reconnectConfiguration IsNot Nothing Then
                        SubscribeDealFlow(reconnectConfiguration)
                        WriteSessionLog("")
                    End If
                Catch ex As Exception
                    WriteExceptionEntry("", ex, LogLevel.Debug)
                    ' Depending on the exception message, the reconnect table is dropped entirely,
                    ' which ends automatic resubscription on later connections.
                    If ex.Message.IndexOf("") > 0 Then
                        _reconnectSettings = Nothing
                    End If
                End Try
            End If
        End If

        Dim newTime As Date = DateTime.UtcNow
        Dim elapsed As TimeSpan = newTime.Subtract(_lastStatsReport)

        If elapsed.TotalMinutes >= 1 AndAlso FXBStats IsNot Nothing Then

            ' The heartbeat adds content once more than 180 seconds have passed with nothing
            ' recorded, so the SendStats call below has something to send.
            If elapsed.TotalSeconds > 180 And FXBStats.StatCount = 0 Then
                'Send a heartbeat even when there are no statistics, to keep the connection status known
                FXBStats.SendHeartbeat()
            End If

            SendStats(False)
        End If

    End Sub

#End Region

#Region "IFxbClient"

    ''' <summary>
    ''' Tells the base class which interface the server proxy is cast to; BTServer depends on this
    ''' matching IBTRemotingServer.
    ''' </summary>
    Protected Overrides Function ServerInterfaceType() As Type
        Return GetType(IBTRemotingServer)
    End Function

#End Region

    Private Structure ConfigurationDocument
        Public Document As XmlDocument
        Public Settings As Hashtable
    End Structure

End Class
