''' <summary>The symbols and company prices the tests load.</summary>
Friend Module TestData
    Public Const SymbolsXml As String =
        "<Symbols>" &
        "<Symbol><ID>1</ID><Code>EURUSD</Code><LongName>EUR/USD</LongName><DecimalPlaces>5</DecimalPlaces><FSMultiplier>1</FSMultiplier></Symbol>" &
        "<Symbol><ID>2</ID><Code>USDJPY</Code><LongName>USD/JPY</LongName><DecimalPlaces>3</DecimalPlaces><FSMultiplier>1</FSMultiplier></Symbol>" &
        "</Symbols>"

    ''' <summary>EUR/USD spot 1.0998/1.1002; 1M and 3M settings: 8% and 9% volatility, 4% spread, rates 5% and 3%.</summary>
    Public Const CompanyPricesXml As String =
        "<CompanyPrices>" &
        "<PriceData Identifier=""EURUSD"" Bid=""1.0998"" Ask=""1.1002"" />" &
        "<SettingsModels><Settings Symbol=""EURUSD"" Model=""0"" ContractSize=""100000"">" &
        "<PricesSettings Tenor=""1M"" ExpirationSetting=""1"" ExpiryDate=""08/05/2024 00:00:00"" SpreadPerc=""4"" VolOriginAtm=""0.08"" DomesticInterest=""0.05"" ForeignInterest=""0.03"" />" &
        "<PricesSettings Tenor=""3M"" ExpirationSetting=""1"" ExpiryDate=""10/03/2024 00:00:00"" SpreadPerc=""4"" VolOriginAtm=""0.09"" DomesticInterest=""0.05"" ForeignInterest=""0.03"" />" &
        "</Settings></SettingsModels>" &
        "</CompanyPrices>"

    Public ReadOnly TradeTime As Date = #7/3/2024 12:00:00 PM#

    ''' <summary>Company prices for account 1001 on feed 0, loaded from CompanyPricesXml.</summary>
    Public Function LoadCompanyPrices(Optional ByVal xml As String = CompanyPricesXml) As ICompanyPrices
        Dim remote As New TestRemote(SymbolsXml)
        remote.Config("Symbol/FeedIds") = "0"
        Dim remoteLink As IMelneVioRemote2 = remote
        Dim prices As ICompanyPrices = New CCompanyPrices(remoteLink, False)
        prices.ImportXml(xml)
        Return prices
    End Function

    ''' <summary>A vanilla option on EUR/USD traded at TradeTime.</summary>
    Public Function NewQuote(ByVal prices As ICompanyPrices, ByVal type As fxbOptionType, ByVal strike As Double, ByVal expiry As Date) As IOptionQuote
        Dim quote As New COptionQuote(prices, TradeTime)
        quote.ContractStyle = OptionContractStyle.Vanilla
        Dim q As IOptionQuote = quote
        q.ExpirationDate = expiry
        q.OptionType = type
        q.StrikePrice = strike
        Return q
    End Function
End Module
