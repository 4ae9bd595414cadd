''' <summary>The price jobs after login, through the bridge trader, against the stand-in's price service.</summary>
<Collection("StandIn")>
Public Class ServerPricesTests

    <Fact>
    Public Sub AfterLogin_SymbolsCompanyPricesExchangeRatesAndOptionQuotesComeFromThePriceService()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")
        Dim remote As IxroLor.IMelneVioRemote2 = bt.ConfigureFxBRemote()
        Assert.IsType(Of MelneVio.CPricesRemote)(remote)
        Assert.Same(bt, remote.BridgeTraderLink)
        Assert.Equal(7, remote.GetAllSymbols().Count())

        Dim prices As IxroLor.ICompanyPrices = bt.AccountCompanyPrices(bt.UserID, "EURUSD")
        Assert.Equal("1001", prices.AccountNumber)
        Assert.InRange(prices.Prices.PriceData(IxroLor.PriceValueTypes.Bid), 1.08, 1.09)
        Dim expiry As Date = prices.SettingsModels(0).PricesSettings("1M", remote.ServerTime).ExpirationDate
        Assert.InRange(expiry, remote.ServerTime.AddDays(27), remote.ServerTime.AddDays(36))

        Assert.InRange(bt.GetExchangeRate("EUR", "JPY", bt.ServerDateTime).PriceData(IxroLor.PriceValueTypes.Mid), 160.0, 168.0)

        ' The quote is made for the option asked; it prices from the feeds the pushed configuration
        ' names (Symbol/FeedIds).
        WaitFor(Function() bt.RemotingClient.Configuration().GetConfigurationString(1001, "1", "Symbol", "FeedIds", "") = "0")
        Dim quote As IxroLor.IOptionQuote = bt.AccountOptionQuote(bt.UserID, "EURUSD", expiry.Date, 1.085, True)
        Assert.Equal(IxroLor.fxbOptionType.Put, DirectCast(quote, MelneVio.COptionQuote).internalOptionType)
        Assert.Equal(1.085, quote.StrikePrice)
        ' Asked with no cut time, the option expires at midnight of the day.
        Assert.Equal(expiry.Date, quote.ExpirationDate)
        Assert.Equal(IxroLor.PriceDataStatus.Valid, quote.Status())
        Assert.InRange(quote.PriceData(IxroLor.PriceValueTypes.Bid), 0.005, quote.PriceData(IxroLor.PriceValueTypes.Ask))
    End Sub
End Class
