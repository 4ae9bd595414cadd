' Computes a margin requirement for a set of open positions in one product, choosing from account
' configuration between a scenario-based (SPAN) calculation and a flat-percentage (NFA)
' calculation. The scenario path revalues each position under sixteen price and volatility
' scenarios. It computes per-position base data once and caches per-scenario results, records each
' valuation as a row in a scenario collection, and takes the most negative scenario total as the
' margin. The NFA path multiplies total quantity by price, contract size, contract factor and
' percentage, then adds fixed margin. Either way the populated scenario collection is passed to
' OnMarginCalculated before the value is returned.
Imports IxroLor
Imports BridgeTraderInterfaces
Imports MelneVio
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.Serialization.Formatters.Binary
Imports Synchronizer.CSynchronizer

Partial Public Class CBTAccount
    Implements IBTAccount

    ''' <summary>
    ''' Returns margin as a non-negative amount. A null or empty position list returns 0 at once,
    ''' without building or publishing any scenario collection. If the configured style is neither
    ''' SPAN nor NFA, the result stays 0 but the empty collection is still published.
    ''' </summary>
    Private Function CalculateScenarioMargin(ByVal accountId As String, ByRef positions As IEnumerable(Of IBTOpenPosition), _
        ByRef prices As ICompanyPrices, ByVal basisPrice As Double) As Double

        Dim result As Double = 0
        Dim samMargin As Double
        Dim marginPercent As Double
        Dim isFlat As Boolean
        Dim useFixedMargin As Boolean
        Dim scenario As Integer
        Dim rangeMultiplier As Double
        Dim scenarioTotal As Double
        Dim position As IBTPosition
        Dim row As MarginScenarioDataRow
        Dim data As OptionScenarioData
        Dim scenarioResult As Nullable(Of Double)
        Dim volatility As Double
        Dim closedPosition As IBTOpenPosition
        Dim quantity As Long
        Dim underlyingPrice As Double
        Dim forwardRate As Double
        Dim quoteVolatility As Double
        Dim domesticInterest As Double
        Dim foreignInterest As Double
        Dim depth As COptionQuote.accountOptionDataCacheList
        Dim priceType As PriceValueTypes
        Dim optionQuote As IOptionQuote
        Dim daysToExpire As Double
        Dim optionData As COptionQuote.accountOptionDataCache
        Dim scenarioPrice As Double
        Dim scenarioVolatility As Double
        Dim scenarioUnderlying As Double

        If positions Is Nothing OrElse positions.Count() <= 0 Then Return result

        ' Account and product are taken from the first position only, so the other positions are
        ' expected to share them.
        Dim firstPosition As IBTPosition = positions.ElementAtOrDefault(0)
        Dim account As Integer
        Dim product As String
        Try
            account = CInt(firstPosition.AccountNumber)
            product = firstPosition.Product
            ' A zero account or an empty product counts as a failure, and any failure here,
            ' including a non-numeric account or a null product, is rethrown wrapped with the
            ' original as the inner exception.
            If account = 0 Then Throw New Exception("")
            If product.Length = 0 Then Throw New Exception("")
        Catch ex As Exception
            Throw New Exception("", ex)
        End Try

        Dim totals As PositionTotals = GetPositionTotals(positions, product)

        samMargin = prices.Settings.GetSAMData(SAMDataValues.LongTradingSAM)
        ' The SAM value is the default for the configured percentage, and it is used directly,
        ' bypassing configuration, whenever some quantity is excluded.
        If totals.ExcludedQuantity = 0 Then
            marginPercent = m_btl.RemotingClient.Configuration().GetConfigurationDouble(account, product, "", "", samMargin)
        Else
            marginPercent = samMargin
        End If

        Dim marginStyle As MarginCalcStyle = m_btl.RemotingClient.Configuration().GetConfigurationInt(account, product, "", "", 0)

        Dim symbol As ISymbol = prices.Symbol
        Dim scenarios As New MarginScenarioDataRowCollection(accountId, account, symbol, marginStyle, #9/9/9999#)
        Dim contractFactor As Double = prices.Settings.GetSAMData(SAMDataValues.ContractSize)
        ' Double.MinValue serves as a "not configured" marker and is checked again when the
        ' volatility is chosen below.
        Dim configuredVolatility As Double = m_btl.RemotingClient.Configuration().GetConfigurationDouble(account, product, "", "", Double.MinValue)
        Dim minimumVolatility As Double = m_btl.RemotingClient.Configuration().GetConfigurationDouble(account, product, "", "", 10)
        Dim volatilityRange As Double = GetMarginConfiguration(account, product) / 100
        Dim basis As Double = basisPrice

        If marginStyle = MarginCalcStyle.SPAN Then

            ' The book counts as flat only when both long and short totals are zero; all scenario
            ' rows are still built, and the margin is forced to 0 afterwards.
            isFlat = True
            If totals.ShortQuantity > 0 OrElse totals.LongQuantity > 0 Then
                isFlat = False
            End If

            ' Values above 50 are read as a fixed amount and turned into a fraction of notional:
            ' 1000 / (1 × 100000 × 1.25) = 0.008. Otherwise the value is a percent, so 3 becomes
            ' 0.03.
            If marginPercent > 50 Then
                useFixedMargin = True
                marginPercent /= contractFactor * totals.ContractSize * basis
            Else
                useFixedMargin = False
                marginPercent /= 100
            End If

            ' positionData holds each position's base valuation, computed in the first scenario
            ' that succeeds and reused afterwards. scenarioResults holds one value per position
            ' and scenario.
            Dim positionData As New Dictionary(Of IBTPosition, OptionScenarioData)
            Dim scenarioResults As New OptionMarginCache

            ' Scenarios 1–14 step the price from −1 to +1 range in thirds, with odd scenarios
            ' raising volatility and even ones lowering it. Scenarios 15 and 16 move ±2 ranges
            ' with volatility unchanged.
            For scenario = 1 To 16
                rangeMultiplier = 0
                Select Case scenario
                    Case 1, 2
                        rangeMultiplier = -1
                    Case 3, 4
                        rangeMultiplier = -2 / 3
                    Case 5, 6
                        rangeMultiplier = -1 / 3
                    Case 7, 8
                        rangeMultiplier = 0
                    Case 9, 10
                        rangeMultiplier = 1 / 3
                    Case 11, 12
                        rangeMultiplier = 2 / 3
                    Case 13, 14
                        rangeMultiplier = 1
                    Case 15
                        rangeMultiplier = 2
                    Case 16
                        rangeMultiplier = -2
                End Select

                For Each openPosition As IBTOpenPosition In positions
                    position = openPosition
                    row = scenarios.NewSPANRow(scenario, CType(position, CBTPosition).ReferenceOrder)

                    With row
                        .RangeMultiplier = rangeMultiplier
                        .UseFixedMargin = useFixedMargin
                        .MarginPercent = marginPercent
                        .UnderlyingBasis = basis
                    End With

                    If positionData.ContainsKey(position) Then
                        data = positionData(position)
                    Else
                        volatility = 0
                        ' When a close is being valued, the quantity is what remains of the
                        ' position being closed, clamped at zero: closing 3 of 10 leaves 7,
                        ' closing 12 of 10 leaves 0.
                        If position.isOpen Then
                            quantity = position.Quantity
                            closedPosition = openPosition
                        Else
                            closedPosition = CType(position, CBTPosition).PositionBeingClosed
                            quantity = closedPosition.Quantity - position.Quantity
                            If quantity < 0 Then quantity = 0
                        End If

                        data = New OptionScenarioData()

                        ' In the cases this condition selects, the position is valued at the basis
                        ' with zero volatility, and data.Quote is not assigned here, so the
                        ' scenario step treats it like spot.
                        If position.isSpot Or (position.isOpen And position.isSell Or position.isClose And position.isBuy) And useFixedMargin Then
                            underlyingPrice = basis
                            volatility = 0
                        Else
                            forwardRate = 0
                            quoteVolatility = 0
                            domesticInterest = 0
                            foreignInterest = 0

                            ' Sells are priced on the Ask and everything else on the Bid, judged
                            ' by the side of the position being closed.
                            If Not closedPosition.isSell Then
                                priceType = PriceValueTypes.Bid
                            Else
                                priceType = PriceValueTypes.Ask
                            End If

                            optionQuote = CType(closedPosition, CBTOpenPosition).OptionQuote
                            ' A separate quote copies the strike, type and expiry, so overrides
                            ' can be applied to it without touching the position's own quote.
                            data.Quote = New COptionQuote(prices, Nothing)
                            data.Quote.StrikePrice = optionQuote.StrikePrice
                            data.Quote.OptionType = optionQuote.OptionType
                            data.Quote.ExpirationDate = optionQuote.ExpirationDate
                            data.Quote.CalculateAllPriceTypes = False

                            ' Any failure while reading market inputs is logged and stored on the
                            ' row. The row is then added without a valuation and the position is
                            ' skipped; because nothing is cached, the next scenario tries again.
                            Try
                                underlyingPrice = optionQuote.PriceData(PriceValueTypes.Mid)
                                CType(data.Quote, COptionQuote).OverrideDateOfOption = optionQuote.DateOfOption
                                forwardRate = optionQuote.ForwardRate(priceType)
                                quoteVolatility = CType(optionQuote, COptionQuote).VolatilityUsed(priceType)
                                depth = CType(optionQuote, COptionQuote).OptionDepth(priceType)
                                ' Interest rates come from the first depth entry and remain 0 when
                                ' there is no depth.
                                If depth IsNot Nothing AndAlso depth.Count > 0 Then
                                    optionData = depth(0)
                                    If optionData IsNot Nothing Then
                                        domesticInterest = optionData.interestRates.Domestic
                                        foreignInterest = optionData.interestRates.Foreign
                                    End If
                                End If
                            Catch ex As Exception
                                Dim statusText As String
                                Try
                                    statusText = optionQuote.Status().ToString()
                                Catch statusEx As Exception
                                    statusText = "" & statusEx.ToString()
                                End Try

                                Dim message As String = "" & statusText & ""
                                row.Exception = New Exception(message, ex)
                                CType(m_btl, CBridgeTrader).LogException(message, ex, ElsymLogger.LogLevel.Normal)
                            End Try

                            If row.Exception IsNot Nothing Then
                                scenarios.AddScenarioRow(row)
                                Continue For
                            End If

                            ' A configured volatility is a percent (12 becomes 0.12). Without one,
                            ' the quote's own volatility is used as is.
                            volatility = configuredVolatility
                            If volatility <= Double.MinValue Then
                                volatility = quoteVolatility
                            Else
                                volatility /= 100
                            End If

                            ' The option is repriced at the basis with the gathered inputs, and
                            ' its mid price becomes the base against which every scenario is
                            ' compared.
                            CType(data.Quote, COptionQuote).OverrideUnderlyingValue = basis
                            CType(data.Quote, COptionQuote).OverrideDomesticInterest = domesticInterest
                            CType(data.Quote, COptionQuote).OverrideForeignInterest = foreignInterest
                            CType(data.Quote, COptionQuote).OverrideForwardRate = forwardRate
                            CType(data.Quote, COptionQuote).OverrideVolatility = volatility
                            underlyingPrice = data.Quote.PriceData(PriceValueTypes.Mid)

                            data.DomesticInterest = domesticInterest
                            data.ForeignInterest = foreignInterest

                            ' Days are clamped to 7–90. Example: 30 days, range 0.5, vol 0.08,
                            ' minimum 10 gives sqrt(1) × 0.5 × max(0.08, 0.10) = 0.05; at 3 days
                            ' the factor is sqrt(30/7) ≈ 2.07.
                            daysToExpire = Math.Min(Math.Max(optionQuote.DaysToExpire, 7), 90)
                            data.VolatilityShift = Math.Sqrt(30 / daysToExpire) * volatilityRange * Math.Max(volatility, minimumVolatility / 100)
                        End If

                        data.BaseVolatility = volatility
                        ' Rounding to 6 places matches the rounding of the scenario value, so both
                        ' sides of the difference have the same precision.
                        data.BasePrice = modBridgeTraderHelper.Round(underlyingPrice, 6)
                        data.Quantity = quantity
                        positionData.Add(position, data)
                    End If

                    scenarioResult = scenarioResults(position, scenario)
                    ' When a result already exists for this position and scenario, no new row is
                    ' added.
                    If Not scenarioResult.HasValue Then
                        ' The scenario price is basis × (1 + fraction × multiplier): 1.25 with
                        ' 0.03 and −2/3 gives 1.25 − 0.025 = 1.225.
                        scenarioPrice = basis * marginPercent
                        scenarioPrice = modBridgeTraderHelper.Round(basis + scenarioPrice * rangeMultiplier, 12)
                        scenarioVolatility = data.BaseVolatility

                        ' The volatility shift applies only to options and only in scenarios 1–14.
                        If scenario < 15 AndAlso position.isOption Then
                            If scenario Mod 2 = 1 Then
                                scenarioVolatility += data.VolatilityShift
                            Else
                                scenarioVolatility -= data.VolatilityShift
                            End If
                        End If

                        ' Volatility is floored at a small positive value so that pricing never
                        ' receives zero or a negative value.
                        If scenarioVolatility <= 0 Then scenarioVolatility = 0.00001

                        If position.isSpot OrElse data.Quote Is Nothing Then
                            scenarioUnderlying = scenarioPrice
                        Else
                            ' Underlying and forward are both moved to the scenario price before
                            ' repricing.
                            CType(data.Quote, COptionQuote).OverrideUnderlyingValue = scenarioPrice
                            CType(data.Quote, COptionQuote).OverrideForwardRate = scenarioPrice
                            CType(data.Quote, COptionQuote).OverrideVolatility = scenarioVolatility
                            scenarioUnderlying = data.Quote.PriceData(PriceValueTypes.Mid)
                        End If

                        scenarioUnderlying = modBridgeTraderHelper.Round(scenarioUnderlying, 6)
                        ' The directional difference between base and scenario value, along with
                        ' contract size and quantity, is passed to the position's default property
                        ' to give the scenario profit or loss.
                        scenarioResult = CType(position, CBTOpenPosition)(CType(position, CBTPosition).DirectionalPriceDifference(data.BasePrice, scenarioUnderlying), totals.ContractSize, data.Quantity)

                        ' The two extreme moves count for only 35% of their computed result.
                        If scenario = 15 Or scenario = 16 Then
                            scenarioResult = scenarioResult * 0.35
                        End If

                        scenarioResults(position, scenario) = scenarioResult

                        row.DomesticInterest = data.DomesticInterest
                        row.ForeignInterest = data.ForeignInterest
                        row.BaseVolatility = data.BaseVolatility
                        row.RangeValue = scenarioPrice
                        row.ScenarioVolatility = scenarioVolatility
                        row.OrderProfitLoss = scenarioResult.GetValueOrDefault()

                        ' Bought positions with a positive strike also record their result as
                        ' long-option impact.
                        If position.Strike > 0 AndAlso position.isBuy Then
                            row.OrderLongOptionImpact = scenarioResult.GetValueOrDefault()
                        End If

                        scenarios.AddScenarioRow(row)
                    End If
                Next

                ' The collection sums every row of the scenario. The most negative total is kept,
                ' and an index of 0 means no scenario has been recorded yet, so scenario 1 always
                ' seeds it.
                scenarioTotal = scenarios.GetScenarioProfitLoss(scenario)
                If scenarios.LowestScenarioIndex = 0 Or scenarios.MarginValue > scenarioTotal Then
                    scenarios.MarginValue = scenarioTotal
                    scenarios.LowestScenarioIndex = scenario
                End If
            Next

            If isFlat Then
                scenarios.MarginValue = 0
            End If

            ' Any positive total contributes nothing, and the remainder is rounded to the decimals
            ' of the container's base currency, or to the platform's currency when there is no
            ' container.
            Dim lowestValue As Double = Math.Min(0, scenarios.MarginValue)
            Dim container As CBTAccountPositionsCollection = Me.OpenPositionsContainer
            Dim currency As String
            If container IsNot Nothing Then
                currency = container.BaseCurrency
            Else
                currency = m_btl.BaseCurrency
            End If
            result = modBridgeTraderHelper.Round(lowestValue, CType(m_btl, CBridgeTrader).GetCurrencyDecimals(currency))

            ' The loss is negated into a positive margin, so −1234.5 becomes 1234.5.
            If result > 0 Then
                result = 0
            Else
                result *= -1
            End If

        ElseIf marginStyle = MarginCalcStyle.NFA Then

            ' The percentage is not scaled here, unlike in the SPAN branch. Example: long 2, short
            ' 1, basis 1.25, size 100000, factor 1, 2% gives 3 × 1.25 × 100000 × 0.02 = 7500, plus
            ' fixed margin.
            result = (totals.LongQuantity + totals.ShortQuantity) * basis * totals.ContractSize * contractFactor * (marginPercent / 100) + totals.FixedMargin
            Dim nfaRow As MarginScenarioDataRow = scenarios.NewNFARow()
            nfaRow.MarginPercent = marginPercent
            scenarios.MarginValue = result
            scenarios.AddScenarioRow(nfaRow)

        End If

        ' Listeners receive the collection for both styles, and also when no style matched.
        OnMarginCalculated(scenarios)
        Return result

    End Function

End Class
