' Implements the bridge trader's connection, session web requests, price and option-quote
' forwarding, usage statistics and teardown. ConnectData builds a notification address from the
' last segment of the site URL and a configured port, then connects m_btRemote. Server time,
' reports, quotes and fatal exception handling all go through that same m_btRemote instance.
' Dispose logs out, detaches the calendar handler, and releases accounts, the remoting client, the
' prices client and the logger in that order, catching and logging each failure so later releases
' still run. Quote responses record elapsed timing before the QuoteResponse event is raised.
Imports BridgeTraderInterfaces
Imports IxroLor
Imports System.Xml
Imports ElsymLogger
Imports System.Web
Imports MelneVio


Partial Public Class CBridgeTrader
    Implements BridgeTraderInterfaces.IBridgeTrader
    Implements System.IDisposable
    Implements IBTConnector

    Private m_xPrivs As System.Xml.XmlDocument
    Private m_Prices As IxroLor.IMelneVioRemote2
    ''' <summary>
    ''' Created lazily by the Accounts property and released and cleared by Dispose.
    ''' </summary>
    Private m_BTAccounts As BridgeTraderInterfaces.IBTAccounts
    ''' <summary>
    ''' Holds the flag last passed to ConnectData.
    ''' </summary>
    Private _logsactive As Boolean
    Private m_btStat As CFXBStats

    Friend Event QuoteResponse As BridgeTraderInterfaces.QuoteResponseEventHandler Implements IBridgeTrader.QuoteResponse

    ''' <summary>
    ''' Does nothing when no logger is set, so catch blocks, including those run during disposal,
    ''' can call it without checking first.
    ''' </summary>
    Friend Sub LogException(ByVal s As String, ByVal ex As Exception, ByVal level As LogLevel)
        If m_Logger IsNot Nothing Then
            m_Logger.WriteExceptionEntry(s, ex, level)
        End If
    End Sub

    ''' <summary>
    ''' Connects the library
    ''' </summary>
    ''' <param name="logstoactivate">True if the log must be activated. False otherwise</param>
    Private Sub ConnectData(ByVal logstoactivate As Boolean)
        Dim strHost As String
        Dim iPos As Integer
        Dim _sw As DateTime

        Dim Port As Integer = modBridgeTraderHelper.GetNodeInteger(Me.m_xdConf, modBridgeTraderHelper.NODE_NOTIFY_PORT, 0)

        Dim natv As System.Collections.Generic.List(Of System.Uri)
        Dim p As System.Uri

        'Create prefix URL for communication channel
        strHost = Me.SiteURL
        strHost = strHost.Trim("/"c)
        iPos = strHost.LastIndexOf("/"c) + 1
        If iPos > 0 Then
            strHost = strHost.Substring(iPos)
        End If

        ' The logger is attached before the early-exit check below, so it is set even when no
        ' channel is created.
        If Me.m_Logger IsNot Nothing Then
            Me.m_btRemote.ExternalLogger = Me.m_Logger
        End If

        Me._logsactive = logstoactivate

        ' Connection proceeds only when logs are requested, the host is non-empty and the port is
        ' non-zero. If logs are requested but host or port is missing, this throws; if logs are
        ' not requested, it returns without connecting.
        If Not (logstoactivate And Not String.IsNullOrEmpty(strHost) And Port <> 0) Then
            If logstoactivate Then
                Throw New Exception("Unable to create the notification channel.")
            Else
                Exit Sub
            End If
        End If

        _sw = DateTime.UtcNow
        natv = New System.Collections.Generic.List(Of System.Uri)
        p = Nothing

        If Uri.TryCreate(("http://" & strHost & ":" & Port & "/"), UriKind.Absolute, p) Then
            natv.Add(p)
        End If

        ' Passes 300 * 1000 = 300000 as the timeout argument, with signed and encrypted messages,
        ' high compression and the current session.
        m_btRemote.Connect(natv, 300 * 1000, SecurityOptions.pSec_SignAndEncryptMessage, CompressionOptions.pComp_High, Me.SessionID)

        ' Elapsed time runs from just before the URI was built, so it covers URI creation and the
        ' Connect call.
        Me.LogData("Assume " & (DateTime.UtcNow).Subtract(_sw).TotalMilliseconds & " milliseconds to connect", LogLevel.Exception, False)
        _sw = DateTime.UtcNow
        Me.LogData("Assume " & (DateTime.UtcNow).Subtract(_sw).TotalMilliseconds & " milliseconds after connect", LogLevel.Exception, False)
    End Sub

    Public ReadOnly Property RemotingClient() As BridgeTraderInterfaces.IBTRemotingClient Implements IBridgeTrader.RemotingClient
        Get
            Return Me.m_btRemote
        End Get
    End Property


    Public Function ServerDateTime() As Date Implements IBridgeTrader.ServerDateTime
        ' Fails with a clear message instead of a null reference when no remoting client exists.
        If Me.m_btRemote Is Nothing Then Throw New Exception("The remoting client is not connected.")
        Return Me.m_btRemote.ServerTime()
    End Function


    ''' <summary>
    ''' After full disposal, clearing m_appStats turns RecordTiming, RecordScreenView and
    ''' RecordEvent into no-ops.
    ''' </summary>
    Public Sub Dispose() Implements IBridgeTrader.Dispose, System.IDisposable.Dispose
        Dispose(True)
        Me.m_btConnector = Nothing
        Me.m_appStats = Nothing
    End Sub

    ''' <summary>
    ''' With isDisposing False, logout, calendar detachment, remote client disposal and logger
    ''' disposal are skipped, but accounts are still disposed, messages unsubscribed and the prices
    ''' client released.
    ''' </summary>
    Private Sub Dispose(ByVal isDisposing As Boolean)

        Me.LogData("Dispose Implementation: START isDisposing:" & isDisposing, LogLevel.Exception, False)

        If isDisposing Then
            Me.LogData("Dispose Implementation: Logout", LogLevel.Exception, False)
            Call Logout()
            Me.LogData("Dispose Implementation: Calendar", LogLevel.Exception, False)
            ' Detaches GetAndApplyCalendar so a later DaysReloaded event no longer calls into this
            ' disposed instance.
            RemoveHandler CType(Me.Calendar, MelneVio.CFXCalendar).FXDays.DaysReloaded, AddressOf Me.GetAndApplyCalendar
        End If

        ' Each resource has its own Try so one failure does not stop the rest. The reference is
        ' cleared even when its Dispose throws.
        If Not Me.m_BTAccounts Is Nothing Then
            Try
                Me.LogData("Dispose Implementation:m_BTAccounts", LogLevel.Exception, False)
                CType(Me.m_BTAccounts, System.IDisposable).Dispose()
            Catch ex As Exception
                Me.LogException("EvtaTroTrader.Dispose(m_BTAccounts)", ex, LogLevel.Exception)
            End Try
            Me.m_BTAccounts = Nothing
        End If

        If Not Me.m_btRemote Is Nothing Then
            Try
                ' Unsubscribes before disposing the client, so no message subscription outlives
                ' it.
                If Me.m_btRemote.Subscribed Then
                    Me.LogData("Dispose Implementation: Unsubscribe", LogLevel.Exception, False)
                    Me.m_btRemote.UnsubscribeMessages()

                End If
                If isDisposing = True Then
                    Me.LogData("Dispose Implementation: RemoteDispose", LogLevel.Exception, False)
                    Me.m_btRemote.Dispose()
                End If
            Catch ex As Exception
                Me.LogException("EvtaTroTrader.Dispose(m_btRemote)", ex, LogLevel.Exception)
            End Try
        End If

        If Not Me.m_melneVio Is Nothing Then
            Try
                Me.LogData("Dispose Implementation: remoteprices disposing", LogLevel.Exception, False)
                CType(Me.m_melneVio, IxroLor.IRemotingClient).Dispose()
            Catch ex As Exception
                Me.LogException("EvtaTroTrader.Dispose(m_melneVio)", ex, LogLevel.Exception)
            End Try
            Me.m_melneVio = Nothing
        End If
        Me.LogData("Dispose Implementation: END", LogLevel.Exception, False)

        ' The logger is disposed last, after the END entry, so every earlier LogData and
        ' LogException call can still write.
        If isDisposing = True Then
            If Not Me.m_Logger Is Nothing Then
                CType(Me.m_Logger, GenericLogger).Dispose()
            End If
        End If

    End Sub

    Public ReadOnly Property Accounts() As BridgeTraderInterfaces.IBTAccounts Implements BridgeTraderInterfaces.IBridgeTrader.Accounts
        Get
            ' First access creates the accounts object bound to this instance. After Dispose
            ' clears it, the next access creates a fresh one.
            If Me.m_BTAccounts Is Nothing Then
                Me.m_BTAccounts = New CBTAccounts(Me)
            End If
            Return Me.m_BTAccounts
        End Get
    End Property


    Public Function Login(ByVal UserID As String, ByVal Password As String, ByVal SessionID As String) As String Implements IBTConnector.Login
        Dim sData As String

        ' Len returns 0 for Nothing, so a missing or empty session ID falls back to user ID and
        ' password. The password is URL-encoded so characters such as & or = cannot split the
        ' posted form data.
        If Len(SessionID) > 0 Then
            sData = sSESSIONID & SessionID
        Else
            sData = sUSERID & UserID & sPWD & System.Web.HttpUtility.UrlEncode(Password)
        End If

        Return Me.GetWebPage(Me.SiteURL, modBridgeTraderHelper.sLOGIN, sData, modBridgeTraderHelper.btlGetPost.btlPOST, Me.Timeout, "", True)

    End Function


    Public Function Locales() As String Implements IBTConnector.Locales
        Return GetPage(modBridgeTraderHelper.bt_Locales, "")
    End Function

    ''' <summary>
    ''' Targets the caller-supplied host rather than SiteURL, and passes HostOut through by
    ''' reference to GetWebPage.
    ''' </summary>
    Public Function Version(ByVal Host As String, ByRef HostOut As String) As String Implements IBTConnector.Version
        Return Me.GetWebPage(Host, modBridgeTraderHelper.bt_Version, "", modBridgeTraderHelper.btlGetPost.btlGET, Me.Timeout, HostOut, True)
    End Function

    Private Function Logoff() As String Implements IBTConnector.Logoff
        ' Logoff, TabPrivs and Reports each send the current SessionID as their query. Reports
        ' also appends sALL.
        Return GetPage(modBridgeTraderHelper.bt_Logoff, sSESSIONID & Me.SessionID)
    End Function

    Private Function TabPrivs() As String Implements IBTConnector.TabPrivs
        Return GetPage(modBridgeTraderHelper.bt_TabPrivs, sSESSIONID & Me.SessionID)
    End Function

    Private Function Reports() As String Implements IBTConnector.Reports
        Return GetPage(modBridgeTraderHelper.bt_Reports, sSESSIONID & Me.SessionID & sALL)
    End Function

    Friend Function BridgeTraderReport(ByVal ReportName As String, ByVal UserID As String, ByVal _Date As Date, ByVal ReportCoverage As BridgeTraderReportCoverages) As String
        Dim sCoverage As String
        Dim sDate As String

        sCoverage = modBridgeTraderHelper.ReportCoverageName(ReportCoverage)
        ' Produces an eight-digit, zero-padded year-month-day string. Coverage is converted to its
        ' name by the helper, and the report is always requested in XML format.
        sDate = Microsoft.VisualBasic.Format(_Date, "yyyyMMdd")

        Return Me.m_btRemote.RunReport(ReportName, UserID, sDate, sCoverage, BridgeTraderReportFormats.XML)

    End Function

    Private Function GetAllSymbols() As IxroLor.ISymbolCollection Implements IBTConnector.GetAllSymbols
        Return Me.PricesRemote.GetAllSymbols
    End Function

    Public Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IxroLor.IPrices Implements BridgeTraderInterfaces.IBridgeTrader.GetExchangeRate, IBTConnector.GetExchangeRate
        Return Me.PricesRemote.GetExchangeRate(Symbol, BaseCurrency, dateRequest)
    End Function
    Public Function AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As ICompanyPrices Implements BridgeTraderInterfaces.IBridgeTrader.AccountCompanyPrices, IBTConnector.AccountCompanyPrices
        ' DirectCast requires PricesRemote to be a CPricesRemote at run time; otherwise an
        ' InvalidCastException is thrown.
        Return DirectCast(Me.PricesRemote, CPricesRemote).AccountCompanyPrices(AccountNumber, Symbol)
    End Function

    Public Sub RecordException(ByVal ScreenName As String, ByVal exMessage As String, ByVal Fatal As Boolean) Implements IBridgeTrader.RecordException
        ' When a statistics collector exists, the exception is only recorded. Without one, a fatal
        ' exception disconnects the remoting client and a non-fatal one is dropped.
        If Me.m_appStats IsNot Nothing Then
            Me.m_appStats.RecordException(ScreenName, exMessage, Fatal)
        ElseIf Fatal Then
            If Not Me.m_btRemote Is Nothing Then
                Me.m_btRemote.Disconnect(False)
            End If
        End If
    End Sub


    Public Sub RecordTiming(ByVal ScreenName As String, ByVal Category As String, ByVal Variable As String, ByVal Label As String, ByVal Time_ms As Integer) Implements IBridgeTrader.RecordTiming
        Dim ex As Exception
        If Not Me.m_appStats Is Nothing Then
            ' Failures are logged rather than rethrown, so statistics problems never reach the
            ' caller.
            Try
                Me.m_appStats.RecordTiming(ScreenName, Category, Variable, Label, Time_ms)
            Catch ex
                Me.LogException("BridgeTraderx4ah:RecordTiming failed (Category:'" & Category & "')", ex, LogLevel.Exception)
            End Try
        End If
    End Sub

    Public Sub RecordTiming(ByVal ScreenName As String, ByVal Category As String, ByVal Variable As String, ByVal Label As String, ByVal dateStart As Date, ByVal dateEnd As Date) Implements IBridgeTrader.RecordTiming
        Dim ex As Exception
        Try
            ' Converts the span to whole milliseconds; for example, a start and end 1.5 seconds
            ' apart gives 1500. A span beyond Integer range makes CInt throw OverflowException,
            ' which is caught and logged here.
            Me.RecordTiming(ScreenName, Category, Variable, Label, CInt(dateEnd.Subtract(dateStart).TotalMilliseconds))
        Catch ex
            Me.LogException("BridgeTraderx4ah:RecordTiming failed (Category:'" & Category & "')", ex, LogLevel.Exception)
        End Try
    End Sub

    Public Sub RecordScreenView(ByVal ScreenName As String, ByVal Width As Integer, ByVal Height As Integer) Implements IBridgeTrader.RecordScreenView
        If Not Me.m_appStats Is Nothing Then
            Me.m_appStats.RecordScreenView(ScreenName, Width, Height)
        End If
    End Sub

    Public Sub RecordEvent(ByVal ScreenName As String, ByVal Category As String, ByVal Action As String, ByVal Label As String, ByVal Value As Integer) Implements IBridgeTrader.RecordEvent
        If Not Me.m_appStats Is Nothing Then
            Me.m_appStats.RecordEvent(ScreenName, Category, Action, Label, Value)
        End If
    End Sub

    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote Implements BridgeTraderInterfaces.IBridgeTrader.AccountOptionQuote, IBTConnector.AccountOptionQuote
        ' Forwards to the overload with no cut time.
        Return AccountOptionQuote(AccountNumber, Symbol, ExpirationDate, Nothing, Strike, isPut)
    End Function

    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal CutTime As System.Nullable(Of System.TimeSpan), ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote Implements BridgeTraderInterfaces.IBridgeTrader.AccountOptionQuote, IBTConnector.AccountOptionQuote
        Dim OptionType As IxroLor.fxbOptionType

        ' Maps the isPut flag onto the put or call option type expected by the quote call.
        If isPut Then
            OptionType = IxroLor.fxbOptionType.FXB_OPTION_PUT
        Else
            OptionType = IxroLor.fxbOptionType.FXB_OPTION_CALL
        End If

        ' Calls through m_melneVio directly rather than through PricesRemote, with Nothing as the
        ' final argument.
        Return GetOptionQuote(Me.m_melneVio, AccountNumber, Symbol, ExpirationDate, CutTime, OptionType, Strike, Nothing)
    End Function
    Private Sub IBridgeTrader_QuoteCancel(ByVal ClientOrdersID As System.Guid) Implements BridgeTraderInterfaces.IBridgeTrader.QuoteCancel
        Me.m_btRemote.CancelQuote(ClientOrdersID)
    End Sub

    Private Sub IBridgeTrader_QuoteRequest(ByVal orders As BridgeTraderInterfaces.IOrders) Implements BridgeTraderInterfaces.IBridgeTrader.QuoteRequest
        ' Forwards to the overload with no request options.
        Me.IBridgeTrader_QuoteRequest(orders, Nothing)
    End Sub


    Private Sub IBridgeTrader_QuoteRequest(ByVal orders As BridgeTraderInterfaces.IOrders, ByVal QuoteRequestOptions As System.Collections.Hashtable) Implements BridgeTraderInterfaces.IBridgeTrader.QuoteRequest
        Me.m_btRemote.RequestQuote(orders, QuoteRequestOptions)
    End Sub

    Friend Sub OnQuoteResponse(ByRef e As BridgeTraderInterfaces.QuoteResponseEventArgs)
        Try
            ' Measures from the orders' PerformanceStart to the current UTC time. The casts
            ' require e.Orders to be a COrders, and any failure here is only logged.
            Me.RecordTiming("", NODE_RESPONSE_STRING, CType(e.Orders, COrders).PerformanceVariable, CType(e.Orders, COrders).PerformanceLabel, CType(e.Orders, COrders).PerformanceStart, DateTime.UtcNow)
        Catch ex As Exception
            LogException("BT_QuoteResponse", ex, LogLevel.Exception)
        Finally
            ' Runs in Finally so the QuoteResponse event is raised even when timing or its casts
            ' fail.
            ProcessDelegate(QuoteResponseEvent, New Object() {Me, e})
        End Try
    End Sub

    Friend Sub OnQuoteRequestStatus(ByRef e As QuoteRequestStatusEventArgs)
        ' Raises QuoteRequestStatus through the same ProcessDelegate path, without recording any
        ' timing.
        ProcessDelegate(QuoteRequestStatusEvent, New Object() {Me, e})
    End Sub

End Class
