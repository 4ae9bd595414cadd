''' <summary>The rules the jobs rest on: calendar edges, missing data, put/call symmetry, settings history.</summary>
Public Class RuleTests

    <Fact>
    Public Sub RollTimeFollowsNewYorkDaylightTime()
        Dim cal As IFXCalendar = TestRemote.SharedCalendar
        ' 17:00 New York: 21:00 UTC from the second Sunday of March, 22:00 UTC before it.
        Assert.Equal(#3/9/2024 10:00:00 PM#, cal.RollTimeUTC(#3/9/2024 3:00:00 PM#, "EUR", "USD", True))
        Assert.Equal(#3/10/2024 9:00:00 PM#, cal.RollTimeUTC(#3/10/2024 3:00:00 PM#, "EUR", "USD", True))
        Assert.Equal(#11/4/2024 10:00:00 PM#, cal.RollTimeUTC(#11/4/2024 3:00:00 PM#, "EUR", "USD", True))
        ' After the roll the next day applies, and a holiday or weekend pushes the business day on.
        Assert.Equal(#7/3/2024#, cal.CurrentCalendarDay(#7/3/2024 9:00:00 PM#, "EUR", "USD", True))
        Assert.Equal(#7/4/2024#, cal.CurrentCalendarDay(#7/3/2024 9:00:01 PM#, "EUR", "USD", True))
        Assert.Equal(#7/5/2024#, cal.CurrentBusinessDay(#7/3/2024 9:30:00 PM#, "EUR", "USD", True).Date)
    End Sub

    <Fact>
    Public Sub TenorAndDayCountEdges()
        Dim cal As IFXCalendar = TestRemote.SharedCalendar
        ' The tenor names are hidden strings, so a named tenor is unknown and fails.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() cal.ExpiryDate(#7/2/2024 10:00:00 AM#, "1M", "EUR", "USD"))
        Assert.Contains("1M", ex.Message)
        ' Past expiries count no days, and the fractional count never reaches zero.
        Assert.Equal(0, cal.CalendarDaysCount(#7/10/2024 10:00:00 AM#, #7/8/2024#, "EUR", "USD"))
        Assert.Equal(0, cal.BusinessDaysCount(#7/10/2024 10:00:00 AM#, #7/8/2024#, "EUR", "USD"))
        Assert.Equal(0.00001, cal.CalendarDaysFractional(#7/10/2024#, #7/8/2024#, "", ""))
        ' A day after the roll is counted from the next day.
        Assert.Equal(6, cal.CalendarDaysCount(#7/1/2024 11:00:00 PM#, #7/8/2024#, "EUR", "USD"))
        ' Holidays of either currency block spot: Christmas and St Stephen move EUR/USD spot to the 27th.
        Assert.Equal(#12/27/2024#, cal.SpotDate("EUR", "USD", #12/23/2024 10:00:00 AM#).Date)
    End Sub

    <Fact>
    Public Sub MissingDataFollowsNoDataBehavior()
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        DirectCast(prices, CCompanyPrices).UseSharedOptionPriceCache = True
        ' The cut is set, since without settings the expiry would lose the cut they give.
        Dim first As IOptionQuote = NewQuote(prices, fxbOptionType.Call, 1.1, #8/5/2024#)
        first.CutTime = New TimeSpan(14, 0, 0)
        Dim good As Double = first.PriceData(PriceValueTypes.Bid)
        prices.SettingsModels(0).ClearSettings()

        Dim quote As IOptionQuote = NewQuote(prices, fxbOptionType.Call, 1.1, #8/5/2024#)
        quote.CutTime = New TimeSpan(14, 0, 0)
        Assert.Equal(PriceDataStatus.Invalid, quote.Status(PriceValueTypes.Bid))
        Assert.Equal(PriceDataStatus.Disabled, quote.Status())
        Assert.Equal(0.0, quote.PriceData(PriceValueTypes.Bid))
        DirectCast(quote, COptionQuote).NoDataBehavior = NoDataHandlingMode.GetNoDataPriceFromCacheOrReturnNoData
        Assert.Equal(good, quote.PriceData(PriceValueTypes.Bid))
        DirectCast(quote, COptionQuote).NoDataBehavior = NoDataHandlingMode.Exception
        Assert.ThrowsAny(Of Exception)(Function() quote.PriceData(PriceValueTypes.Bid))
    End Sub

    <Fact>
    Public Sub PutAndCallAreSymmetric()
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        For Each strike As Double In {1.08, 1.1, 1.12}
            Dim callQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Call, strike, #8/5/2024#)
            Dim putQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Put, strike, #8/5/2024#)
            ' Parity: call - put = spot e^(-rf t) - strike e^(-rd t), with spot mid 1.1, 5% and 3%.
            Dim t As Double = callQuote.DaysToExpire / 365
            Assert.Equal(1.1 * Math.Exp(-0.03 * t) - strike * Math.Exp(-0.05 * t),
                         callQuote.PriceDataUnrounded(PriceValueTypes.Mid) - putQuote.PriceDataUnrounded(PriceValueTypes.Mid), 9)
            Assert.Equal(1.0, callQuote.GreekDataRaw(GreekValueTypes.Delta, PriceValueTypes.Mid) - putQuote.GreekDataRaw(GreekValueTypes.Delta, PriceValueTypes.Mid), 2)
        Next
        ' In the common contract style a call names its other leg: it is priced as the vanilla put,
        ' and it is in the money below the spot.
        For Each strike As Double In {1.08, 1.12}
            Dim common As IOptionQuote = NewQuote(prices, fxbOptionType.Call, strike, #8/5/2024#)
            DirectCast(common, COptionQuote).ContractStyle = OptionContractStyle.Common
            Assert.Equal(NewQuote(prices, fxbOptionType.Put, strike, #8/5/2024#).PriceData(PriceValueTypes.Mid), common.PriceData(PriceValueTypes.Mid))
            Assert.Equal(strike < 1.1, common.InTheMoney(PriceValueTypes.Bid))
        Next
    End Sub

    <Fact>
    Public Sub SettingsHistoryGivesTheEntryInForce()
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        Dim model As ICompanySettings = prices.SettingsModels(0)
        Dim later As IPricesSettings = New CPricesSettings(prices)
        later.ImportXml("<PricesSettings Tenor=""1M"" ExpirationSetting=""1"" ExpiryDate=""08/05/2024 00:00:00"" EntryDate=""07/03/2024 09:00:00"" SpreadPerc=""6"" />")
        model.Add(later)
        Assert.Equal(4.0, model.PricesSettings("1M", #7/3/2024 8:59:59 AM#).SettingsData(SettingValueTypes.SpreadPerc))
        Assert.Equal(6.0, model.PricesSettings("1M", #7/3/2024 9:00:00 AM#).SettingsData(SettingValueTypes.SpreadPerc))
        Assert.Same(later, model.PricesSettings(#8/5/2024#))
        Assert.Null(model.PricesSettings("2M", TradeTime))
    End Sub

End Class
