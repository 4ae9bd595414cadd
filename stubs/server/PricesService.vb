' Stands in for the broker's price server, which cannot be had: the server the login answer's
' pricing servers name and the prices library's CPricesRemote talks to.

Imports MelneVio.MelneVioRemote

''' <summary>
''' The price service: IPricesServer published at http://127.0.0.1:{port}/btlink.asmx on the
''' channel the clients use, answering from the data folder (PricesServiceMarket).
''' </summary>
Public Class PricesService
    Inherits MarshalByRefObject
    Implements IPricesServer

    Public Const DefaultPort As Integer = 8081

    ''' <summary>What the service knows; the broker prices its deals from it too.</summary>
    Public ReadOnly Market As PricesServiceMarket

    Private Sub New(ByVal market As PricesServiceMarket)
        Me.Market = market
    End Sub

    ''' <summary>
    ''' Loads the data and starts listening. The library writes dates and numbers in the current
    ''' culture and reads them month first, so the service works in the invariant culture.
    ''' </summary>
    Public Shared Function Start(ByVal port As Integer, ByVal dataFolder As String) As PricesService
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.InvariantCulture
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Dim service As New PricesService(New PricesServiceMarket(dataFolder))
        ChannelServices.RegisterChannel(FxBRemotingClient.FxBChannel.CreateChannel("PricesService", port, "127.0.0.1", "127.0.0.1"), False)
        RemotingServices.Marshal(service, CPricesRemote.ServerObjectUri, GetType(IPricesServer))
        Return service
    End Function

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function ServerTime() As Date Implements IPricesServer.ServerTime
        Return Date.UtcNow
    End Function

    Public Function GetAllSymbols() As String Implements IPricesServer.GetAllSymbols
        Return Market.SymbolsXml()
    End Function

    Public Function GetCompanyPrices(ByVal accountNumber As String, ByVal symbol As String, ByVal asOf As Date?) As String Implements IPricesServer.GetCompanyPrices
        Return Market.CompanyPricesXml(accountNumber, symbol, If(asOf, Date.UtcNow))
    End Function

    Public Function GetExchangeRate(ByVal symbol As String, ByVal baseCurrency As String, ByVal dateRequest As Date) As String Implements IPricesServer.GetExchangeRate
        Return Market.ExchangeRateXml(symbol, baseCurrency, dateRequest)
    End Function
End Class
