Imports IxroLor

''' <summary>The link to the broker's server: login and session, settings, reports, accounts, orders and prices.</summary>
Public Interface IBridgeTrader
    Function AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As ICompanyPrices
    Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal Strike As Double, ByVal isPut As Boolean) As IOptionQuote
    Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal CutTime As TimeSpan?, ByVal Strike As Double, ByVal isPut As Boolean) As IOptionQuote
    ReadOnly Property Accounts As IBTAccounts
    ReadOnly Property AppName As String
    ReadOnly Property AppPrefix As String
    ReadOnly Property BaseCurrency As String
    ReadOnly Property CanGroupTrade As Boolean
    ReadOnly Property CanOverrideCommission As Boolean
    ReadOnly Property CanTradeCash As Boolean
    ReadOnly Property CanTradeForOthers As Boolean
    ReadOnly Property CanTradeOptions As Boolean
    ReadOnly Property CanViewPremiumCharts As Boolean
    ReadOnly Property CashRoundingLength As Integer
    ReadOnly Property ChatSupportID As String
    ReadOnly Property ChatURL As String
    Function ClosingDateTime(ByVal referenceDate As Date) As Date
    ReadOnly Property CompanyID As Integer
    Function ConfigureFxBRemote() As IMelneVioRemote2
    Sub ConfigureFxBRemoteByRef(ByRef FxBRemote As IMelneVioRemote2)
    ReadOnly Property CurrentLocale As IBridgeTraderLocale
    Function CustomerList(ByVal OfficeNumber As String) As String()
    ReadOnly Property DisableOpenSellOptions As Boolean
    Sub Dispose()
    Function Execute(ByVal orders As IOrders) As IOrders
    Sub ExecuteAsync(ByVal orders As IOrders)
    Event ExecutionStatus As ExecutionStatusEventHandler
    Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IPrices
    Function GetPage(ByVal URI As String, ByVal queryString As String) As String
    Function GetPerson(ByVal personNumber As String) As IBridgeTraderPerson
    ReadOnly Property GroupNumber As Integer
    ReadOnly Property IsDealer As Boolean
    ReadOnly Property IsDemo As Boolean
    Sub Login(ByVal AppName As String, ByVal UserID As String, ByVal Password As String)
    Sub LoginWithSession(ByVal AppName As String, ByVal SessionID As String)
    Sub Logout()
    ReadOnly Property MarginPercentMaintenance As Double
    ReadOnly Property MarginPercentMinimum As Double
    ReadOnly Property MaxCommission As Double
    ReadOnly Property MaxOrderQuantity As Integer
    Function MinimumAppVersion(ByVal appType As BridgeTraderAppVersionType) As String
    Property MinimumServerVersion As String
    ReadOnly Property OfficeNumber As String
    Function OpeningDateTime(ByVal referenceDate As Date) As Date
    ReadOnly Property OptionsWorksName As String
    ReadOnly Property OptionsWorksURL As String
    ReadOnly Property PersonLevel As Integer
    ReadOnly Property PersonType As BridgeTraderPersonTypes
    Sub PlaceOrder(ByVal Order As IOrder)
    ReadOnly Property PremiumChartsDownloadURL As String
    ReadOnly Property PremiumChartsLogin As String
    ReadOnly Property PremiumChartsPassword As String
    ReadOnly Property PricingServers As String()
    Sub QuoteCancel(ByVal ClientOrdersID As Guid)
    Sub QuoteRequest(ByVal orders As IOrders)
    Sub QuoteRequest(ByVal orders As IOrders, ByVal QuoteRequestOptions As Hashtable)
    Event QuoteRequestStatus As QuoteRequestStatusEventHandler
    Event QuoteResponse As QuoteResponseEventHandler
    Sub RecordEvent(ByVal ScreenName As String, ByVal Category As String, ByVal Action As String, ByVal Label As String, ByVal Value As Integer)
    Sub RecordException(ByVal ScreenName As String, ByVal exMessage As String, ByVal Fatal As Boolean)
    Sub RecordScreenView(ByVal ScreenName As String, ByVal Width As Integer, ByVal Height As Integer)
    Sub RecordTiming(ByVal ScreenName As String, ByVal Category As String, ByVal Variable As String, ByVal Label As String, ByVal Time_ms As Integer)
    Sub RecordTiming(ByVal ScreenName As String, ByVal Category As String, ByVal Variable As String, ByVal Label As String, ByVal dateStart As Date, ByVal dateEnd As Date)
    Sub RefreshSession()
    ReadOnly Property RemotingClient As IBTRemotingClient
    ReadOnly Property ReportCategories As IReportCategoryCollection
    Function ServerDateTime() As Date
    ReadOnly Property ServerVersion As String
    ReadOnly Property SessionID As String
    Sub SetLocale(ByVal Language As String, ByVal Country As String)
    ReadOnly Property SiteName As String
    ReadOnly Property SiteURL As String
    ReadOnly Property SupportedLocales As IBridgeTraderLocale()
    Function TabURL(ByVal tab_id As Integer) As String
    Property Timeout As Integer
    Property TimeoutReports As Integer
    ReadOnly Property TraderType As BridgeTraderTraderTypes
    ReadOnly Property UseExchangeRate As Boolean
    ReadOnly Property UserID As String
End Interface

Public Interface IBridgeTraderLocale
    Property Country As String
    Property Language As String
End Interface

Public Interface IBridgeTraderPerson
    ReadOnly Property Broker As String
    ReadOnly Property Clerk As String
    Function DefaultCommission(ByVal commType As BridgeTraderCommissionType) As Double
    ReadOnly Property Email As String
    ReadOnly Property Fee As Double
    ReadOnly Property FirstName As String
    ReadOnly Property LastName As String
    ReadOnly Property MiddleName As String
    ReadOnly Property OfficeNumber As String
    ReadOnly Property PersonLevel As Integer
    ReadOnly Property PersonNumber As String
    ReadOnly Property PersonType As BridgeTraderPersonTypes
    ReadOnly Property Suffix As String
    ReadOnly Property Title As String
End Interface

Public Interface IReport
    ReadOnly Property AllowEnterPersonNumber As Boolean
    Function DateCoverageAvailable(ByVal reportCoverage As BridgeTraderReportCoverages) As Boolean
    ReadOnly Property DefaultPersonNumber As String
    Function GetQueryString(ByVal reportCoverage As BridgeTraderReportCoverages, ByVal personNumber As String, ByVal dateRequested As Date) As String
    Function GetReportResults(ByVal reportCoverage As BridgeTraderReportCoverages, ByVal personNumber As String, ByVal dateRequested As Date) As String
    ReadOnly Property Hidden As Boolean
    ReadOnly Property ID As String
    ReadOnly Property Name As String
    ReadOnly Property ServletTarget As String
End Interface

Public Interface IReportCollection
    Function Count() As Integer
    Default ReadOnly Property Item(ByVal Index As Object) As IReport
End Interface

Public Interface IReportCategory
    ReadOnly Property Hidden As Boolean
    ReadOnly Property ID As String
    ReadOnly Property Name As String
    ReadOnly Property Reports As IReportCollection
End Interface

Public Interface IReportCategoryCollection
    Function Count() As Integer
    Default ReadOnly Property Item(ByVal Index As Object) As IReportCategory
End Interface

Namespace Global.IxroLor
    ''' <summary>The price service client: calendar, server time, symbols and exchange rates.</summary>
    Public Interface IMelneVioRemote2
        ReadOnly Property BridgeTraderLink As BridgeTraderInterfaces.IBridgeTrader
        ReadOnly Property Calendar As IFXCalendar
        Function GetAllSymbols() As ISymbolCollection
        Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IPrices
        ReadOnly Property ServerTime As Date
    End Interface

    ''' <summary>The hedge a liquidity provider quoted with an option.</summary>
    Public Interface ILPHedgeQuote
        ReadOnly Property Amount As Double
        ReadOnly Property AmountCurrency As String
        ReadOnly Property BuyIndicator As BridgeTraderInterfaces.BridgeTraderBuyIndicator
        ReadOnly Property Delivery As Date
        ReadOnly Property HedgeTradeType As HedgeType
        ReadOnly Property Rate As Double
    End Interface

    ''' <summary>
    ''' A liquidity provider's option quote as received. It sits here beside ILPHedgeQuote, which
    ''' its hedge leg uses.
    ''' </summary>
    Public Interface ILPOptionQuote
        ReadOnly Property DeliveryDate As Date?
        ReadOnly Property Delta As Double?
        ReadOnly Property hedge As ILPHedgeQuote
        ReadOnly Property Maturity As String
        ReadOnly Property midPremium As Double?
        ReadOnly Property premium As Double
        ReadOnly Property PremiumCurrency As String
        ReadOnly Property PremiumDate As Date?
        ReadOnly Property priceType As PriceValueTypes
        ReadOnly Property QuoteID As String
        ReadOnly Property QuoteReqID As String
        ReadOnly Property Strike As Double?
        ReadOnly Property Symbol As String
        ReadOnly Property Tradeable As Boolean
        ReadOnly Property TradeDate As Date?
        ReadOnly Property TradingSessionID As String
        ReadOnly Property validUntil As Date?
        ReadOnly Property volatility As Double
    End Interface
End Namespace
