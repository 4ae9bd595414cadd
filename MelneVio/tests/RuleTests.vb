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
        ' and it is in the money above the spot.
        For Each strike As Double In {1.08, 1.12}
            Dim common As IOptionQuote = NewQuote(prices, fxbOptionType.Call, strike, #8/5/2024#)
            DirectCast(common, COptionQuote).ContractStyle = OptionContractStyle.Common
            Assert.Equal(NewQuote(prices, fxbOptionType.Put, strike, #8/5/2024#).PriceData(PriceValueTypes.Mid), common.PriceData(PriceValueTypes.Mid))
            Assert.Equal(strike > 1.1, common.InTheMoney(PriceValueTypes.Bid))
        Next
    End Sub

    <Fact>
    Public Sub GreeksAnswerUnderTheirNames()
        ' Garman-Kohlhagen for the at-the-money call on the mid: spot 1.1, 8%, rates 5% and 3%.
        Dim quote As IOptionQuote = NewQuote(LoadCompanyPrices(), fxbOptionType.Call, 1.1, #8/5/2024#)
        Dim t As Double = quote.DaysToExpire / 365
        Dim d1 As Double = (0.05 - 0.03 + 0.08 ^ 2 / 2) * t / (0.08 * Math.Sqrt(t))
        Dim density As Double = Math.Exp(-d1 ^ 2 / 2) / Math.Sqrt(2 * Math.PI)
        ' N(d1): a half plus the density summed from 0 to d1 (midpoint rule).
        Dim cumulative As Double = 0.5 + Enumerable.Range(0, 100).Sum(Function(i) Math.Exp(-(d1 * (i + 0.5) / 100) ^ 2 / 2)) * d1 / 100 / Math.Sqrt(2 * Math.PI)
        Dim discount As Double = Math.Exp(-0.03 * t)
        ' Gamma per 100 pips (0.01 of spot); vega and the foreign rate's rho per 1%.
        Assert.Equal(discount * density / (1.1 * 0.08 * Math.Sqrt(t)) * 0.01, quote.GreekDataRaw(GreekValueTypes.Gamma, PriceValueTypes.Mid), 0.000001)
        Assert.Equal(discount * 1.1 * Math.Sqrt(t) * density / 100, quote.GreekDataRaw(GreekValueTypes.Vega, PriceValueTypes.Mid), 0.00000001)
        Assert.Equal(-t * discount * 1.1 * cumulative / 100, quote.GreekDataRaw(GreekValueTypes.psi, PriceValueTypes.Mid), 0.00000001)
    End Sub

    <Fact>
    Public Sub InTheMoneyComparesStrikeWithSpot()
        ' Spot 1.0998/1.1002: a call struck below it and a put struck above it are in the money.
        ' The spot is read from the priced quote, so each is priced first.
        Dim prices As ICompanyPrices = LoadCompanyPrices()
        For Each strike As Double In {1.08, 1.12}
            Dim callQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Call, strike, #8/5/2024#)
            Dim putQuote As IOptionQuote = NewQuote(prices, fxbOptionType.Put, strike, #8/5/2024#)
            callQuote.PriceData(PriceValueTypes.Bid)
            putQuote.PriceData(PriceValueTypes.Bid)
            Assert.Equal(strike < 1.1, callQuote.InTheMoney(PriceValueTypes.Bid))
            Assert.Equal(strike > 1.1, putQuote.InTheMoney(PriceValueTypes.Bid))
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
