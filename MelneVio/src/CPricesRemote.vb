Imports IxroLor
Imports BridgeTraderInterfaces
Imports MelneVio.MelneVioRemote

''' <summary>
''' The client of the price server: the symbols, the company prices of an account and symbol (spot
''' price snapshot and settings per tenor), option quotes priced on them, exchange rates and the
''' server's clock. It connects to the first pricing server that answers and, while none does,
''' tries again before each read; a read that finds no server throws.
''' </summary>
Public Class CPricesRemote
    Inherits FxBRemotingClient.FxBRemotingClient
    Implements IMelneVioRemote2

    ''' <summary>The path of the pricing server addresses; the price server publishes its object under it.</summary>
    Public Const ServerObjectUri As String = "btlink.asmx"

    Private ReadOnly _bridgeTrader As IBridgeTrader
    Private ReadOnly _calendar As IFXCalendar
    Private ReadOnly _symbolsLock As New Object
    Private _symbols As ISymbolCollection
    Private _clockOffset As TimeSpan = TimeSpan.Zero

    ''' <summary>The broker's ask_above_bid_is_minimum_spread setting, handed on by the broker link.</summary>
    Public Property AskAboveBidIsMinimumSpread As Boolean

    ''' <summary>
    ''' Connects to the pricing servers, first to last. Prices are neither secret nor large, so
    ''' messages go plain: not signed, not compressed, and no session key is used.
    ''' </summary>
    Public Sub New(ByVal pricingServers As List(Of Uri), ByVal timeout As Integer, ByVal bridgeTrader As IBridgeTrader, ByVal calendar As IFXCalendar)
        _bridgeTrader = bridgeTrader
        _calendar = calendar
        Connect(pricingServers, timeout, FxBRemotingClient.SecurityOptions.pSec_None, FxBRemotingClient.CompressionOptions.pComp_None, Nothing)
    End Sub

    Protected Overrides Function ServerInterfaceType() As Type
        Return GetType(IPricesServer)
    End Function

    ''' <summary>The price server pushes nothing; attaching reads its clock, which also proves it answers.</summary>
    Protected Overrides Sub AttachClientToServer()
        Dim sent As Date = Date.UtcNow
        Dim serverNow As Date = DirectCast(fxbRemotingServer(), IPricesServer).ServerTime()
        Dim received As Date = Date.UtcNow
        _clockOffset = serverNow.Subtract(sent.AddTicks(received.Subtract(sent).Ticks \ 2))
    End Sub

    Private Function PriceServer() As IPricesServer
        If Not Subscribed Then Disconnect(True)
        If Not Subscribed Then Throw New Runtime.Remoting.RemotingException("No pricing server reachable.")
        Return DirectCast(fxbRemotingServer(), IPricesServer)
    End Function

    Public ReadOnly Property BridgeTraderLink As IBridgeTrader Implements IMelneVioRemote2.BridgeTraderLink
        Get
            Return _bridgeTrader
        End Get
    End Property

    Public ReadOnly Property Calendar As IFXCalendar Implements IMelneVioRemote2.Calendar
        Get
            Return _calendar
        End Get
    End Property

    ''' <summary>The server's clock (UTC), from this machine's clock and the offset read at connection.</summary>
    Public ReadOnly Property ServerTime As Date Implements IMelneVioRemote2.ServerTime
        Get
            Return Date.UtcNow.Add(_clockOffset)
        End Get
    End Property

    ''' <summary>The server's symbols, fetched once and kept.</summary>
    Public Function GetAllSymbols() As ISymbolCollection Implements IMelneVioRemote2.GetAllSymbols
        SyncLock _symbolsLock
            If _symbols Is Nothing Then
                Dim symbols As ISymbolCollection = New CSymbolCollection()
                symbols.ImportXML(PriceServer().GetAllSymbols())
                _symbols = symbols
            End If
            Return _symbols
        End SyncLock
    End Function

    ''' <summary>The company prices of the account and symbol as the server has them now.</summary>
    Public Function AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As ICompanyPrices
        Return CompanyPrices(AccountNumber, Symbol, Nothing)
    End Function

    ''' <summary>
    ''' The company prices as the server had them at asOf, which is then their present, or as it
    ''' has them now.
    ''' </summary>
    Private Function CompanyPrices(ByVal accountNumber As String, ByVal symbol As String, ByVal asOf As Date?) As CCompanyPrices
        Dim xml As String = PriceServer().GetCompanyPrices(accountNumber, symbol, asOf)
        Dim prices As New CCompanyPrices(Me, False)
        prices.AccountNumber = accountNumber
        prices.CachedTime = asOf
        DirectCast(prices, ICompanyPrices).ImportXml(xml)
        Return prices
    End Function

    ''' <summary>
    ''' An option on the account's company prices. A tenor, when given, sets the expiry; otherwise
    ''' the expiration date does. The option is priced at dateRequested on the prices of then, or
    ''' now.
    ''' </summary>
    Public Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal OptionType As mibevanOptionType, ByVal StrikePrice As Double, ByVal ExpirationDate As Date, ByVal ExpirationTenor As String, ByVal dateRequested As Date?) As IOptionQuote
        Dim quote As IOptionQuote = New COptionQuote(CompanyPrices(AccountNumber, Symbol, dateRequested), dateRequested)
        quote.OptionType = CType(OptionType, fxbOptionType)
        If String.IsNullOrEmpty(ExpirationTenor) Then
            quote.ExpirationDate = ExpirationDate
        Else
            quote.ExpirationTenor = ExpirationTenor
        End If
        quote.StrikePrice = StrikePrice
        Return quote
    End Function

    ''' <summary>The account the program's own quotes are for: the broker link's user.</summary>
    Private ReadOnly Property OwnAccount As String
        Get
            If _bridgeTrader Is Nothing Then Return Nothing
            Return _bridgeTrader.UserID
        End Get
    End Property

    Public Function GetOptionQuote(ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal OptionType As fxbOptionType, ByVal StrikePrice As Double) As IOptionQuote
        Return AccountOptionQuote(OwnAccount, Symbol, CType(OptionType, mibevanOptionType), StrikePrice, ExpirationDate, "", Nothing)
    End Function

    Public Function GetHistoryOptionQuote(ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal OptionType As fxbOptionType, ByVal StrikePrice As Double, ByVal DateHistory As Date) As IOptionQuote
        Return AccountOptionQuote(OwnAccount, Symbol, CType(OptionType, mibevanOptionType), StrikePrice, ExpirationDate, "", DateHistory)
    End Function

    ''' <summary>The strike ladder of the user's options expiring on the date.</summary>
    Public Function GetOptionQuoteRange(ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal OptionType As fxbOptionType) As IOptionQuoteRange
        Dim range As IOptionQuoteRange = New COptionQuoteRange(CompanyPrices(OwnAccount, Symbol, Nothing), Nothing)
        range.OptionType = OptionType
        range.ExpirationDate = ExpirationDate
        Return range
    End Function

    ''' <summary>The strike ladder of the user's options of the tenor.</summary>
    Public Function GetOptionQuoteRange(ByVal Symbol As String, ByVal ExpirationTenor As String, ByVal OptionType As fxbOptionType) As IOptionQuoteRange
        Dim range As IOptionQuoteRange = New COptionQuoteRange(CompanyPrices(OwnAccount, Symbol, Nothing), Nothing)
        range.OptionType = OptionType
        range.ExpirationTenor = ExpirationTenor
        Return range
    End Function

    ''' <summary>The strike ladder as it was at DateHistory, on the prices of then.</summary>
    Public Function GetHistoryOptionQuoteRange(ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal OptionType As fxbOptionType, ByVal DateHistory As Date) As IOptionQuoteRange
        Dim range As IOptionQuoteRange = New COptionQuoteRange(CompanyPrices(OwnAccount, Symbol, DateHistory), DateHistory)
        range.OptionType = OptionType
        range.ExpirationDate = ExpirationDate
        Return range
    End Function

    ''' <summary>The rate from Symbol's currency to BaseCurrency at dateRequest; Mid is the middle rate.</summary>
    Public Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IPrices Implements IMelneVioRemote2.GetExchangeRate
        Dim rate As IPrices = New CPrices(Nothing)
        rate.ImportXmlMerge(PriceServer().GetExchangeRate(Symbol, BaseCurrency, dateRequest))
        Return rate
    End Function

End Class
