' Stands in for the broker's back end, which cannot be had: its .NET Remoting object, which the
' client library attaches to and calls for server time, report results, orders, quotes and usage
' statistics, and which pushes events to the clients that attached.

''' <summary>
''' The remoting object (IBTRemotingServer) at http://127.0.0.1:{notify_port}/ on the channel the
''' clients use. Every call but ServerDateTime names a live session. An attached client gets its
''' accounts, the configuration, spreads and liquidity providers at once, then its executions,
''' quotes, quote cancellations and report results; deal-flow subscribers get each deal, and every
''' attached client that sees the account a margin-update command.
''' </summary>
Public Class BrokerRemoting
    Inherits MarshalByRefObject
    Implements IBTRemotingServer

    ''' <summary>Between a report result's key and its text in a be_fix_string event.</summary>
    Public Const ReportSeparator As String = "|"
    ''' <summary>The server command telling a client that a person's margin changed ("command;person").</summary>
    Public Const MarginUpdateCommand As String = "margin_update"

    Private ReadOnly _data As BrokerData
    Private ReadOnly _desk As BrokerDesk

    Private Sub New(ByVal data As BrokerData, ByVal desk As BrokerDesk)
        _data = data
        _desk = desk
        AddHandler desk.Deals, AddressOf PushDeals
    End Sub

    Public Shared Sub Start(ByVal data As BrokerData, ByVal desk As BrokerDesk)
        ChannelServices.RegisterChannel(FxBChannel.CreateChannel("BrokerServer", CInt(data.Site.@notify_port), "127.0.0.1", "127.0.0.1"), False)
        RemotingServices.Marshal(New BrokerRemoting(data, desk), FxBRemotingClient.FxBRemotingClient.DefaultServerObjectUri, GetType(IBTRemotingServer))
    End Sub

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>Sends an event to the session's client on a pool thread; a client that cannot be reached is dropped.</summary>
    Private Shared Sub Push(ByVal s As BrokerSession, ByVal type As fxbEventType, ByVal text As String)
        Dim callback As IFxBClientCallback = s.Callback
        If callback Is Nothing Then Exit Sub
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Try
                                             callback.HandleBatchUpdateEvent(New fxbServerEventItem(type, text))
                                         Catch ex As Exception
                                             s.Callback = Nothing
                                         End Try
                                     End Sub)
    End Sub

    ''' <summary>Each deal to the deal-flow subscribers and a margin update to every attached client that sees its account.</summary>
    Private Sub PushDeals(ByVal deals As List(Of XElement))
        For Each s As BrokerSession In _data.LiveSessions()
            Dim seen As List(Of XElement)
            SyncLock _data
                seen = deals.Where(Function(d) _data.CanSee(s.Person, d.<AccountNumber>.Value)).ToList()
            End SyncLock
            If seen.Count = 0 OrElse s.Callback Is Nothing Then Continue For
            If s.DealFlow IsNot Nothing Then Push(s, fxbEventType.deal_created, <queryresults><%= seen %></queryresults>.ToString())
            Dim callback As IFxBClientCallback = s.Callback
            For Each account As String In seen.Select(Function(d) d.<AccountNumber>.Value).Distinct()
                ThreadPool.QueueUserWorkItem(Sub(state)
                                                 Try
                                                     callback.HandleServerCommand(MarginUpdateCommand & ";" & account)
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub)
            Next
        Next
    End Sub

    Public Sub AttachClient(ByVal sessionID As String, ByVal clientCallbackName As String, ByVal settings As Hashtable) Implements IBTRemotingServer.AttachClient
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        FxBChannel.RegisterEndpoint(New Uri(clientCallbackName).GetLeftPart(UriPartial.Authority), SecurityOptions.pSec_SignAndEncryptMessage, CompressionOptions.pComp_High, sessionID)
        s.Callback = DirectCast(Activator.GetObject(GetType(IFxBClientCallback), clientCallbackName), IFxBClientCallback)
        Dim accounts, configuration, spreads, providers As XElement
        SyncLock _data
            accounts = <accounts>
                           <%= From p In _data.Persons.<person> Where _data.CanSee(s.Person, p.@number)
                               Select <SimpleXml_AccountInfo PersonType=<%= p.@type %> PersonNumber=<%= p.@number %> OfficeNumber=<%= p.<office_number>.Value %>
                                          IsDemoAccount=<%= If(p.<user_info>.<account>.<is_demo>.Value, "false") %> GroupNumber="0" Multiplier="1" PersonLevel=<%= p.@level %>/> %>
                       </accounts>
            configuration = <configuration><%= _data.Site.<configuration>.<row> %></configuration>
            spreads = <spreads><%= _data.Site.<spreads>.Elements() %></spreads>
            providers = <liquidity_providers><%= _data.Site.<liquidity_providers>.Elements() %></liquidity_providers>
        End SyncLock
        Push(s, fxbEventType.account_info, accounts.ToString())
        Push(s, fxbEventType.configuration, configuration.ToString())
        Push(s, fxbEventType.spreads, spreads.ToString())
        Push(s, fxbEventType.liquidity_providers, providers.ToString())
    End Sub

    Public Sub AttachClient(ByVal sessionID As String, ByVal clientCallbackName As String) Implements IBTRemotingServer.AttachClient
        AttachClient(sessionID, clientCallbackName, Nothing)
    End Sub

    Public Sub SubscribeDealFlow(ByVal sessionID As String, ByVal settings As Hashtable) Implements IBTRemotingServer.SubscribeDealFlow
        _data.LiveSession(sessionID).DealFlow = If(settings, New Hashtable)
    End Sub

    ''' <summary>Without a session the server cannot tell whose deal flow it is.</summary>
    Public Sub SubscribeDealFlow(ByVal settings As Hashtable) Implements IBTRemotingServer.SubscribeDealFlow
        Throw New RemotingException("A session id is required.")
    End Sub

    Public Sub UnsubscribeDealFlow(ByVal sessionID As String) Implements IBTRemotingServer.UnsubscribeDealFlow
        _data.LiveSession(sessionID).DealFlow = Nothing
    End Sub

    Public Sub UnsubscribeDealFlow() Implements IBTRemotingServer.UnsubscribeDealFlow
        Throw New RemotingException("A session id is required.")
    End Sub

    Public Function DealFlowSubscribed(ByVal sessionID As String) As Boolean Implements IBTRemotingServer.DealFlowSubscribed
        Return _data.LiveSession(sessionID).DealFlow IsNot Nothing
    End Function

    Public Function ServerDateTime() As Date Implements IBTRemotingServer.ServerDateTime
        Return Date.UtcNow
    End Function

    ''' <summary>Gives the result's key at once and pushes the result (key, separator, text) to the session's client.</summary>
    Public Function RunReportAsync(ByVal sessionID As String, ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String Implements IBTRemotingServer.RunReportAsync
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        Dim key As String = Guid.NewGuid().ToString("N")
        If s.Callback IsNot Nothing Then
            ThreadPool.QueueUserWorkItem(Sub(state) Push(s, fxbEventType.be_fix_string, key & ReportSeparator & RunReport(sessionID, reportName, personNumber, referenceDate, dateCoverage, reportFormat)))
        End If
        Return key
    End Function

    ''' <summary>
    ''' The report rows for the person at the date (yyyyMMdd). The coverage is taken as the day
    ''' whatever it names. Errors come back as an Error element.
    ''' </summary>
    Public Function RunReport(ByVal sessionID As String, ByVal reportName As String, ByVal personNumber As String, ByVal referenceDate As String, ByVal dateCoverage As String, ByVal reportFormat As BridgeTraderReportFormats) As String Implements IBTRemotingServer.RunReport
        Dim s As BrokerSession = _data.Session(sessionID)
        If s Is Nothing Then Return <queryresults><Error>The session has expired</Error></queryresults>.ToString()
        Dim day As Date
        If Not Date.TryParseExact(referenceDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, day) Then Return <queryresults><Error>Invalid date <%= referenceDate %></Error></queryresults>.ToString()
        _desk.FillReachedOrders()
        Return _data.QueryResults(s, reportName, personNumber, day)
    End Function

    ''' <summary>An instruction (such as a calendar version check) is written to the server's console.</summary>
    Public Sub SendInstruction(ByVal sessionID As String, ByVal instruction As Hashtable) Implements IBTRemotingServer.SendInstruction
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        Console.WriteLine("Instruction from " & s.Number & ": " & String.Join(", ", instruction.Keys.Cast(Of Object)().Select(Function(k) k & "=" & CStr(instruction(k)))))
    End Sub

    ''' <summary>Executes the batch, then pushes it back with its results (executions).</summary>
    Public Sub ExecuteAsync(ByVal sessionID As String, ByVal orders As String) Implements IBTRemotingServer.ExecuteAsync
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        Dim batch As IOrders = DirectCast(New COrders().Deserialize(orders), IOrders)
        batch.DeserializeResults(_desk.ExecuteBatch(s, batch).ToString(), Nothing, False)
        Push(s, fxbEventType.executions, DirectCast(batch, COrders).Serialize(True))
    End Sub

    ''' <summary>Quotes the batch and pushes it back with its prices and quote attributes.</summary>
    Public Sub QuoteRequest(ByVal sessionID As String, ByVal orders As String, ByVal requestSettings As Hashtable) Implements IBTRemotingServer.QuoteRequest
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        Dim batch As IOrders = DirectCast(New COrders().Deserialize(orders), IOrders)
        _desk.Quote(s, batch, requestSettings)
        Push(s, fxbEventType.oi, DirectCast(batch, COrders).Serialize(True))
    End Sub

    ''' <summary>Withdraws the quotes of the request and pushes their new status.</summary>
    Public Sub QuoteCancel(ByVal sessionID As String, ByVal quoteId As Guid) Implements IBTRemotingServer.QuoteCancel
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        If Not _desk.CancelQuote(s, quoteId) Then Exit Sub
        Dim status As New QuoteRequestStatusEventArgs With {.ClientOrdersID = quoteId, .Status = QuoteStatus.Unknown, .StatusText = "Cancelled"}
        Push(s, fxbEventType.oq_cancel, SerializeDataContract(status, GetType(QuoteRequestStatusEventArgs), True))
    End Sub

    ''' <summary>Keeps one line per statistic: when, who, what kind and on which screen.</summary>
    Public Sub ReportStats(ByVal sessionID As String, ByVal stats As String) Implements IBTRemotingServer.ReportStats
        Dim s As BrokerSession = _data.LiveSession(sessionID)
        Dim received As CFXBStats = CFXBStats.Deserialize(stats)
        SyncLock _data
            For Each stat As CFXBStat In received.Stats
                _data.Stats.Add(String.Join(vbTab, BrokerData.DateText(stat.EventDate), s.Number, stat.GetType().Name.Replace("CFXBStat", ""), stat.AppName, stat.ScreenName))
            Next
        End SyncLock
    End Sub
End Class
