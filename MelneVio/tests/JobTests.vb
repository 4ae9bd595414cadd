Imports System.Xml

''' <summary>One test per job of the prices library, through its own classes.</summary>
Public Class JobTests

    <Fact>
    Public Sub CalendarGivesValueDatesAndDayCounts()
        Dim cal As IFXCalendar = TestRemote.SharedCalendar
        ' Traded on Tuesday 2 July 2024, spot would be Thursday 4 July; the USD holiday moves it a day.
        Assert.Equal(#7/5/2024#, cal.SpotDate("EUR", "USD", #7/2/2024 10:00:00 AM#).Date)
        Assert.Equal(#7/1/2024#, cal.SpotDate("EUR", "USD", #6/27/2024 10:00:00 AM#).Date)
        Assert.Equal(#8/7/2024#, cal.DeliveryDate("EUR", "USD", #8/5/2024 2:00:00 PM#).Date)
        ' 2 to 8 July: 4 July is a USD holiday and 6/7 July a weekend.
        Assert.Equal(4, cal.BusinessDaysCount(#7/1/2024 10:00:00 AM#, #7/8/2024#, "EUR", "USD"))
        Assert.Equal(7, cal.CalendarDaysCount(#7/1/2024 10:00:00 AM#, #7/8/2024#, "EUR", "USD"))
        Assert.Equal(4.0, cal.VolatilityWeight(#7/1/2024 10:00:00 AM#, #7/8/2024#, "EUR", "USD"))
        Assert.Equal(1.5, cal.CalendarDaysFractional(#7/1/2024#, #7/2/2024 12:00:00 PM#, "", ""))
        Assert.False(cal.IsValidExpiryDay(#7/6/2024 10:00:00 AM#, "EUR", "USD"))
    End Sub

    <Fact>
    Public Sub OptionQuoteGivesPriceGreeksForwardAndStatus()
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        Dim callQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Call, 1.1, #8/5/2024#)
        Dim putQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Put, 1.1, #8/5/2024#)

        ' The 1M expiry takes the New York 10:00 cut (14:00 UTC in summer).
        Assert.Equal(#8/5/2024 2:00:00 PM#, callQuote.ExpirationDate)
        Assert.Equal(PriceDataStatus.Valid, callQuote.Status())
        Assert.Equal(PriceDataStatus.Valid, putQuote.Status())
        ' Spot mid 1.1, 33 days and 2 hours, 5% against 3%: forward 1.1 * (1 + 0.05 t) / (1 + 0.03 t), t = days / 360.
        Dim t As Double = callQuote.DaysToExpire / 360
        Assert.Equal(1.1 * (1 + 0.05 * t) / (1 + 0.03 * t), callQuote.ForwardRate(PriceValueTypes.Mid), 6)
        ' At the money with 8% volatility: about 0.0116 for the call and 0.0096 for the put.
        Dim callMid As Double = callQuote.PriceData(PriceValueTypes.Mid)
        Dim putMid As Double = putQuote.PriceData(PriceValueTypes.Mid)
        Assert.InRange(callMid, 0.0113, 0.0118)
        Assert.InRange(putMid, 0.0093, 0.0098)
        ' The 4% spread moves the part above the forward's intrinsic value by 2% each side.
        Dim intrinsic As Double = callQuote.ForwardRate(PriceValueTypes.Mid) - 1.1
        Assert.Equal((callMid - intrinsic) * 1.02 + intrinsic, callQuote.PriceData(PriceValueTypes.Ask), 5)
        Assert.Equal((callMid - intrinsic) * 0.98 + intrinsic, callQuote.PriceData(PriceValueTypes.Bid), 5)
        Assert.InRange(callQuote.GreekData(GreekValueTypes.Delta, PriceValueTypes.Bid), 0.5, 0.6)
        Assert.InRange(putQuote.GreekData(GreekValueTypes.Delta, PriceValueTypes.Bid), -0.5, -0.4)
        Assert.Equal(1.1, putQuote.GreekData(GreekValueTypes.Strike, PriceValueTypes.Bid), 6)

        Dim ladder As IOptionQuoteRange = New COptionQuoteRange(prices, TradeTime)
        ladder.ExpirationDate = #8/5/2024#
        ladder.Size = 5
        ladder.StrikeIncrement = 0.005
        ladder.PercentageOutOfMoney = 0.4
        ' Calls: 5 - 2 = 3 strikes up to the money, around the 1.1000 mid.
        Assert.Equal({1.09, 1.095, 1.1, 1.105, 1.11}, Enumerable.Range(1, ladder.Count).Select(Function(i) ladder.StrikePrice(i)).ToArray())
        Assert.Equal(3, ladder.AtTheMoneyIndex)
        Assert.Equal(1.1, ladder(3).StrikePrice)
    End Sub

    <Fact>
    Public Sub CompanyPricesExportImportAndDiff()
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        Dim exported As String = prices.ExportXml()
        Dim copy As ICompanyPrices = LoadCompanyPrices(exported)
        Assert.Equal(exported, copy.ExportXml())
        Assert.Equal(1.1002, copy.Prices.PriceData(PriceValueTypes.Ask))
        Assert.Equal(#10/3/2024 2:00:00 PM#, copy.SettingsModels(0).PricesSettings("3M", TradeTime).ExpirationDate)
        Assert.Equal(100000.0, copy.Settings.GetSAMData(SAMDataValues.ContractSize))

        ' The diff carries the new ask, and of the settings each tenor's expiry plus the new 3M spread.
        copy.Prices.ImportXmlMerge("<PriceData Ask=""1.1004"" />")
        copy.SettingsModels(0).PricesSettings("3M", TradeTime).ImportXmlMerge("<PricesSettings SpreadPerc=""5"" />")
        Dim diff As New XmlDocument
        diff.LoadXml(prices.ExportXmlDiff(copy))
        Assert.Equal("1.1004", diff.SelectSingleNode("/CompanyPrices/Prices/Ask").InnerText.Trim())
        Assert.Null(diff.SelectSingleNode("/CompanyPrices/Prices/Bid"))
        Assert.Equal(2, diff.SelectNodes("//PricesSettings[@ExpiryDate]").Count)
        Dim changed As XmlNodeList = diff.SelectNodes("//PricesSettings[@SpreadPerc]")
        Assert.Equal(1, changed.Count)
        Assert.Equal("5", changed(0).Attributes("SpreadPerc").Value)
        Assert.StartsWith("10/03/2024", changed(0).Attributes("ExpiryDate").Value)
        diff.LoadXml(prices.ExportXmlDiff(LoadCompanyPrices()))
        Assert.Null(diff.SelectSingleNode("/CompanyPrices/Prices"))
        Assert.Null(diff.SelectSingleNode("//@SpreadPerc"))

        Dim settings As IPricesSettings = prices.SettingsModels(0).PricesSettings("1M", TradeTime)
        Dim settingsCopy As IPricesSettings = New CPricesSettings(prices)
        settingsCopy.ImportXml(settings.ExportXml())
        Assert.Equal(settings.ExportXml(), settingsCopy.ExportXml())
        Assert.Equal(4.0, settingsCopy.SettingsData(SettingValueTypes.SpreadPerc))
    End Sub

    <Fact>
    Public Sub SymbolsLoadAndLookUp()
        Dim symbols As ISymbolCollection = New CSymbolCollection()
        symbols.ImportXML(SymbolsXml)
        Assert.Equal(2, symbols.Count())
        Assert.Equal(2, symbols("USDJPY").ID)
        Assert.Equal("EURUSD", symbols("EUR/USD").Symbol)
        Assert.Equal("USDJPY", symbols(2).Symbol)
        Assert.Equal("JPY", symbols("USDJPY").CCY2)
        Assert.Equal(0.0001, symbols(1).PipSize)
        Assert.False(symbols.Contains("GBPUSD"))
    End Sub

End Class
