' Computes foreign-exchange option sensitivities and derived quote figures for COptionQuote from
' per-side price data, cached account option data and feed settings. The four Calc* routines share
' one Black-Scholes-style setup: they turn days into a year fraction, discount with the domestic
' and foreign rates, and build d1 and d2 from spot, strike and volatility. A guard zeroes their
' directional terms when the volatility-time product, spot or strike is not positive. The
' interface-facing members, CalculateData, the two OptionCalcData overloads and Status, read
' PriceData, GreekData and GetAccountOptionData. They combine bid and ask sides by spread,
' midpoint or worst status.
Imports IxroLor
Imports System.Math

Partial Public Class COptionQuote
    Implements IOptionQuote, IDisposable

#Region "Private"

#Region "Calculations"

    ''' <summary>
    ''' Calculates Theta Value
    ''' </summary>
    ''' <param name="optionType">Type (fxbOptionType.Call, fxbOptionType.Put)</param>
    ''' <param name="spot">Spot Price</param>
    ''' <param name="strike">Option Strike</param>
    ''' <param name="daysToExpiry">Exposure Period</param>
    ''' <param name="volatility">Volatility(%)</param>
    ''' <param name="domesticRate">Int Rate Domestic(%)</param>
    ''' <param name="foreignRate">Int Rate Foreign(%)</param>
    ''' <param name="daysInYear">Calculation Days(250-360-365)</param>
    ''' <returns>Theta Value</returns>
    Private Function CalcTheta(ByVal optionType As fxbOptionType, ByVal spot As Double, ByVal strike As Double, ByVal daysToExpiry As Double, _
                               ByVal volatility As Double, ByVal domesticRate As Double, ByVal foreignRate As Double, ByVal daysInYear As Integer) As Double
        ' Call gives +1 and put gives -1, so one formula serves both sides by flipping the CDF
        ' arguments and the carry terms.
        Dim sign As Integer

        If optionType = fxbOptionType.Call Then
            sign = 1
        Else
            sign = -1
        End If

        ' With 90 days and daysInYear 360, yearFraction is 0.25, and a volatility of 0.2 gives
        ' volSqrtTime 0.2 * 0.5 = 0.1.
        Dim yearFraction As Double = daysToExpiry / daysInYear
        Dim domesticDiscount As Double = Exp(-domesticRate * yearFraction)
        Dim foreignDiscount As Double = Exp(-foreignRate * yearFraction)
        Dim volSqrtTime As Double = volatility * Sqrt(yearFraction)
        Dim d1 As Double

        ' The product is positive only when all three factors share a sign, which for real inputs
        ' means positive volatility and time, spot and strike. This keeps Log and the division by
        ' volSqrtTime defined.
        If volSqrtTime * spot * strike > 0 Then
            d1 = (Math.Log(spot / strike) + (domesticRate - foreignRate + volatility * volatility / 2) * yearFraction) / volSqrtTime
        Else
            ' When the guard fails, d1 keeps its default of zero and a zero sign removes both
            ' rate-carry terms. Only the time-decay term can remain, and it is zero when
            ' volatility is zero.
            sign = 0
        End If

        ' d2 is needed only for the domestic-rate term of the result.
        Dim d2 As Double = d1 - volSqrtTime

        ' The first part is the signed carry from the foreign and domestic rates. The second is
        ' the volatility decay term, skipped when yearFraction is not positive so Sqrt(0) is never
        ' a divisor. The whole annual figure is divided by daysInYear to give a per-day value.
        Return (sign * (foreignRate * foreignDiscount * spot * NormalCdf(sign * d1) - domesticRate * domesticDiscount * strike * NormalCdf(sign * d2)) - If(yearFraction > 0, foreignDiscount * spot * volatility * NormalPdf(d1) / (2 * Sqrt(yearFraction)), 0.0)) / daysInYear
    End Function

    ''' <summary>
    ''' Calculates Vega Value
    ''' </summary>
    ''' <param name="optionType">fxbOptionType (Call-Put)</param>
    ''' <param name="spot">Spot Price(Current)</param>
    ''' <param name="strike">Strike</param>
    ''' <param name="daysToExpiry">Date to Expiry</param>
    ''' <param name="volatility">Volatility</param>
    ''' <param name="domesticRate">Domestic Interest Rate</param>
    ''' <param name="foreignRate">Foreign Interest Rate</param>
    ''' <param name="daysInYear">Calculation Days(250-360-365)</param>
    ''' <returns>Vega Value</returns>
    Private Function CalcVega(ByVal optionType As fxbOptionType, ByVal spot As Double, ByVal strike As Double, ByVal daysToExpiry As Double, _
                              ByVal volatility As Double, ByVal domesticRate As Double, ByVal foreignRate As Double, ByVal daysInYear As Integer) As Double

        ' Vega has the same form for calls and puts, so optionType is not read here.
        Dim yearFraction As Double = daysToExpiry / daysInYear
        Dim foreignDiscount As Double
        Dim volSqrtTime As Double
        Dim d1 As Double

        foreignDiscount = Exp(-foreignRate * yearFraction)
        volSqrtTime = volatility * Sqrt(yearFraction)

        ' Uses the same positivity guard as the other Calc routines, so d1 is only computed when
        ' Log and the division are defined.
        If volSqrtTime * spot * strike > 0 Then
            d1 = (Math.Log(spot / strike) + (domesticRate - foreignRate + volatility * volatility / 2) * yearFraction) / volSqrtTime
        Else
            ' Zeroing the discount factor forces the result to zero when the guard fails, instead
            ' of using the default d1.
            foreignDiscount = 0
        End If

        ' Dividing by 100 scales the result to a one-point change in volatility rather than a
        ' change of 1.0.
        Return foreignDiscount * spot * Sqrt(yearFraction) * NormalPdf(d1) / 100

    End Function

    ''' <summary>
    ''' Calculates Rho Value (domestic interest rate)
    ''' </summary>
    ''' <param name="optionType">Type (fxbOptionType.Call, fxbOptionType.Put)</param>
    ''' <param name="spot">Spot Price</param>
    ''' <param name="strike">Option Strike</param>
    ''' <param name="daysToExpiry">Exposure Period</param>
    ''' <param name="volatility">Volatility(%)</param>
    ''' <param name="domesticRate">Int Rate Domestic(%)</param>
    ''' <param name="foreignRate">Int Rate Foreign(%)</param>
    ''' <param name="daysInYear">Calculation Days(250-360-365)</param>
    ''' <returns>Rho Value</returns>
    Private Function CalcRho(ByVal optionType As fxbOptionType, ByVal spot As Double, ByVal strike As Double, ByVal daysToExpiry As Double, _
                             ByVal volatility As Double, ByVal domesticRate As Double, ByVal foreignRate As Double, ByVal daysInYear As Integer) As Double
        Dim sign As Integer

        If optionType = fxbOptionType.Call Then
            sign = 1
        Else
            sign = -1
        End If

        Dim yearFraction As Double = daysToExpiry / daysInYear
        Dim domesticDiscount As Double = Exp(-domesticRate * yearFraction)
        Dim volSqrtTime As Double = volatility * Sqrt(yearFraction)
        Dim d1 As Double

        ' When the guard fails, sign becomes 0, so the return value collapses to zero.
        If volSqrtTime * spot * strike > 0 Then
            d1 = (Math.Log(spot / strike) + (domesticRate - foreignRate + volatility * volatility / 2) * yearFraction) / volSqrtTime
        Else
            sign = 0
        End If

        Dim d2 As Double = d1 - volSqrtTime

        ' Sensitivity to the domestic rate uses d2 and the strike discounted at the domestic rate.
        ' Dividing by 100 scales it to a one-point rate move, and the put case is negated through
        ' sign.
        Return sign * yearFraction * domesticDiscount * strike * NormalCdf(sign * d2) / 100
    End Function

    ''' <summary>
    ''' Calculates the sensitivity to the foreign interest rate
    ''' </summary>
    ''' <param name="optionType">Type (fxbOptionType.Call, fxbOptionType.Put)</param>
    ''' <param name="spot">Spot Price</param>
    ''' <param name="strike">Option Strike</param>
    ''' <param name="daysToExpiry">Exposure Period</param>
    ''' <param name="volatility">Volatility(%)</param>
    ''' <param name="domesticRate">Int Rate Domestic(%)</param>
    ''' <param name="foreignRate">Int Rate Foreign(%)</param>
    ''' <param name="daysInYear">Calculation Days(250-360-365)</param>
    ''' <returns>Foreign rate sensitivity</returns>
    Private Function CalcDelta(ByVal optionType As fxbOptionType, ByVal spot As Double, ByVal strike As Double, ByVal daysToExpiry As Double, _
                               ByVal volatility As Double, ByVal domesticRate As Double, ByVal foreignRate As Double, ByVal daysInYear As Integer) As Double
        Dim sign As Integer

        ' The result here is the sensitivity to the foreign rate, so the call and put sign also
        ' negates the final value.
        If optionType = fxbOptionType.Call Then
            sign = 1
        Else
            sign = -1
        End If

        Dim yearFraction As Double = daysToExpiry / daysInYear
        Dim foreignDiscount As Double = Exp(-foreignRate * yearFraction)
        Dim volSqrtTime As Double = volatility * Sqrt(yearFraction)
        Dim d1 As Double

        ' The same guard as in the other Calc routines; a failure sets sign to 0, so the function
        ' returns zero.
        If volSqrtTime * spot * strike > 0 Then
            d1 = (Math.Log(spot / strike) + (domesticRate - foreignRate + volatility * volatility / 2) * yearFraction) / volSqrtTime
        Else
            sign = 0
        End If

        ' Uses d1 and the spot discounted at the foreign rate, with a leading minus because a
        ' higher foreign rate lowers a call's value. For example, a call with T 0.25,
        ' foreignDiscount 0.99, spot 1.2 and NormalCdf(d1) 0.5 gives about -0.25*0.99*1.2*0.5/100
        ' = -0.0015.
        Return -sign * yearFraction * foreignDiscount * spot * NormalCdf(sign * d1) / 100
    End Function

#End Region

    ''' <summary>
    ''' Calculates data
    ''' </summary>
    ''' <param name="calcType">Value type to be calculated</param>
    ''' <returns>Calculated Value</returns>
    Private Function CalculateData(ByVal calcType As CalcValueTypes) As Double Implements IOptionQuote.CalcData
        ' Each calcType is tested by its own If block. A type matched by none leaves dblData at
        ' its default of zero, which is then rounded and returned.
        Dim dblPrice As Double = 0
        Dim dblSecondaryBid As Double = 0
        Dim dblStrike As Double = 0
        Dim dblBid As Double = 0
        Dim dblData As Double
        Dim dblPriceDiff As Double

        If calcType = CalcValueTypes.StrikeDistance Then
            dblPrice = PriceData(PriceValueTypes.SpotPrice)
            dblStrike = PriceData(PriceValueTypes.StrikePrice)
            dblData = dblPrice - dblStrike
        End If

        If calcType = CalcValueTypes.StrikeDistancePercent Then
            dblPrice = PriceData(PriceValueTypes.SpotPrice)
            dblStrike = PriceData(PriceValueTypes.StrikePrice)
            dblPriceDiff = dblPrice - dblStrike
            ' dblPrice - dblPriceDiff equals the strike, so this test stops a division by a zero
            ' strike.
            If dblPrice - dblPriceDiff = 0 Then
                dblData = 0
            Else
                ' The result is (spot - strike) / strike as a fraction. For example, spot 110 and
                ' strike 100 give 10 / 100 = 0.1.
                dblData = dblPriceDiff / (dblPrice - dblPriceDiff)
            End If
        End If

        If calcType = CalcValueTypes.SecondarySpread Then
            Dim dblSecondaryAsk As Double = PriceData(PriceValueTypes.AskSecondary)
            dblSecondaryBid = PriceData(PriceValueTypes.BidSecondary)
            dblData = dblSecondaryAsk - dblSecondaryBid
        End If

        If calcType = CalcValueTypes.Spread Then
            Dim dblAsk As Double = PriceData(PriceValueTypes.Ask)
            dblBid = PriceData(PriceValueTypes.Bid)
            dblData = dblAsk - dblBid
        End If

        If calcType = CalcValueTypes.SecondaryMidPrice Then
            Dim dblSecondaryAsk As Double = PriceData(PriceValueTypes.AskSecondary)
            dblSecondaryBid = PriceData(PriceValueTypes.BidSecondary)
            dblData = (dblSecondaryAsk + dblSecondaryBid) / 2
        End If

        ' Every result, including the zero default, is rounded to RoundDecimals places before it
        ' is returned.
        Return modSharedFunctions.RoundToDecimals(dblData, RoundDecimals)
    End Function

    ''' <summary>
    ''' Calculates and returns a specific calculation value
    ''' </summary>
    ''' <param name="optCalcType">Calculation type</param>
    ''' <param name="priceType">Price value type</param>
    ''' <returns>Calculated Value</returns>
    Private Function OptionCalcDataForPriceType(ByVal optCalcType As OptionCalcValueTypes, ByVal priceType As PriceValueTypes) As Double Implements IOptionQuote.OptionCalcData
        ' Reads only the requested price side, with no bid and ask averaging.
        Return ComputeOptionCalc(optCalcType, False, priceType)
    End Function

    ''' <summary>
    ''' Calculates and returns a specific calculation value
    ''' </summary>
    ''' <param name="optCalcType">Calculation type</param>
    ''' <returns>Calculated Value</returns>
    Private Function OptionCalcDataAveraged(ByVal optCalcType As OptionCalcValueTypes) As Double Implements IOptionQuote.OptionCalcData
        ' Averages the bid and ask sides. The SpotPrice argument is only a placeholder, since the
        ' averaged branches in ComputeOptionCalc never read priceType.
        Return ComputeOptionCalc(optCalcType, True, PriceValueTypes.SpotPrice)
    End Function

    ''' <summary>
    ''' Calculates a specific calculation value
    ''' </summary>
    ''' <param name="optCalcType">Calculation type</param>
    ''' <param name="useBidAskAverage">The bid and ask data will be averaged</param>
    ''' <param name="priceType">Price value type used when no average is taken</param>
    ''' <returns>Calculated Value</returns>
    Private Function ComputeOptionCalc(ByVal optCalcType As OptionCalcValueTypes, ByVal useBidAskAverage As Boolean, Optional ByVal priceType As PriceValueTypes = PriceValueTypes.SpotPrice) As Double

        Dim dblMaturity As Double = 0 'temporary value
        Dim dblVolatility As Double = 0 'temporary value
        Dim dblReturnValue As Double

        ' When no Bid account data is present, GetRoundedPrice is called for Bid and its result is
        ' discarded. This runs before any branch calls GetAccountOptionData.
        If Not HasAccountData(PriceValueTypes.Bid) Then
            GetRoundedPrice(PriceValueTypes.Bid, False, True)
        End If

        If optCalcType = OptionCalcValueTypes.OptionPrice Then
            If useBidAskAverage Then
                ' In the averaged price, days to expiry, daysInYear and interest rates come from
                ' the Bid side only. Only the underlying rate, trader volatility and strike are
                ' taken as bid/ask midpoints.
                Dim objDataBid As accountOptionDataCache = GetAccountOptionData(PriceValueTypes.Bid)
                Dim objDataAsk As accountOptionDataCache = GetAccountOptionData(PriceValueTypes.Ask)
                dblReturnValue = ComputeDigitalPrice(internalOptionType, objDataBid.dte_calculate_value, objDataBid.daysToExpire.daysInYear, objDataBid.interestRates, (objDataBid.underlyingRate + objDataAsk.underlyingRate) / 2, (objDataBid.volatility.Trader + objDataAsk.volatility.Trader) / 2, (objDataBid.Strike + objDataAsk.Strike) / 2)
            Else
                Dim objData As accountOptionDataCache = GetAccountOptionData(priceType)
                dblReturnValue = ComputeDigitalPrice(internalOptionType, objData.dte_calculate_value, objData.daysToExpire.daysInYear, objData.interestRates, objData.underlyingRate, objData.volatility.Trader, objData.Strike)
            End If
        ElseIf optCalcType = OptionCalcValueTypes.DeltaDeviationBid Then
            ' The deviation is the relative distance of the Bid threshold from the Bid delta
            ' percentage. For example, a threshold of 45 and a delta of 50 give |0.9 - 1| = 0.1.
            Dim dblDeltaBid As Double = GreekData(GreekValueTypes.DeltaPercentage, PriceValueTypes.Bid)
            dblReturnValue = Abs(GetPriceThreshold(PriceValueTypes.Bid) / dblDeltaBid - 1)
        ElseIf optCalcType = OptionCalcValueTypes.DeltaDeviationAsk Then
            Dim dblDeltaAsk As Double = GreekData(GreekValueTypes.DeltaPercentage, PriceValueTypes.Ask)
            dblReturnValue = Abs(GetPriceThreshold(PriceValueTypes.Ask) / dblDeltaAsk - 1)
        Else
            ' Without company prices, every remaining calculation type returns 0 before any cached
            ' account data is read.
            If _companyPrices Is Nothing Then
                Return 0
            End If

            ' Volatility and maturity come from one side when not averaging, or as bid/ask
            ' midpoints when averaging.
            If Not useBidAskAverage Then
                Dim objData As accountOptionDataCache = GetAccountOptionData(priceType)
                dblVolatility = objData.volatility.Trader
                dblMaturity = objData.settings.Maturity
            Else
                Dim objDataBid As accountOptionDataCache = GetAccountOptionData(PriceValueTypes.Bid)
                Dim objDataAsk As accountOptionDataCache = GetAccountOptionData(PriceValueTypes.Ask)
                dblVolatility = (objDataBid.volatility.Trader + objDataAsk.volatility.Trader) / 2
                dblMaturity = (objDataBid.settings.Maturity + objDataAsk.settings.Maturity) / 2
            End If

            ' VolatilityNet subtracts the maturity setting from trader volatility, so 12 and 2
            ' give 10. Any other type returns the volatility alone.
            If optCalcType = OptionCalcValueTypes.VolatilityNet Then
                dblReturnValue = dblVolatility - dblMaturity
            Else
                dblReturnValue = dblVolatility
            End If
        End If

        Return dblReturnValue
    End Function

    ''' <summary>
    ''' Returns the rate value from appropriate fields according to LP feed status
    ''' </summary>
    ''' <param name="objRate">Settings used for feeds that are neither master nor slave</param>
    ''' <param name="objFI">Feed information</param>
    ''' <param name="objDefaultSettings">Settings used for slave feeds without a BTLP feed</param>
    ''' <returns>Rate value</returns>
    Private Function ResolveFeedValue(ByRef objRate As IPricesSettings, ByVal objFI As OptionFeedInfo, ByVal objDefaultSettings As IPricesSettings) As Double
        Dim dblRate As Double 'temporary value

        ' Master feeds always yield 0, and slave and other feeds choose between ReadDepthForMonth
        ' and a Maturity setting. The BTLPFeedID test decides the choice, but ReadDepthForMonth is
        ' given BTLPProviderID.
        Select Case objFI.Type
            Case FeedTypes.fxcmMaster, FeedTypes.bestMaster, FeedTypes.baxterMaster
                dblRate = 0
            ' Slave feeds fall back to objDefaultSettings rather than objRate when no BTLP feed is
            ' set.
            Case FeedTypes.fxcmSlave, FeedTypes.bestSlave, FeedTypes.baxterSlave
                If objFI.BTLPFeedID <> 0 Then
                    dblRate = ReadDepthForMonth(objFI.BTLPProviderID)
                Else
                    dblRate = objDefaultSettings.SettingsData(SettingValueTypes.Maturity)
                End If
            ' Any feed type not listed above, including unknown ones, reads objRate when
            ' BTLPFeedID is zero.
            Case Else
                If objFI.BTLPFeedID = 0 Then
                    dblRate = objRate.SettingsData(SettingValueTypes.Maturity)
                Else
                    dblRate = ReadDepthForMonth(objFI.BTLPProviderID)
                End If
        End Select

        Return dblRate
    End Function

    ''' <summary>
    ''' Returns calculation flag state
    ''' </summary>
    Private Property CalculateAllPriceTypesFlag() As Boolean Implements IOptionQuote.CalculateAllPriceTypes
        Get
            ' Always reports False, and the setter discards the value, so assigning this flag has
            ' no effect.
            Return False
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Returns the combined status of the bid and ask prices
    ''' </summary>
    Private Function GetQuoteStatus() As PriceDataStatus Implements IOptionQuote.Status
        Dim procStatus As PriceDataStatus 'temporary return value
        Dim statusResBid As PriceDataStatus = Status(PriceValueTypes.Bid) 'temporary value
        Dim statusResAsk As PriceDataStatus = Status(PriceValueTypes.Ask) 'temporary value

        ' Precedence is Disabled, then Warn, then Valid only when both sides are Valid. For
        ' example, a Valid bid with a Warn ask gives Warn.
        If statusResBid = PriceDataStatus.Disabled Or statusResAsk = PriceDataStatus.Disabled Then
            procStatus = PriceDataStatus.Disabled
        ElseIf statusResBid = PriceDataStatus.Warn Or statusResAsk = PriceDataStatus.Warn Then
            procStatus = PriceDataStatus.Warn
        ElseIf statusResBid = PriceDataStatus.Valid And statusResAsk = PriceDataStatus.Valid Then
            procStatus = PriceDataStatus.Valid
        Else
            ' Any pair that is neither caught above nor Valid on both sides, such as a status
            ' outside these three values, is reported as Disabled.
            procStatus = PriceDataStatus.Disabled
        End If

        Return procStatus
    End Function

#End Region

End Class
