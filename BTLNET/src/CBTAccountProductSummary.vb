' Builds a summary of an account's filled positions for one product, transaction type and quote
' currency, optionally narrowed to puts or calls and to one book. The constructor filters the
' supplied list once and splits the matches into a combined list plus buy and sell lists, which
' nothing changes afterwards. Quantity, cost, open premium, strike and days-to-expiry figures are
' computed lazily by a locked, run-once initialization the first time any of their properties is
' read, and then cached. Offset premium, PnL, value, greek and offset-volatility figures are
' instead re-summed from the lists on every read. All members are private and are reached only
' through the implemented interface.
Imports BridgeTraderInterfaces
Imports IxroLor

Public Class CBTAccountProductSummary
    Implements IBTAccountProductSummary

    ''' <summary>
    ''' Holds every accepted position. A position that is neither buy nor sell lands only here, so
    ''' it feeds strike, days, PnL, greek and offset-volatility totals but no buy or sell figure.
    ''' </summary>
    Private Postions As List(Of IBTPosition)
    Private PositionsBuy As List(Of IBTPosition)
    Private PositionsSell As List(Of IBTPosition)
    Private _totalOpenPremiumBuy As Double
    Private _totalOpenPremiumSell As Double
    Private _averageBuy As Double
    Private _averageSell As Double
    ''' <summary>
    ''' These are contract counts (Quantity summed), whereas the *Total fields below multiply by
    ''' ContractSize to give units.
    ''' </summary>
    Private _quantityBuy As Long
    Private _quantitySell As Long
    Private _quantityBuyTotal As Double
    Private _quantitySellTotal As Double
    Private _costBuy As Double
    Private _costSell As Double
    Private _averageStrike As Double
    Private _DaysToExpire As Double
    ''' <summary>
    ''' Guards the one-time calculation. Once _isInitialized is set, the cached fields are never
    ''' recomputed, so later changes in the positions' figures do not show up in them.
    ''' </summary>
    Private _SyncLock As New Object
    Private _isInitialized As Boolean

    ''' <summary>
    ''' Chains to the full constructor with no option-type or book filter, so every put, call and
    ''' book passes those two tests.
    ''' </summary>
    Sub New(ByRef UnprocessedPositions As List(Of IBTPosition), ByVal QuoteCurrency As String, ByVal Product As String, ByVal TransactionType As BridgeTraderTxnTypes)
        Me.New(UnprocessedPositions, QuoteCurrency, Product, TransactionType, Nothing, Nothing)
    End Sub

    Sub New(ByRef UnprocessedPositions As List(Of IBTPosition), ByVal QuoteCurrency As String, ByVal Product As String, ByVal TransactionType As BridgeTraderTxnTypes, ByVal OptionType As BridgeTraderOptionType?, ByVal BookType As BridgeTraderBookType?)

        Postions = New List(Of IBTPosition)
        PositionsBuy = New List(Of IBTPosition)
        PositionsSell = New List(Of IBTPosition)

        ' The loop variable is typed IBTOpenPosition, so each element is converted on iteration,
        ' and an element not implementing that interface raises InvalidCastException.
        For Each p As IBTOpenPosition In UnprocessedPositions
            ' When BookType is Nothing, If(BookType, p.Book) yields p.Book itself, so the book
            ' test passes for any book; otherwise only positions in that book pass. Unfilled
            ' positions and those with OrderNumber 0 are dropped.
            If p.OrderNumber <> 0 AndAlso p.TransactionType = TransactionType AndAlso p.Product = Product AndAlso p.isFilled AndAlso If(BookType, p.Book) = p.Book Then
                ' With no OptionType every position passes; with Put or Call, only positions whose
                ' isPut or isCall flag matches pass.
                If Not OptionType.HasValue OrElse (OptionType.HasValue AndAlso ((p.isPut AndAlso OptionType = BridgeTraderOptionType.Put) OrElse (p.isCall AndAlso OptionType = BridgeTraderOptionType.Call))) Then
                    ' Positions are kept only when their BaseCurrency equals the QuoteCurrency
                    ' argument.
                    If p.BaseCurrency = QuoteCurrency Then
                        Postions.Add(p)
                        ' isBuy is tested first, so a position flagged both ways is counted only
                        ' as a buy.
                        If p.isBuy Then
                            PositionsBuy.Add(p)
                        ElseIf p.isSell Then
                            PositionsSell.Add(p)
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ' Get stats for positions that have been filled
    Private Sub Initialization()
        SyncLock _SyncLock
            If _isInitialized Then
                Exit Sub
            End If

            ' Every accumulator is zeroed before summing. _averageStrike and _DaysToExpire stay 0
            ' when there is no buy or sell quantity, because the final branch is then skipped.
            _quantityBuyTotal = 0
            _quantitySellTotal = 0
            _quantityBuy = 0
            _quantitySell = 0
            _costBuy = 0
            _costSell = 0
            _totalOpenPremiumBuy = 0
            _totalOpenPremiumSell = 0
            _averageStrike = 0
            _DaysToExpire = 0
            Dim totalStrike As Double = 0
            Dim totalDays As Double = 0

            Dim p As IBTOpenPosition
            For Each p In Me.Postions
                If p.isBuy Then
                    _quantityBuy += p.Quantity
                    _quantityBuyTotal += p.Quantity * p.ContractSize
                    _costBuy += p.Cost
                    ' Open premium is the fill times units, e.g. 2 contracts of size 100 filled at
                    ' 1.5 give 300.
                    _totalOpenPremiumBuy += p.Filled * p.Quantity * p.ContractSize
                ElseIf p.isSell Then
                    _quantitySell += p.Quantity
                    _quantitySellTotal += p.Quantity * p.ContractSize
                    _costSell += p.Cost
                    _totalOpenPremiumSell += p.Filled * p.Quantity * p.ContractSize
                End If
                ' Strike and days are weighted by units over every position in the combined list,
                ' not just buys and sells.
                totalStrike += p.Strike * p.Quantity * p.ContractSize
                ' DaysToExpire is read through the concrete CBTOpenPosition type, so every
                ' position must be that class or derive from it.
                totalDays += CType(p, CBTOpenPosition).DaysToExpire() * p.Quantity * p.ContractSize
            Next p

            ' Averages
            If _quantityBuyTotal > 0 Then
                ' This is the unit-weighted average fill: the 300 above plus 1 contract of 100 at
                ' 3.0 gives premium 600 over 300 units, an average of 2.0.
                _averageBuy = _totalOpenPremiumBuy / _quantityBuyTotal
            Else
                _averageBuy = 0
            End If

            If _quantitySellTotal > 0 Then
                _averageSell = _totalOpenPremiumSell / _quantitySellTotal
            Else
                _averageSell = 0
            End If

            ' Divides by buy plus sell units, e.g. 200 units at strike 50 and 100 at strike 80
            ' give 18000 / 300 = 60.
            If _quantityBuyTotal + _quantitySellTotal > 0 Then
                _averageStrike = totalStrike / (_quantityBuyTotal + _quantitySellTotal)
                _DaysToExpire = totalDays / (_quantityBuyTotal + _quantitySellTotal)
            End If

            _isInitialized = True
        End SyncLock
    End Sub

    ' In option currency
    Private ReadOnly Property TotalOpenPremiumBuy() As Double Implements IBTAccountProductSummary.TotalOpenPremiumBuy
        Get
            ' Each cached getter calls Initialization first, so whichever is read first triggers
            ' the single calculation.
            Call Initialization()
            Return _totalOpenPremiumBuy
        End Get
    End Property

    Private ReadOnly Property TotalOpenPremiumSell() As Double Implements IBTAccountProductSummary.TotalOpenPremiumSell
        Get
            Call Initialization()
            Return _totalOpenPremiumSell
        End Get
    End Property

    ' In option currency
    Private ReadOnly Property TotalOpenPremium() As Double Implements IBTAccountProductSummary.TotalOpenPremium
        Get
            Return TotalOpenPremiumBuy + TotalOpenPremiumSell
        End Get
    End Property

    ''' <summary>
    ''' Offset premium is summed from the buy list on every read rather than cached, so it follows
    ''' the positions' current Offset values.
    ''' </summary>
    Private ReadOnly Property TotalOffsetPremiumBuy() As Double Implements IBTAccountProductSummary.TotalOffsetPremiumBuy
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In PositionsBuy
                total += p.Offset * p.Quantity * p.ContractSize
            Next
            Return total
        End Get
    End Property

    Private ReadOnly Property TotalOffsetPremiumSell() As Double Implements IBTAccountProductSummary.TotalOffsetPremiumSell
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In PositionsSell
                total += p.Offset * p.Quantity * p.ContractSize
            Next
            Return total
        End Get
    End Property

    Private ReadOnly Property TotalOffsetPremium() As Double Implements IBTAccountProductSummary.TotalOffsetPremium
        Get
            Return TotalOffsetPremiumBuy + TotalOffsetPremiumSell
        End Get
    End Property

    Private ReadOnly Property NetOffsetPremium() As Double Implements IBTAccountProductSummary.NetOffsetPremium
        Get
            Return TotalOffsetPremiumBuy - TotalOffsetPremiumSell
        End Get
    End Property

    Private ReadOnly Property NetPremiumBuy() As Double Implements IBTAccountProductSummary.NetPremiumBuy
        Get
            ' Buy-side net is offset minus open premium, while NetPremiumSell reverses the order.
            ' For example, buys opened at 300 and offset at 400 give 100.
            Return TotalOffsetPremiumBuy - TotalOpenPremiumBuy
        End Get
    End Property

    Private ReadOnly Property NetPremiumSell() As Double Implements IBTAccountProductSummary.NetPremiumSell
        Get
            Return TotalOpenPremiumSell - TotalOffsetPremiumSell
        End Get
    End Property

    Private ReadOnly Property NetOpenPremium() As Double Implements IBTAccountProductSummary.NetOpenPremium
        Get
            Return TotalOpenPremiumBuy - TotalOpenPremiumSell
        End Get
    End Property

    Private ReadOnly Property NetPremium() As Double Implements IBTAccountProductSummary.NetPremium
        Get
            ' For example, NetPremiumBuy 100 and NetPremiumSell 40 give 60.
            Return NetPremiumBuy - NetPremiumSell
        End Get
    End Property

    ''' <summary>
    ''' These are unit counts (contracts times size), unlike Quantity and NetQuantity, which count
    ''' contracts.
    ''' </summary>
    Private ReadOnly Property TotalQuantity() As Double Implements IBTAccountProductSummary.TotalQuantity
        Get
            Return TotalQuantityBuy + TotalQuantitySell
        End Get
    End Property

    Private ReadOnly Property NetTotalQuantity() As Double Implements IBTAccountProductSummary.NetTotalQuantity
        Get
            Return TotalQuantityBuy - TotalQuantitySell
        End Get
    End Property

    Private ReadOnly Property TotalQuantityBuy() As Double Implements IBTAccountProductSummary.TotalQuantityBuy
        Get
            Call Initialization()
            Return _quantityBuyTotal
        End Get
    End Property

    Private ReadOnly Property TotalQuantitySell() As Double Implements IBTAccountProductSummary.TotalQuantitySell
        Get
            Call Initialization()
            Return _quantitySellTotal
        End Get
    End Property

    Private ReadOnly Property AverageBuy() As Double Implements IBTAccountProductSummary.AverageBuy
        Get
            Call Initialization()
            Return _averageBuy
        End Get
    End Property

    Private ReadOnly Property AverageSell() As Double Implements IBTAccountProductSummary.AverageSell
        Get
            Call Initialization()
            Return _averageSell
        End Get
    End Property

    Private ReadOnly Property NetAverageFill() As Double Implements IBTAccountProductSummary.NetAverageFill
        Get
            Return AverageBuy - AverageSell
        End Get
    End Property

    ' In deal currency
    Private ReadOnly Property TotalOpenCostBuy() As Double Implements IBTAccountProductSummary.TotalOpenCostBuy
        Get
            Call Initialization()
            Return _costBuy
        End Get
    End Property

    ' In deal currency
    Private ReadOnly Property TotalOpenCostSell() As Double Implements IBTAccountProductSummary.TotalOpenCostSell
        Get
            Call Initialization()
            Return _costSell
        End Get
    End Property

    ' In deal currency
    Private ReadOnly Property TotalOpenCost() As Double Implements IBTAccountProductSummary.TotalOpenCost
        Get
            ' Absolute values make this a gross size regardless of each side's sign, whereas
            ' NetCost adds the signed totals. Costs of 500 and -200 give 700 here and 300 there.
            Return Math.Abs(TotalOpenCostBuy) + Math.Abs(TotalOpenCostSell)
        End Get
    End Property

    ' In deal currency
    Private ReadOnly Property NetCost() As Double Implements IBTAccountProductSummary.NetCost
        Get
            Return TotalOpenCostBuy + TotalOpenCostSell
        End Get
    End Property

    ' In deal currency
    Private ReadOnly Property NetPNL() As Double Implements IBTAccountProductSummary.NetPNL
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            ' PnL is summed fresh from the combined list on each read, as the buy and sell PnL and
            ' value totals below are from their own lists.
            For Each p In Postions
                total += p.PnL
            Next
            Return total
        End Get
    End Property

    Private ReadOnly Property NetPNLBuy() As Double Implements IBTAccountProductSummary.NetPNLBuy
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In Me.PositionsBuy
                total += p.PnL
            Next p
            Return total
        End Get
    End Property

    Private ReadOnly Property NetPNLSell() As Double Implements IBTAccountProductSummary.NetPNLSell
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In Me.PositionsSell
                total += p.PnL
            Next p
            Return total
        End Get
    End Property

    Private ReadOnly Property TotalUnrealizedValueBuy() As Double Implements IBTAccountProductSummary.TotalUnrealizedValueBuy
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In Me.PositionsBuy
                total += p.Value
            Next p
            Return total
        End Get
    End Property

    Private ReadOnly Property TotalUnrealizedValueSell() As Double Implements IBTAccountProductSummary.TotalUnrealizedValueSell
        Get
            Dim total As Double = 0
            Dim p As IBTOpenPosition
            For Each p In Me.PositionsSell
                total += p.Value
            Next p
            Return total
        End Get
    End Property

    Private ReadOnly Property NetUnrealizedValue() As Double Implements IBTAccountProductSummary.NetUnrealizedValue
        Get
            ' The value of sells is subtracted from the value of buys.
            Return TotalUnrealizedValueBuy - TotalUnrealizedValueSell
        End Get
    End Property

    Private Function TotalGreek(ByVal greekType As IxroLor.GreekValueTypes) As Double Implements IBTAccountProductSummary.TotalGreek
        ' total starts at the Double default of 0, and each position's GreekData for the requested
        ' type is added without unit weighting.
        Dim total As Double
        Dim p As IBTOpenPosition
        For Each p In Me.Postions
            total += p.GreekData(greekType)
        Next p
        Return total
    End Function

    Private Function AverageGreek(ByVal greekType As IxroLor.GreekValueTypes) As Double Implements IBTAccountProductSummary.AverageGreek
        Dim total As Double = Me.TotalGreek(greekType)
        ' Divides by the unit-weighted TotalQuantity, so a greek total of 30 over 300 units
        ' averages 0.1; with no units it returns 0.
        If TotalQuantity > 0 Then
            AverageGreek = total / TotalQuantity
        Else
            AverageGreek = 0
        End If
    End Function

    Private ReadOnly Property AverageStrike() As Double Implements IBTAccountProductSummary.AverageStrike
        Get
            Call Initialization()
            Return _averageStrike
        End Get
    End Property

    Private ReadOnly Property AverageDaysToExpire() As Double Implements IBTAccountProductSummary.AverageDaysToExpire
        Get
            Call Initialization()
            Return _DaysToExpire
        End Get
    End Property

    Private ReadOnly Property AverageOffsetVolatility() As Double Implements IBTAccountProductSummary.AverageOffsetVolatility
        Get
            'average offset vol
            Dim Total As Double
            Dim p As IBTOpenPosition
            For Each p In Postions
                ' Offset volatility also needs the concrete CBTOpenPosition. It is weighted by
                ' units before division by TotalQuantity.
                Total += CType(p, CBTOpenPosition).OffsetVolatility() * p.Quantity * p.ContractSize

            Next
            If TotalQuantity > 0 Then
                Return Total / TotalQuantity
            Else
                Return 0
            End If
        End Get
    End Property

    Private ReadOnly Property Product() As String Implements IBTAccountProductSummary.Product
        Get
            ' Descriptive fields come from the first position, which the constructor filters make
            ' share Product, TransactionType and BaseCurrency with the rest. With no positions
            ' this returns an empty string.
            If Postions.Count > 0 Then
                Return Postions.First.Product
            Else
                Return ""
            End If
        End Get
    End Property
    Private ReadOnly Property QuantityBuy() As Double Implements IBTAccountProductSummary.QuantityBuy
        Get
            Call Initialization()
            Return _quantityBuy
        End Get
    End Property

    Private ReadOnly Property QuantitySell() As Double Implements IBTAccountProductSummary.QuantitySell
        Get
            Call Initialization()
            Return _quantitySell
        End Get
    End Property

    Private ReadOnly Property Quantity() As Double Implements IBTAccountProductSummary.Quantity
        Get
            ' This counts contracts without contract size, summing the cached buy and sell counts.
            Return QuantityBuy + QuantitySell
        End Get
    End Property

    Private ReadOnly Property NetQuantity() As Double Implements IBTAccountProductSummary.NetQuantity
        Get
            Return QuantityBuy - QuantitySell
        End Get
    End Property

    Private ReadOnly Property TransactionType() As BridgeTraderTxnTypes Implements IBTAccountProductSummary.TransactionType
        Get
            If Postions.Count > 0 Then
                Return Postions.First.TransactionType
            Else
                ' With no positions, Nothing converts to the enum's zero value.
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property BaseCurrency() As String Implements IBTAccountProductSummary.BaseCurrency
        Get
            If Postions.Count > 0 Then
                Return Postions.First.BaseCurrency
            Else
                Return ""
            End If
        End Get
    End Property

    Private ReadOnly Property OffsetExchangeRate() As Double Implements IBTAccountProductSummary.OffsetExchangeRate
        Get
            If Postions.Count > 0 Then
                ' Only the first position's rate is reported; the other positions' rates are not
                ' compared with it.
                Return CType(Postions.First, IBTOpenPosition).OffsetExchangeRate()
            Else
                Return 0
            End If
        End Get
    End Property
End Class
