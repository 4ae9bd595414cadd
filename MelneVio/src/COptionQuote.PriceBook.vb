Imports IxroLor

Partial Public Class COptionQuote
    Implements IOptionQuote, IDisposable

    ''' <summary>
    ''' The price types every depth build prices together, so greeks and calculations find bid and
    ''' ask data whichever price was asked for first.
    ''' </summary>
    Private Shared ReadOnly DepthPriceTypes As PriceValueTypes() = {
        PriceValueTypes.Bid, PriceValueTypes.Ask, PriceValueTypes.Mid,
        PriceValueTypes.TraderBid, PriceValueTypes.TraderAsk, PriceValueTypes.Live}

    ''' <summary>Straight-line interpolation of y at x between (x0, y0) and (x1, y1); y0 when x0 = x1.</summary>
    Friend Shared Function Interpolate(ByVal x As Double, ByVal x0 As Double, ByVal x1 As Double, ByVal y0 As Double, ByVal y1 As Double) As Double
        If x1 = x0 Then Return y0
        Return y0 + (y1 - y0) * (x - x0) / (x1 - x0)
    End Function

    ''' <summary>
    ''' The volatility of an expiry between two settings pillars, blended in square-root time by
    ''' the pillars' volatility weights. Failed on either side fails the blend. Out of range on
    ''' one side only is accepted while the expiry is at most allowOneOutOfRangeMaxDTE calendar
    ''' days away; otherwise out of range stays.
    ''' </summary>
    Private Function BuildVolatilityCache(ByVal target As CFXCalendar.dteDayCache, ByVal timeToExpiry As Double,
                                          ByVal lowerDays As CFXCalendar.dteDayCache, ByVal upperDays As CFXCalendar.dteDayCache,
                                          ByVal lower As volStatusCache, ByVal upper As volStatusCache,
                                          ByVal allowOneOutOfRangeMaxDTE As Integer) As volCache
        Dim status As genericStatus = genericStatus.Success
        If lower.Status = genericStatus.Failed OrElse upper.Status = genericStatus.Failed Then
            status = genericStatus.Failed
        ElseIf lower.Status = genericStatus.OutOfRange AndAlso upper.Status = genericStatus.OutOfRange Then
            status = genericStatus.OutOfRange
        ElseIf lower.Status = genericStatus.OutOfRange OrElse upper.Status = genericStatus.OutOfRange Then
            If target.calendar > allowOneOutOfRangeMaxDTE Then status = genericStatus.OutOfRange
        End If
        Dim raw As Double = CalculateForwardValueFromPair(target, timeToExpiry, lowerDays, upperDays, lower.Raw, upper.Raw)
        Dim trader As Double = CalculateForwardValueFromPair(target, timeToExpiry, lowerDays, upperDays, lower.Trader, upper.Trader)
        Return volCache.CreateCache(volStatusCache.CreateCache(raw, trader, status, lower.Strike, lower.Underlying), lower, upper)
    End Function

    ''' <summary>
    ''' The core pricing routine. Builds the option's depth when it is missing or stale, then reads
    ''' the best entry: the raw value when gr is True, else the trader value, with the company's
    ''' option increments when incs is True (bid lowered, ask raised). SpotPrice and StrikePrice
    ''' give the underlying and the strike used; BidSecondary and AskSecondary the second entry of
    ''' the bid and ask depth. Without data, NoDataBehavior decides: Exception throws,
    ''' GetNoDataPriceFromCacheOrReturnNoData gives the last good price or 0, clone gives the
    ''' entry's value as it is, or 0.
    ''' </summary>
    Private Function GetPriceValue(ByVal priceType As PriceValueTypes, ByVal gr As Boolean, ByVal incs As Boolean) As Double
        Dim data As accountOptionDataCache
        Select Case priceType
            Case PriceValueTypes.SpotPrice
                data = EnsureDepth(PriceValueTypes.Mid)
                If data Is Nothing Then Return GetAveragePrice(_companyPrices.Prices, PriceSource.SiteCore)
                Return data.underlyingRate
            Case PriceValueTypes.StrikePrice
                data = EnsureDepth(PriceValueTypes.Mid)
                If data Is Nothing Then Return _cachedForeignRate.GetValueOrDefault()
                Return data.Strike
            Case PriceValueTypes.BidSecondary, PriceValueTypes.AskSecondary
                Dim side As PriceValueTypes = If(priceType = PriceValueTypes.BidSecondary, PriceValueTypes.Bid, PriceValueTypes.Ask)
                EnsureDepth(side)
                Dim depth As accountOptionDataCacheList = OptionDepth(side)
                data = Nothing
                If depth IsNot Nothing AndAlso depth.Count > 0 Then data = depth(Math.Min(1, depth.Count - 1))
            Case Else
                data = EnsureDepth(priceType)
        End Select

        Dim value As Double
        If data Is Nothing OrElse data.status = PriceDataStatus.Invalid Then
            Select Case NoDataBehavior
                Case NoDataHandlingMode.Exception
                    Dim levels As priceDataLevels = Nothing
                    getSortedPriceDepth.PriceLevelsByType.TryGetValue(priceType, levels)
                    Throw New Exception("No " & priceType.ToString() & " price for the option", If(levels Is Nothing, Nothing, levels.Exception))
                Case NoDataHandlingMode.GetNoDataPriceFromCacheOrReturnNoData
                    Dim cached As CCompanyPrices.CachedOptionPrice = CachedPrice(priceType)
                    If cached Is Nothing Then Return 0
                    SyncLock cached
                        cached.Prices.TryGetValue(priceType, value)
                    End SyncLock
                    Return value
                Case Else
                    If data Is Nothing Then Return 0
            End Select
        End If

        value = If(gr, data.value.Raw, data.value.Trader)
        If incs AndAlso _companyPrices2 IsNot Nothing Then
            Select Case priceType
                Case PriceValueTypes.Bid, PriceValueTypes.TraderBid, PriceValueTypes.BidSecondary
                    value -= _companyPrices2.OptionBidIncrement
                Case PriceValueTypes.Ask, PriceValueTypes.TraderAsk, PriceValueTypes.AskSecondary
                    value += _companyPrices2.OptionAskIncrement
            End Select
        End If
        If data.status <> PriceDataStatus.Invalid Then
            Dim cached As CCompanyPrices.CachedOptionPrice = CachedPrice(priceType)
            If cached IsNot Nothing Then
                SyncLock cached
                    cached.Prices(priceType) = value
                End SyncLock
            End If
        End If
        Return value
    End Function

    Private Function CachedPrice(ByVal priceType As PriceValueTypes) As CCompanyPrices.CachedOptionPrice
        If _companyPrices2 Is Nothing Then Return Nothing
        Try
            Return _companyPrices2.GetCachedOptionPrice(CInt(priceType), internalOptionType, ExpirationDate, _cachedForeignRate, _cachedDomesticRate)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The best depth entry of the price type, after building the depth of all price types when
    ''' the type has none yet or its entry needs recalculating. A current quote without overrides
    ''' uses the depth cache its account shares.
    ''' </summary>
    Private Function EnsureDepth(ByVal priceType As PriceValueTypes) As accountOptionDataCache
        If UseSharedPriceDepthCache AndAlso _companyPrices2 IsNot Nothing AndAlso OptionIsCurrent AndAlso Not HasAnyOverride() Then
            _priceDepthCache = _companyPrices2.GetSharedDepthCache()
        End If
        Dim entry As OptionQuoteCache.OptionCacheEntry = getSortedPriceDepth
        SyncLock entry.SyncRoot
            Dim depth As accountOptionDataCacheList = Nothing
            If entry.AccountDataByType.TryGetValue(priceType, depth) AndAlso depth.Count > 0 Then
                Dim stale As Boolean
                Try
                    stale = depth(0).NeedsRecalculation(_cacheTimeoutMs, Me)
                Catch ex As Exception
                    stale = True
                End Try
                If Not stale Then Return depth(0)
            End If
            Dim types As New List(Of PriceValueTypes)(DepthPriceTypes)
            If Not types.Contains(priceType) Then types.Add(priceType)
            For Each pt As PriceValueTypes In types
                BuildDepth(entry, pt)
            Next
            entry.AccountDataByType.TryGetValue(priceType, depth)
            If depth Is Nothing OrElse depth.Count = 0 Then Return Nothing
            Return depth(0)
        End SyncLock
    End Function

    ''' <summary>
    ''' Prices the option once per settings feed and keeps the results sorted best first. A feed
    ''' with no settings model is skipped; a feed that fails leaves its error in the price levels
    ''' when no feed gives a price.
    ''' </summary>
    Private Sub BuildDepth(ByVal entry As OptionQuoteCache.OptionCacheEntry, ByVal priceType As PriceValueTypes)
        Dim list As New accountOptionDataCacheList
        Dim failure As Exception = Nothing
        Dim feeds As List(Of Integer) = UseSettingsFeeds
        For i As Integer = 0 To feeds.Count - 1
            Try
                Dim data As accountOptionDataCache = BuildAccountData(feeds(i), i, priceType, feeds)
                If data IsNot Nothing Then list.Add(data)
            Catch ex As Exception
                failure = ex
            End Try
        Next
        Dim sorted As accountOptionDataCacheList = SortOptionDepth(priceType, list)
        entry.AccountDataByType(priceType) = sorted
        If sorted.Count > 0 Then
            entry.PriceLevelsByType(priceType) = sorted(0).value
        Else
            entry.PriceLevelsByType(priceType) = priceDataLevels.Create(Nothing, 0.0, If(failure, New Exception("No settings for the option's feeds")))
        End If
    End Sub

    ''' <summary>
    ''' Prices the option from one feed: the feed's settings model gives the settings of the expiry
    ''' (or of the two expiries around it), rates and smile; the company's spot prices give the
    ''' underlying.
    ''' </summary>
    Private Function BuildAccountData(ByVal feedId As Integer, ByVal sortPriority As Integer, ByVal priceType As PriceValueTypes, ByVal feeds As List(Of Integer)) As accountOptionDataCache
        Dim feedInfo As OptionFeedInfo = _companyPrices2.SettingsFeeds(feedId)
        Dim model As CCompanySettings = TryCast(_companyPrices.SettingsModels(feedInfo(priceType)), CCompanySettings)
        If model Is Nothing Then Return Nothing
        Dim expiry As Date = ExpirationDate
        Dim pillars As List(Of IPricesSettings) = model.Pillars(expiry)
        If pillars.Count = 0 Then Return Nothing

        Dim optionDate As Date = GetDateOfOption(False)
        Dim sym As ISymbol = SymbolObject
        Dim calendar As CFXCalendar = CType(_companyPrices.Calendar, CFXCalendar)
        Dim targetDays As CFXCalendar.dteDayCache = calendar(optionDate, expiry, sym.CCY1, sym.CCY2)
        Dim contexts As New List(Of OptionPriceCache)
        Dim withTenors As Boolean = True
        For Each ps As IPricesSettings In pillars
            contexts.Add(New OptionPriceCache(ps, calendar(optionDate, ps.ExpirationDate, sym.CCY1, sym.CCY2)))
            If String.IsNullOrEmpty(ps.Tenor) Then withTenors = False
        Next
        Dim terms As InterpolationMode = InterpolationMode.InterpolateNonStandard
        If pillars.Count = 1 AndAlso pillars(0).ExpirationDate.Date = expiry.Date Then
            terms = InterpolationMode.ExactMatch
        ElseIf withTenors Then
            terms = InterpolationMode.InterpolateStandardTenors
        End If

        Dim rates As InterestRates
        If contexts.Count = 2 Then
            rates = CalculateInterestRates(targetDays, contexts(0).DayCache, contexts(1).DayCache, RatesOf(pillars(0)), RatesOf(pillars(1)))
        Else
            rates = New InterestRates(RatesOf(pillars(0)))
        End If
        If OverrideDomesticInterest.HasValue OrElse OverrideForeignInterest.HasValue Then
            rates = New InterestRates(New IRValues(OverrideDomesticInterest.GetValueOrDefault(rates.Domestic), OverrideForeignInterest.GetValueOrDefault(rates.Foreign)))
        End If

        Dim settingsSet As New SettingsSet(New DayCacheList(contexts, _companyPrices2.GetSettingTime(feedInfo(priceType)), terms, rates, targetDays,
                                                           ResolveFeedValue(pillars(0), feedInfo, pillars(0)), contexts(contexts.Count - 1).DayCache),
                                           targetDays, optionDate)
        Dim book As PriceBook = BuildPriceBook(feedInfo)
        Dim underlying As Double = book.GetLevel(priceType)
        Dim timeToExpiry As Double = CFXCalendar.DaysFractional(optionDate, expiry)
        Dim days As Double = feedInfo.CalculateYearFraction(targetDays, timeToExpiry)
        Dim daysInYear As Integer = targetDays.daysInYear
        Dim forward As Double = ComputeForwardRate(underlying, rates, days, daysInYear)

        Dim strike As Double
        If IsUsingStrike Then
            strike = _cachedForeignRate.GetValueOrDefault()
        Else
            strike = SolveVolatility(underlying, forward, targetDays, timeToExpiry, contexts(0), If(contexts.Count = 2, contexts(1), Nothing),
                                     days, feedInfo.Type, rates.Domestic, rates.Foreign)
        End If

        Dim statuses As New List(Of volStatusCache)
        For Each context As OptionPriceCache In contexts
            statuses.Add(ResolveVolatilityStatus(context.Settings, feedInfo.Type, strike, forward, False))
        Next
        Dim vol As volCache
        If contexts.Count = 2 Then
            vol = BuildVolatilityCache(targetDays, timeToExpiry, contexts(0).DayCache, contexts(1).DayCache, statuses(0), statuses(1), AllowOneOfOutRangeMaxDTE)
        Else
            vol = volCache.CreateCache(statuses(0))
        End If

        Dim premium As Double = ComputeOptionPrice(internalOptionType, underlying, strike, days, vol.Trader, rates, daysInYear)
        Dim delta As New valueCache(ComputeDelta(internalOptionType, underlying, strike, days, vol.Raw, rates.Domestic, rates.Foreign, daysInYear),
                                    ComputeDelta(internalOptionType, underlying, strike, days, vol.Trader, rates.Domestic, rates.Foreign, daysInYear))
        Dim site As New siteOptionDataCache(New premiumCache(premium, forward, strike, internalOptionType, priceType), feedInfo, vol, optionDate,
                                            rates, Nothing, settingsSet, delta, book)

        Return New accountOptionDataCache(site, Nothing, MaxVolatilityOrOpen(), SpreadOf(priceType, contexts, targetDays), MaxSettingsAgeOrOpen(),
                                          Model0Stamp(), False, feeds, timeToExpiry, sortPriority,
                                          If(_companyPrices2.DenyAnyInterpolationFeedIDs, New List(Of Integer)),
                                          If(_companyPrices2.AllowFixedInterpolationFeedIDs, New List(Of Integer)), True, _companyPrices2.CachedConfigs)
    End Function

    ''' <summary>The domestic and foreign interest rates a tenor's settings hold.</summary>
    Private Shared Function RatesOf(ByVal settings As IPricesSettings) As IRValues
        Return New IRValues(settings.SettingsData(SettingValueTypes.DomesticInterest), settings.SettingsData(SettingValueTypes.ForeignInterest))
    End Function

    ''' <summary>
    ''' The underlying of every price type: bid-side types read the bid, ask-side types the ask and
    ''' every other type the mid of the company's spot prices, or the override for all of them.
    ''' </summary>
    Private Function BuildPriceBook(ByVal feedInfo As OptionFeedInfo) As PriceBook
        Dim bid, ask, mid As CPrices.SpotPriceEntry
        Dim overrideValue As Object = OverrideUnderlyingValue
        If overrideValue IsNot Nothing Then
            bid = New CPrices.SpotPriceEntry(CDbl(overrideValue), CDbl(overrideValue), CDbl(overrideValue))
            ask = bid
            mid = bid
        Else
            Dim spot As CPrices = CType(_companyPrices.Prices, CPrices)
            Dim levels As Dictionary(Of PriceValueTypes, CPrices.spotPriceCacheBase) = spot.PriceData.BuildSpotCaches(spot)
            bid = New CPrices.SpotPriceEntry(levels(PriceValueTypes.Bid))
            ask = New CPrices.SpotPriceEntry(levels(PriceValueTypes.Ask))
            mid = New CPrices.SpotPriceEntry(levels(PriceValueTypes.Mid))
        End If
        Dim prices As New Dictionary(Of PriceValueTypes, CPrices.SpotPriceEntry)
        For Each pt As PriceValueTypes In [Enum].GetValues(GetType(PriceValueTypes))
            Select Case pt
                Case PriceValueTypes.Bid, PriceValueTypes.TraderBid, PriceValueTypes.BidSecondary, PriceValueTypes.bid_fallthru, PriceValueTypes.HiBid
                    prices(pt) = bid
                Case PriceValueTypes.Ask, PriceValueTypes.TraderAsk, PriceValueTypes.AskSecondary, PriceValueTypes.ask_fallthru, PriceValueTypes.LoAsk
                    prices(pt) = ask
                Case Else
                    prices(pt) = mid
            End Select
        Next
        Return New PriceBook(prices, internalOptionType, feedInfo, 0)
    End Function

    ''' <summary>
    ''' The spread in percent a bid or ask premium gets: the settings' spread, at least their
    ''' minimum spread, interpolated between two pillars. Other price types get none.
    ''' </summary>
    Private Shared Function SpreadOf(ByVal priceType As PriceValueTypes, ByVal contexts As List(Of OptionPriceCache), ByVal target As CFXCalendar.dteDayCache) As Double
        Select Case priceType
            Case PriceValueTypes.Bid, PriceValueTypes.Ask, PriceValueTypes.TraderBid, PriceValueTypes.TraderAsk
            Case Else
                Return 0
        End Select
        Dim spreads As New List(Of Double)
        For Each context As OptionPriceCache In contexts
            spreads.Add(Math.Max(context.Settings.SettingsData(SettingValueTypes.SpreadPerc), context.Settings.SettingsData(SettingValueTypes.MinSpreadPerc)))
        Next
        If spreads.Count = 2 Then
            Return Interpolate(target.calendar, contexts(0).DayCache.calendar, contexts(1).DayCache.calendar, spreads(0), spreads(1))
        End If
        Return spreads(0)
    End Function

    ''' <summary>The company's volatility cap; none set (0) or unreadable means no cap.</summary>
    Private Function MaxVolatilityOrOpen() As Double
        Dim cap As Double = 0
        Try
            cap = _companyPrices2.MaxVolatility
        Catch ex As Exception
        End Try
        If cap <= 0 Then cap = Double.MaxValue
        Return cap
    End Function

    ''' <summary>The configured settings age limit; unreadable configuration means no limit.</summary>
    Private Function MaxSettingsAgeOrOpen() As Double
        Try
            Return MaxTradeableSettingsAgeMilliseconds
        Catch ex As Exception
            Return Double.MaxValue
        End Try
    End Function

    ''' <summary>The stamp of model 0, which a cached entry must still match to be reused.</summary>
    Private Function Model0Stamp() As Date
        Dim model0 As CCompanySettings = TryCast(_companyPrices.SettingsModels(0), CCompanySettings)
        If model0 Is Nothing Then Return Date.MinValue
        Return model0.getLastStartOfDay()
    End Function

End Class
