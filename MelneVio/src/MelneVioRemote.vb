Namespace MelneVioRemote
    ''' <summary>
    ''' The price server as CPricesRemote reaches it over .NET Remoting: the object published at
    ''' CPricesRemote.ServerObjectUri on each pricing server. The answers are text in the XML the
    ''' library reads: the symbols (CSymbolCollection), the company prices of an account and symbol
    ''' (CCompanyPrices: the spot price snapshot and the settings model with one entry per tenor),
    ''' and a price snapshot for an exchange rate. Times are UTC.
    ''' </summary>
    Public Interface IPricesServer
        Function ServerTime() As Date
        Function GetAllSymbols() As String
        ''' <summary>The company prices as they were at asOf, or are now when asOf is Nothing.</summary>
        Function GetCompanyPrices(ByVal accountNumber As String, ByVal symbol As String, ByVal asOf As Date?) As String
        ''' <summary>
        ''' How many units of baseCurrency one unit of symbol's currency is worth at dateRequest:
        ''' symbol is a currency, or a symbol whose second currency is meant.
        ''' </summary>
        Function GetExchangeRate(ByVal symbol As String, ByVal baseCurrency As String, ByVal dateRequest As Date) As String
    End Interface
End Namespace
