' Shared helpers interpolate interest rates and volatilities between a near and a far pillar day,
' and instance members check for overrides and fetch cached price depth. CalculateInterestRates
' picks a rate set based on which neighbouring rate sets are present; its list overload simply
' passes on the first two pillars. CalculateForwardValueFromPair puts two volatilities into a list
' for CalculateForwardValue. That method scales each volatility by the square root of its year
' fraction, interpolates, then divides the scaling back out. getSortedPriceDepth replaces its
' cache store whenever the account cache has been reset since the store was created.
Imports IxroLor

Imports EDF = MelneVio.CFXCalendar

Partial Public Class COptionQuote
    Implements IDisposable
    Implements IOptionQuote

    Friend Shared Function CalculateInterestRates( _
    ByVal target As EDF.dteDayCache, ByVal lower As EDF.dteDayCache, _
    ByVal upper As EDF.dteDayCache, ByRef lowerRates As IRValues, ByRef upperRates As IRValues) _
    As InterestRates
        Dim interpolated As IRValues = Nothing
        If Not (lowerRates Is Nothing) AndAlso Not (upperRates Is Nothing) Then _
        interpolated = New IRValues( _
        Interpolate( _
        target.calendar, lower.calendar, upper.calendar, lowerRates.Domestic, upperRates.Domestic), _
        Interpolate( _
        target.calendar, lower.calendar, upper.calendar, lowerRates.Foreign, upperRates.Foreign))
        ' Neither set gives modSharedFunctions.InterestRateSet, one set is used alone, and both
        ' give the interpolated values together with both endpoints.
        Return If((upperRates Is Nothing), If(lowerRates Is Nothing, modSharedFunctions.InterestRateSet, New InterestRates(lowerRates)), If(lowerRates Is Nothing, _
        New InterestRates(upperRates), New InterestRates(interpolated, lowerRates, upperRates)))
    End Function
    Friend Shared Function CalculateInterestRates( _
    ByVal target As EDF.dteDayCache, ByVal pillars As List(Of EDF.dteDayCache), _
    ByRef lowerRates As IRValues, ByRef upperRates As IRValues) _
    As InterestRates
        ' Only the first two pillars are read, so a list with fewer than two elements throws.
        Return CalculateInterestRates(target, pillars(0), pillars(1), lowerRates, upperRates)
    End Function

    Private Shared Function CalculateForwardValue( _
    ByVal valueDay As EDF.dteDayCache, _
    ByVal days As Double, ByVal nearDay As EDF.dteDayCache, _
    ByVal farDay As EDF.dteDayCache, ByVal volatilities As List(Of Double)) As Double
        ' A single volatility, or a missing pillar, returns the near volatility as it is, with no
        ' interpolation.
        If volatilities.Count = 1 Then Return volatilities(0)
        If nearDay Is Nothing OrElse farDay Is Nothing Then Return volatilities(0)
        Dim _weightedSpotVolatility1 As Double
        Dim _weightedSpotVolatility2 As Double
        If valueDay.calendar <> 0 Then
            Dim l As List(Of Double)
            l = New List(Of Double)
            ' Scales each volatility by the square root of its pillar's year fraction, e.g. 0.2 at
            ' 90 days in a 360-day year gives 0.2 × 0.5 = 0.1.
            l.Add(volatilities(0) * _
            Math.Sqrt(nearDay.calendar / valueDay.daysInYear))
            l.Add(volatilities(1) * _
            Math.Sqrt(farDay.calendar / valueDay.daysInYear))
            Dim point As Double = valueDay.volweight
            Dim nearPoint As Double = nearDay.volweight
            Dim farPoint As Double = farDay.volweight
            ' Equal vol weights give no span between the pillars, so calendar days become the
            ' interpolation axis instead.
            If nearPoint = farPoint Then
                point = valueDay.calendar
                nearPoint = nearDay.calendar
                farPoint = farDay.calendar
            End If
            ' Dividing by the square root of the value day's year fraction turns the interpolated
            ' scaled value back into an annual volatility.
            Return Interpolate( _
            point, nearPoint, farPoint, l(0), l(1)) / Math.Sqrt(valueDay.calendar / _
            valueDay.daysInYear)
        End If
        ' Reached only when the value day has zero calendar days, so the days argument takes its
        ' place, and a zero near weight becomes 0.1.
        Dim nearWeight As Double = nearDay.volweight
        If nearWeight = 0 Then nearWeight = 0.1

        _weightedSpotVolatility2 = (volatilities(1) * Math.Sqrt(farDay.calendar / valueDay.daysInYear))
        _weightedSpotVolatility1 = _
            nearWeight * days / (nearWeight * days + farDay.volweight) * _weightedSpotVolatility2 / _
            Math.Sqrt(days / valueDay.daysInYear)

        Return _weightedSpotVolatility1
    End Function
    Friend Shared Function CalculateForwardValueFromPair( _
        ByVal valueDay As EDF.dteDayCache, ByVal days As Double, _
        ByVal nearDay As EDF.dteDayCache, ByVal farDay As EDF.dteDayCache, _
        ByVal _weight1 As Double, ByVal _weight2 As Double) As Double
        Dim values As List(Of Double)
        values = New List(Of Double)
        values.Add(_weight1)
        values.Add(_weight2)
        Return CalculateForwardValue( _
        valueDay, days, nearDay, farDay, values)
    End Function
    ''' <summary>
    ''' Returns True as soon as any override in the chain is set, and only when all are unset does
    ''' the result depend on OverrideAggregateFeedType.
    ''' </summary>
    Private Function HasAnyOverride() As Boolean
        Dim _override_1 As Double?
        Dim _override_2 As Date?
        Dim _override_3 As AggregateFeedType?
        If (OverrideVolatility Is Nothing) Then
            _override_1 = OverrideForwardRate
            If Not (_override_1.HasValue) Then
                _override_1 = OverrideDomesticInterest
                If Not (_override_1.HasValue) Then
                    _override_1 = OverrideForeignInterest
                    If Not (_override_1.HasValue) Then
                        _override_2 = OverrideDateOfOption
                        If Not (_override_2.HasValue) Then
                            If OverrideUnderlyingValue Is Nothing Then
                                _override_3 = OverrideAggregateFeedType
                                Return _override_3.HasValue
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return True
    End Function

    Private ReadOnly Property getSortedPriceDepth() As OptionQuoteCache.OptionCacheEntry
        Get
            TraceScope("")
            ' A store created before the account cache reset date is discarded, so entries from
            ' before the reset are not reused.
            If (Not (_companyPrices2 Is Nothing) AndAlso _
            (_priceDepthCache.CreatedUtc < _
            _companyPrices2.AccountCacheResetDate)) Then
                _priceDepthCache = New OptionQuoteCache.OptionCacheStore
            End If
            Dim entry As OptionQuoteCache.OptionCacheEntry
            ' The entry is keyed by feed setting, option type, expiry and the cached foreign and
            ' domestic rates.
            entry = _priceDepthCache.GetOrCreateEntry( _
            UseSettingsFeeds, internalOptionType, ExpirationDate, _cachedForeignRate, _cachedDomesticRate)
            TraceScope("")
            Return entry
        End Get
    End Property

End Class
