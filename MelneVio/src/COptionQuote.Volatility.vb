' Derives a volatility for the option quote and computes its greeks. The volatility is an
' override, a two-winged quadratic smile in strike over reference rate, or a polynomial in
' log-moneyness for some feed types. Inputs and output are clamped, and a status is recorded
' alongside the result. Greeks are computed from cached account option data, either for one price
' type or from bid and ask averages, and are exposed through interface methods that round the
' results. Feed selection walks the configured feed list to find the first feed whose bid price
' type has a settings model.
Option Strict On
Imports IxroLor

Partial Public Class COptionQuote
    Implements IDisposable, IOptionQuote

#Region "Variables and declarations section"

#End Region

#Region "VOLATILITY - RELATED"
    ''' <summary>
    ''' Checks all pre-conditions for a smile based volatility and returns the volatility together with its status
    ''' </summary>
    ''' <param name="p_prices">Settings data class</param>
    ''' <param name="p_feedType">The type of feed</param>
    ''' <param name="p_strike">The strike</param>
    ''' <param name="p_fx">The reference rate</param>
    ''' <param name="p_throwExceptions">When False, a strike or rate outside the allowed range marks the result as out of range</param>
    Private Function ResolveVolatilityStatus(ByRef p_prices As IPricesSettings, _
                                             ByVal p_feedType As FeedTypes, ByVal p_strike As Double, _
                                             ByVal p_fx As Double, ByVal p_throwExceptions As Boolean) As volStatusCache

        Dim l_strike As Double
        Dim l_fx As Double
        Dim l_market As Double
        Dim l_FXToUse As Double
        Dim l_min As Double
        Dim l_max As Double
        Dim l_tmpMax As Double
        Dim l_pricesError As Boolean
        Dim l_maxVolMultipleOfAtm As Double
        Dim l_status As genericStatus

        ' The status starts as Success and later checks can downgrade it. A Failed result from the
        ' final check replaces an earlier OutOfRange.
        l_status = genericStatus.Success
        'when overriding the volatility, just return the overridden volatility
        If Me.OverrideVolatility IsNot Nothing Then
            ' The override path returns the override as the volatility, with the unclamped strike
            ' and rate and Success status. It skips the ATM check, the clamping and the cap.
            l_FXToUse = CDbl(OverrideVolatility)
            l_strike = p_strike
            l_fx = p_fx
            GoTo checkVolFinished
        End If

        ' Not (x > 0) also catches NaN. On this path the volatility is 0 and the strike and rate
        ' in the cache are 0, because they have not been set yet.
        l_market = p_prices.SettingsData(SettingValueTypes.VolOriginAtm)
        If Not (l_market > 0) Then
            l_FXToUse = 0
            l_status = genericStatus.Failed
            GoTo checkVolFinished
        End If

        ' The strike bounds depend on the feed type, and the same bounds clamp both the strike and
        ' the reference rate.
        l_min = p_prices.MinimumStrike(p_feedType)
        l_max = p_prices.MaximumStrike(p_feedType)

        Try
            ' The cap is the ATM volatility times the multiple, so ATM 10 with multiple 3 gives a
            ' cap of 30. A multiple at Double.MaxValue is used directly so the product cannot
            ' become infinity. Any exception while reading the multiple leaves the volatility
            ' uncapped.
            l_maxVolMultipleOfAtm = _companyPrices2.MaxVolatilityMultipleOfAtm
            If l_maxVolMultipleOfAtm >= Double.MaxValue Then
                l_tmpMax = Double.MaxValue 'in order to avoid troubles with Infinity values
            Else
                l_tmpMax = l_market * l_maxVolMultipleOfAtm
            End If
        Catch ex As Exception
            l_tmpMax = Double.MaxValue
        End Try

        l_pricesError = False
        ' Any change ClampToRange makes to the strike or the rate flags a prices error. The
        ' clamped values are used from here on either way.
        l_strike = ClampToRange(l_min, l_max, p_strike)
        l_fx = ClampToRange(l_min, l_max, p_fx)
        If l_strike <> p_strike Then
            l_pricesError = True
        End If
        If l_fx <> p_fx Then
            l_pricesError = True
        End If

        ' The flag only affects the status when p_throwExceptions is False. When it is True, the
        ' status is left as it is.
        If p_throwExceptions = False Then
            If l_pricesError = True Then
                l_status = genericStatus.OutOfRange
            End If
        End If

        Select Case p_feedType
            ' These four feed types use the polynomial over the passed settings. All other feeds
            ' use the smile, which reads lookupModel0Cache instead of p_prices.
            Case FeedTypes.conversionRateSettlement, FeedTypes.conversionRateTrader, FeedTypes.company_ticket_vol, FeedTypes.company_EOD
                l_FXToUse = ComputeWeightedTerm(l_strike, p_feedType, p_prices, l_fx)
            Case Else
                'Return the volatility based on the smile settings
                l_FXToUse = ComputeSmileVolatility(l_strike, l_fx)
        End Select

        ' Non-positive or NaN results become the tolerance with status Failed. Results above the
        ' cap are cut to it with status OutOfRange, so 35 against a cap of 30 gives 30.
        If l_FXToUse <= 0 Or Double.IsNaN(l_FXToUse) Then
            'get rid of negative or 0 values
            l_FXToUse = modSharedFunctions.Tolerance
            l_status = genericStatus.Failed
        ElseIf l_FXToUse > l_tmpMax Then
            l_FXToUse = l_tmpMax
            l_status = genericStatus.OutOfRange
        End If

checkVolFinished:
        ' The same volatility fills both value slots, and the strike and rate actually used are
        ' returned with it.
        Return volStatusCache.CreateCache(l_FXToUse, l_FXToUse, l_status, l_strike, l_fx)
    End Function

    ''' <summary>
    ''' Calculates the smile volatility as a quadratic function of the strike relative to the reference rate
    ''' </summary>
    ''' <param name="p_strike">The strike</param>
    ''' <param name="p_fx">The reference rate</param>
    Private Function ComputeSmileVolatility(ByVal p_strike As Double, ByVal p_fx As Double) As Double

        Dim l_vol As Double
        Dim l_smile As IPricesSettings
        Dim l_rr_parameter As Double
        Dim l_atm_Ticket_vol As Double
        Dim l_rr_Ticket_vol As Double
        Dim l_bf_Ticket_Vol As Double
        Dim l_alpha As Double
        Dim l_beta As Double

        ' The smile settings come from lookupModel0Cache, not from any caller's settings.
        l_smile = lookupModel0Cache

        'Start filling the settings
        l_rr_parameter = l_smile.SettingsData(SettingValueTypes.VolOriginRrParameter)
        l_atm_Ticket_vol = l_smile.SettingsData(SettingValueTypes.VolOriginAtm)
        l_rr_Ticket_vol = l_smile.SettingsData(SettingValueTypes.VolOriginRr)
        l_bf_Ticket_Vol = l_smile.SettingsData(SettingValueTypes.VolOriginBf)
        l_alpha = l_smile.SettingsData(SettingValueTypes.VolOriginAlpha)
        l_beta = l_smile.SettingsData(SettingValueTypes.VolOriginBeta)

        'in the form a + b(x - 1) + c(x - 1)^2 with x = strike / reference rate,
        'using a different wing on each side of the threshold
        If p_strike >= l_rr_parameter * p_fx Then
            ' Strikes at or above RrParameter times the rate use alpha and beta. For example, ATM
            ' 10, adjustment 0, alpha 2, beta 5, strike 1.1 and rate 1.0 give x-1 = 0.1 and 10 +
            ' 0.2 + 0.05 = 10.25.
            l_vol = l_atm_Ticket_vol + _atmVolatilityAdjustmentValue + l_alpha * (p_strike / p_fx - 1) + l_beta * (p_strike / p_fx - 1) ^ 2
        Else
            ' On the lower wing the Rr term is subtracted, so with x below 1 a positive Rr raises
            ' the volatility. Rr 1 and Bf 4 at x = 0.9 give 10 + 0.1 + 0.04 = 10.14.
            l_vol = l_atm_Ticket_vol + _atmVolatilityAdjustmentValue - l_rr_Ticket_vol * (p_strike / p_fx - 1) + l_bf_Ticket_Vol * (p_strike / p_fx - 1) ^ 2
        End If

        Return l_vol
    End Function

    ''' <summary>
    ''' Calculates the volatility that can be derived from the skew settings
    ''' </summary>
    ''' <param name="p_fxTarget">The strike</param>
    ''' <param name="p_feedType">The type of feed</param>
    ''' <param name="p_settingsClass">Prices settings class</param>
    ''' <param name="p_fxDefault">The reference rate</param>
    ''' <returns>The volatility to use for the strike</returns>
    Private Function ComputeWeightedTerm(ByVal p_fxTarget As Double, ByVal p_feedType As FeedTypes, _
                                         ByVal p_settingsClass As IPricesSettings, ByVal p_fxDefault As Double) As Double
        Dim l_vol As Double
        Dim l_fxDifference As Double
        Dim l_i As Integer
        Dim l_difPowerI As Double
        Dim l_parameters(6) As Double

        ' Index 0 is the constant term and indices 1 to 6 are coefficients. Index 6 holds the
        ' RrParameter setting, which here is used as a coefficient and not as a threshold.
        l_parameters(0) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginAtm)
        l_parameters(1) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginRr)
        l_parameters(2) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginAlpha)
        l_parameters(3) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginBf)
        l_parameters(4) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginBeta)
        l_parameters(5) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginBf2)
        l_parameters(6) = p_settingsClass.SettingsData(SettingValueTypes.VolOriginRrParameter)
        ' The ATM adjustment is added only to the constant term, as in the smile formula.
        l_parameters(0) = l_parameters(0) + _atmVolatilityAdjustmentValue

        ' d = ln(target / default). When target equals default, d is 0 and the result is the
        ' adjusted ATM alone.
        l_fxDifference = Math.Log(p_fxTarget / p_fxDefault)
        l_vol = l_parameters(0)

        For l_i = 1 To 6
            ' Zero coefficients are skipped and add nothing.
            If l_parameters(l_i) <> 0 Then
                l_difPowerI = 0
                ' For these two feeds the polynomial is split by the sign of d. For d < 0, indices
                ' 1 to 3 use powers 1 to 3. Otherwise indices 4 to 6 use powers 1 to 3. With d =
                ' -0.1, Rr 2, Alpha 1 and Bf 3, the terms are -0.2, +0.01 and -0.003.
                If p_feedType = FeedTypes.company_ticket_vol Or p_feedType = FeedTypes.company_EOD Then
                    If l_fxDifference < 0 Then
                        If l_i < 4 Then
                            l_difPowerI = l_fxDifference ^ l_i
                        Else
                            l_difPowerI = 0
                        End If
                    Else
                        If l_i < 4 Then
                            l_difPowerI = 0
                        Else
                            l_difPowerI = l_fxDifference ^ (l_i - 3)
                        End If
                    End If
                Else
                    ' The other feeds reaching here use all six coefficients, each with power
                    ' equal to its index.
                    l_difPowerI = l_fxDifference ^ l_i
                End If
                l_vol += l_parameters(l_i) * l_difPowerI
            End If
        Next
        Return l_vol
    End Function

    ''' <summary>
    ''' Returns the first feed whose bid price type has a settings model. If none matches, it
    ''' returns the last feed looked up, or Nothing when the list is empty.
    ''' </summary>
    Private ReadOnly Property firstFeedInfo As OptionFeedInfo
        Get
            Dim l_settingsFeeds As List(Of Integer)
            Dim l_retFeedInfo As OptionFeedInfo
            Dim l_count As Integer
            Dim l_feedId As Integer
            Dim l_priceType As Integer

            l_settingsFeeds = UseSettingsFeeds
            l_retFeedInfo = Nothing

            For l_count = 0 To l_settingsFeeds.Count - 1
                l_feedId = -1
                l_feedId = l_settingsFeeds(l_count)
                l_retFeedInfo = _companyPrices2.SettingsFeeds(l_feedId)
                ' The feed info indexed by Bid gives the price type used to look up the model.
                l_priceType = l_retFeedInfo(PriceValueTypes.Bid)
                ' Only the model lookup is guarded. A failure there moves on to the next feed,
                ' while failures reading the feed itself are not caught.
                Try
                    If _companyPrices.SettingsModels(l_priceType) IsNot Nothing Then
                        Return l_retFeedInfo
                    End If
                Catch ex As Exception
                    'Silent catch
                End Try
            Next
            Return l_retFeedInfo
        End Get
    End Property

    ''' <summary>
    ''' Without a feed list, the best settings feeds of _companyPrices2 are used when that object
    ''' exists; otherwise the feed list is parsed.
    ''' </summary>
    Private ReadOnly Property UseSettingsFeeds() As List(Of Integer)
        Get
            Dim l_settingsFeeds As List(Of Integer) = Nothing

            If _feedList Is Nothing Then
                If _companyPrices2 IsNot Nothing Then l_settingsFeeds = _companyPrices2.BestSettingsFeedsList
            Else
                l_settingsFeeds = _companyPrices2.ParseFeedIds2(_feedList)
            End If

            ' An empty list is returned in place of Nothing, so callers can loop without a null
            ' check.
            If l_settingsFeeds Is Nothing Then
                l_settingsFeeds = New List(Of Integer)
            End If

            Return l_settingsFeeds
        End Get
    End Property
#End Region

#Region "Greeks declarations"

    '**********------------------------------------------------------------------------------------------**********
    '**********-------------------------------------- OPTION GREEKS ---------------------------------------**********
    '**********------------------------------------------------------------------------------------------**********

    Private Function ComputeGreek(ByVal p_greekType As GreekValueTypes, ByVal p_useMid As Boolean, _
                                  Optional ByVal p_priceType As PriceValueTypes = PriceValueTypes.Mid) As Double
        ' Returns 0 when there is no _companyPrices.
        Dim l_result As Double
        Dim l_greek As Double
        Dim l_domestic As Double
        Dim l_foreign As Double
        Dim l_time As Double
        Dim l_underlying As Double
        Dim l_volatility As Double
        Dim l_strike As Double
        Dim l_daysInYear As Integer
        Dim l_bid As accountOptionDataCache
        Dim l_ask As accountOptionDataCache
        Dim l_askDomestic As Double
        Dim l_bidDomestic As Double
        Dim l_rawVolatility As Double
        Dim l_data As accountOptionDataCache

        If _companyPrices IsNot Nothing Then
            ' When no bid account data exists, GetRoundedPrice is called and its result is
            ' discarded before the data is read below.
            If Not HasAccountData(PriceValueTypes.Bid) Then
                GetRoundedPrice(PriceValueTypes.Bid, False, True)
            End If

            ' These start at 0. If the mid path finds missing interest rates, the time,
            ' underlying, volatility and days also stay at their defaults of 0.
            l_domestic = 0
            l_foreign = 0
            l_strike = 0

            If p_useMid Then
                'use the average of bid and ask
                l_bid = GetAccountOptionData(PriceValueTypes.Bid)
                l_ask = GetAccountOptionData(PriceValueTypes.Ask)
                ' The mid path needs interest rates on both sides. Time and days-in-year come from
                ' the bid side only.
                If l_bid.interestRates IsNot Nothing AndAlso l_ask.interestRates IsNot Nothing Then
                    l_askDomestic = l_ask.interestRates.Domestic
                    l_bidDomestic = l_bid.interestRates.Domestic
                    l_domestic = (l_askDomestic + l_bidDomestic) / 2
                    l_foreign = (l_ask.interestRates.Foreign + l_bid.interestRates.Foreign) / 2
                    l_time = l_bid.dte_calculate_value
                    l_underlying = (l_bid.underlyingRate + l_ask.underlyingRate) / 2
                    l_volatility = (l_bid.volatility.Trader + l_ask.volatility.Trader) / 2
                    l_daysInYear = l_bid.daysToExpire.daysInYear
                    ' With a cached domestic rate, the strike is solved from the averaged rates
                    ' and the averaged raw volatility. Otherwise it is the average of the two
                    ' strikes, so 1.10 and 1.12 give 1.11.
                    If _cachedDomesticRate.HasValue Then
                        l_rawVolatility = (l_bid.volatility.Raw + l_ask.volatility.Raw) / 2
                        l_strike = SolveVolatility(l_underlying, l_underlying, l_bid.daysToExpire, l_bid.TimeToExpiry, Nothing, Nothing, _
                                                   l_bid.dte_calculate_value, l_bid.feedInfoUsed.Type, l_domestic, l_foreign, l_rawVolatility)
                    Else
                        l_strike = (l_bid.Strike + l_ask.Strike) / 2
                    End If
                End If
            Else
                ' A single price type reads that side's cached data directly, without averaging.
                l_data = GetAccountOptionData(p_priceType)
                l_domestic = l_data.interestRates.Domestic
                l_foreign = l_data.interestRates.Foreign
                l_time = l_data.dte_calculate_value
                l_underlying = l_data.underlyingRate
                l_volatility = l_data.volatility.Trader
                l_strike = l_data.Strike
                l_daysInYear = l_data.daysToExpire.daysInYear
            End If

            ' Greek types not listed leave the result at 0. Delta passes through ApplyDeltaSign,
            ' and Strike returns the strike chosen above.
            Select Case p_greekType
                Case GreekValueTypes.Delta
                    l_greek = ApplyDeltaSign(ComputeDelta(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, l_daysInYear))
                Case GreekValueTypes.Gamma
                    l_greek = ComputeVega(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, True, l_daysInYear)
                Case GreekValueTypes.Theta
                    l_greek = CalcTheta(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, l_daysInYear)
                Case GreekValueTypes.psi
                    l_greek = CalcDelta(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, l_daysInYear)
                Case GreekValueTypes.Rho
                    l_greek = CalcRho(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, l_daysInYear)
                Case GreekValueTypes.Vega
                    l_greek = CalcVega(internalOptionType, l_underlying, l_strike, l_time, l_volatility, l_domestic, l_foreign, l_daysInYear)
                Case GreekValueTypes.Strike
                    l_greek = l_strike
            End Select
            l_result = l_greek
        Else
            l_result = 0
        End If

        Return l_result
    End Function

#End Region

#Region "INTERFACE - Expose implementation"
    'expose everything through the interface
    Private Function GreekDataRaw(ByVal greekType As GreekValueTypes, ByVal priceType As PriceValueTypes) As Double Implements IOptionQuote.GreekDataRaw
        ' The overload with a price type uses that side's data, and the one without it uses bid
        ' and ask averages.
        Return ComputeGreek(greekType, False, priceType)
    End Function

    Private Function GreekDataRaw(ByVal greekType As GreekValueTypes) As Double Implements IOptionQuote.GreekDataRaw
        Return ComputeGreek(greekType, True)
    End Function

    Private Function GreekData(ByVal greekType As GreekValueTypes, ByVal priceType As PriceValueTypes) As Double Implements IOptionQuote.GreekData
        ' The rounded variants round the raw value to RoundDecimals places.
        Return modSharedFunctions.RoundToDecimals(GreekDataRaw(greekType, priceType), RoundDecimals)
    End Function

    Private Function GreekData(ByVal greekType As GreekValueTypes) As Double Implements IOptionQuote.GreekData
        Return modSharedFunctions.RoundToDecimals(GreekDataRaw(greekType), RoundDecimals)
    End Function

#End Region
End Class
