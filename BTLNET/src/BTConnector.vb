' Declares a connector contract for session calls, order execution and market data, and a partial
' open-position class that prices itself through that connector. An option position fetches its
' option quote once and caches it, and a spot or forward position does the same with company
' prices, while a closing trade uses its own fill price. Offset takes the bid for buys and the ask
' for sells, and that offset feeds change, value and PnL, which are rounded to the cash rounding
' length. Greeks take their size from a quote and their sign from side and put/call, then scale by
' quantity and contract size. Exchange rates are fetched again on every value calculation rather
' than cached.
Option Strict Off
Option Explicit On

Imports BridgeTraderInterfaces

''' <summary>
''' Positions reach this contract through the CBridgeTrader's BTConnector for quotes, company prices
''' and exchange rates.
''' </summary>
Public Interface IBTConnector
    Function Version(Host As String, ByRef HostOut As String) As String
    Function Login(ByVal UserID As String, ByVal Password As String, ByVal SessionID As String) As String
    Function Locales() As String
    Function TabPrivs() As String
    Function Reports() As String
    Sub ExecuteOrders(Orders As IOrders)
    Function GetPerson(personNumber As String) As String
    Function Logoff() As String
    'Marketdata Related
    Function GetAllSymbols() As IxroLor.ISymbolCollection
    Function GetExchangeRate(ByVal Symbol As String, ByVal BaseCurrency As String, ByVal dateRequest As Date) As IxroLor.IPrices
    Function AccountCompanyPrices(ByVal AccountNumber As String, ByVal Symbol As String) As IxroLor.ICompanyPrices
    Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote
    ''' <summary>
    ''' The overload with a nullable cut time lets a caller give the time of day at which the option
    ''' expires; OptionQuote passes the expiration date's own time of day here.
    ''' </summary>
    Function AccountOptionQuote(ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As Date, ByVal CutTime As TimeSpan?, ByVal Strike As Double, ByVal isPut As Boolean) As IxroLor.IOptionQuote
End Interface

<Serializable()> Partial Public Class CBTOpenPosition
    Inherits CBTPosition
    Implements IBTOpenPosition

    Protected m_dblFactor As Double = 0R ' Default

#Region " Pricing "
    ''' <summary>
    ''' Cached option quote. It stays Nothing for non-options, and after a fetch that returns
    ''' Nothing, so the next read asks the connector again.
    ''' </summary>
    Protected m_option As IxroLor.IOptionQuote
    Public ReadOnly Property OptionQuote() As IxroLor.IOptionQuote
        Get
            If m_option Is Nothing Then
                If isOption Then m_option = DirectCast(BTL, CBridgeTrader).BTConnector.AccountOptionQuote(AccountNumber, Product, ExpirationDate, ExpirationDate.TimeOfDay, Strike, isPut)
            End If
            Return m_option
        End Get
    End Property
    Protected m_cp As IxroLor.ICompanyPrices
    ''' <summary>
    ''' Returns 0 for anything that is not a transaction. A closing trade returns its fill. Spot and
    ''' forward read the requested price type from cached company prices. Every other kind reads the
    ''' option quote, rounded to the symbol's decimal places.
    ''' </summary>
    Private Function PositionPrice(ByVal enuType As IxroLor.PriceValueTypes) As Double
        Dim dblRetVal As Double = 0R

        If isTransaction Then
            Dim strMessage As String = ""
            Dim strBreakdown As String = ""
            Dim strPutCall As String = ""

            Try
                If isClose Then
                    Return Filled
                ElseIf isSpot OrElse isForward Then
                    ' Company prices are fetched only once per instance, so later Bid and Ask
                    ' reads reuse the same snapshot.
                    If m_cp Is Nothing Then m_cp = DirectCast(BTL, CBridgeTrader).BTConnector.AccountCompanyPrices(AccountNumber, Product)
                    If m_cp IsNot Nothing Then
                        dblRetVal = m_cp.Prices.PriceData(enuType)
                    Else
                        Throw New Exception("No company prices available")
                    End If
                Else
                    If OptionQuote IsNot Nothing Then
                        ' m_option is read directly because the OptionQuote getter on the line
                        ' above has just filled it.
                        dblRetVal = modBridgeTraderHelper.Round(m_option.PriceData(enuType), DirectCast(BTL, CBridgeTrader).Symbol(Product).DecimalPlaces)
                    Else
                        Throw New Exception("Forward pricing not yet implemented")
                    End If
                End If
            Catch e As Exception
                strPutCall = ""
                strBreakdown = String.Format("Account {0} security {1}", AccountNumber, Product)

                If isSpot Then
                    strPutCall = "Spot"
                ElseIf isOption OrElse isForward Then
                    strBreakdown &= String.Format("Expiration {0}", ExpirationDate)

                    If isOption Then
                        strPutCall = String.Format("{0}", If(isCall, "Call", "Put"))
                        strBreakdown &= String.Format("Strike {0}", Strike)
                    Else
                        strPutCall = "Forward"
                    End If
                End If

                ' The Buy/Sell prefix is added only when a kind was recognised, so an unknown kind
                ' leaves that part of the message empty.
                If Not String.IsNullOrEmpty(strPutCall) Then
                    strPutCall = String.Format("{0} {1}", If(isBuy, "Buy", "Sell"), strPutCall)
                End If

                strMessage = String.Format("No {0} price for position {1} of {2}", enuType.ToString.ToLower(), strPutCall, strBreakdown)
                Throw New Exception(strMessage, e)
            End Try

        End If

        Return dblRetVal
    End Function

    ''' <summary>
    ''' Uses the position's own cached quote, so it returns the live greek for this position.
    ''' </summary>
    Private Function GreekData(ByVal greekType As IxroLor.GreekValueTypes) As Double Implements IBTOpenPosition.GreekData
        Return HypotheticalGreekData(greekType, OptionQuote)
    End Function

    ''' <summary>
    ''' The quote is a parameter so a caller can evaluate greeks against a hypothetical quote. The
    ''' raw greek is taken as an absolute value, and the sign comes only from side and put/call.
    ''' Example: a sold call with raw delta 0.4, quantity 10 and contract size 100 gives -1 × 0.4 ×
    ''' 10 × 100 = -400.
    ''' </summary>
    Private Function HypotheticalGreekData(ByVal greekType As IxroLor.GreekValueTypes, ByVal OptionQuote As IxroLor.IOptionQuote) As Double Implements IBTOpenPosition.HypotheticalGreekData
        Dim sign As Integer = 1
        Dim retval As Double

        ' Spot and forward carry a cash delta of 1 per unit and no other greeks, negated for
        ' sells; a buy of 5 with contract size 1 gives delta 5.
        If isSpot OrElse isForward Then
            If greekType = IxroLor.GreekValueTypes.gkDeltaCash Then
                retval = 1R
            Else
                retval = 0R
            End If

            If isSell Then sign = -1
        Else
            ' The greek is read at the price a new trade would pay, the ask for buys and the bid
            ' for sells.
            Dim pricetype As IxroLor.PriceValueTypes = IxroLor.PriceValueTypes.pvBid
            If isBuy Then pricetype = IxroLor.PriceValueTypes.pvAsk

            ' OptionQuote here is the parameter, not the cached property.
            retval = Math.Abs(OptionQuote.GreekDataRaw(greekType, pricetype))

            Select Case greekType
                Case IxroLor.GreekValueTypes.gkDeltaCash
                    If (isSell And isCall) Or (isBuy And isPut) Then sign = -1
                Case IxroLor.GreekValueTypes.gkGamma
                    If isSell Then sign = -1
                Case IxroLor.GreekValueTypes.gkTheta
                    If isBuy Then sign = -1
                Case IxroLor.GreekValueTypes.gkCarry
                    If (isBuy And isCall) Or (isSell And isPut) Then sign = -1
                Case IxroLor.GreekValueTypes.gkRho
                    If (isSell And isCall) Or (isBuy And isPut) Then sign = -1
                Case IxroLor.GreekValueTypes.gkVega
                    If isSell Then sign = -1
            End Select
        End If

        retval = sign * retval * Quantity * ContractSize
        Return retval
    End Function
#End Region

#Region " Indirect Pricing "
    Private Function OffsetExchangeRate() As Double Implements IBTOpenPosition.OffsetExchangeRate
        Return OffsetExchangeRate(BaseCurrency)
    End Function

    ''' <summary>
    ''' Returns the mid rate of Product against the given base currency, or 1 when the trader has
    ''' exchange rates switched off. Nothing is cached, so each call asks the connector again.
    ''' </summary>
    Friend Function OffsetExchangeRate(ByVal BaseCurrency As String, Optional ByVal dtPricingDate As DateTime? = Nothing) As Double
        Dim dblRetVal As Double
        Dim dtRequest As DateTime
        Try

            If BTL.UseExchangeRate Then
                ' A missing pricing date falls back to the server's current time.
                dtRequest = If(dtPricingDate, BTL.ServerDateTime)
                dblRetVal = DirectCast(BTL, CBridgeTrader).BTConnector.GetExchangeRate(Me.Product, BaseCurrency, dtRequest).PriceData(IxroLor.PriceValueTypes.pvMid)
            Else
                dblRetVal = 1R
            End If
        Catch e As Exception
            Dim strMessage As String, strBreakdown As String, strPrefix As String
            strBreakdown = String.Format("Reference currency {0} Base currency {1}", Me.Product, BaseCurrency)
            strPrefix = ""

            ' The date appears in the message only when the caller gave one; otherwise the rate is
            ' reported as current.
            If dtPricingDate IsNot Nothing Then
                strBreakdown = strBreakdown & String.Format("price date {0}", dtRequest)
            Else
                strPrefix = "current "
            End If

            strMessage = String.Format("No {0}FX price for position {1}", strPrefix, strBreakdown)

            Throw New Exception(strMessage, e)
        End Try

        Return dblRetVal
    End Function
#End Region

#Region " Offset Price "
    Public Overloads ReadOnly Property Ask() As Double Implements IBTOpenPosition.Ask
        Get
            Return PositionPrice(IxroLor.PriceValueTypes.pvAsk)
        End Get
    End Property

    Public Overloads ReadOnly Property Bid() As Double Implements IBTOpenPosition.Bid
        Get
            Return PositionPrice(IxroLor.PriceValueTypes.pvBid)
        End Get
    End Property

    Public Overloads ReadOnly Property Change() As Double Implements IBTOpenPosition.Change
        Get
            Return Me.Change(Offset)
        End Get
    End Property

    ''' <summary>
    ''' For a closing trade the change is measured from the fill of the position being closed, not
    ''' from the closing fill, so it reflects the original entry.
    ''' </summary>
    Friend Overloads ReadOnly Property Change(ByVal CloseValue As Double) As Double
        Get
            Dim dblFilledValue As Double = Filled

            If isClose Then
                dblFilledValue = PositionBeingClosed.Filled
            End If

            Return CalculateChange(dblFilledValue, CloseValue)
        End Get
    End Property

    ''' <summary>
    ''' The price at which the position would be unwound: a buy is closed by selling at the bid, a
    ''' sell by buying at the ask.
    ''' </summary>
    Public ReadOnly Property Offset() As Double Implements IBTOpenPosition.Offset
        Get
            Dim dblRetVal As Double

            If isBuy Then
                dblRetVal = Bid
            Else
                dblRetVal = Ask
            End If

            Return dblRetVal
        End Get
    End Property

    <System.Xml.Serialization.XmlIgnore()>
    Protected Overrides ReadOnly Property PnL() As Double Implements IBTOpenPosition.PnL
        Get
            Return HypotheticalPnL(Offset)
        End Get
    End Property

    Public Function HypotheticalPnL(ByVal OffsetValue As Double) As Double Implements IBTOpenPosition.HypotheticalPnL
        ' CostRaw is added to the unrounded value and the sum is rounded once, so no separate
        ' rounding of value and cost is done first.
        Return modBridgeTraderHelper.Round(UnroundedValue(OffsetValue) + CostRaw, CashRoundingLength)
    End Function
#End Region

    Public ReadOnly Property DayCashPnL() As Double Implements BridgeTraderInterfaces.IBTOpenPosition.DayCashPnL
        Get
            ' Removes the portion that rollover contributed, leaving today's cash effect of the
            ' current value.
            Return Me.Value - Me.RolloverContribution
        End Get
    End Property

    ''' <summary>
    ''' Set from outside this class; nothing shown here computes it.
    ''' </summary>
    Protected m_dblRolloverContribution As Double
    Public Property RolloverContribution As Double Implements IBTOpenPosition.RolloverContribution
        Get
            Return m_dblRolloverContribution
        End Get
        Set(value As Double)
            m_dblRolloverContribution = value
        End Set
    End Property

#Region " Value "
    <System.Xml.Serialization.XmlIgnore()>
    Public ReadOnly Property Value() As Double Implements IBTOpenPosition.Value
        Get
            Return Me.Value(Offset)
        End Get
    End Property

    Private ReadOnly Property Value(ByVal OffsetValue As Double) As Double
        Get
            Return modBridgeTraderHelper.Round(UnroundedValue(OffsetValue), CashRoundingLength)
        End Get
    End Property

    ''' <summary>
    ''' Spot values the change from entry times exchange rate and quantity. Every other kind negates
    ''' the directional spot value at the offset, and every call fetches the exchange rate again.
    ''' </summary>
    Private ReadOnly Property UnroundedValue(ByVal OffsetValue As Double) As Double
        Get
            Dim dblSum As Double

            dblSum = 0R

            If isSpot Then
                dblSum = Me.SpotValue(Me.Change(OffsetValue), OffsetExchangeRate(), Me.Quantity)
            Else
                dblSum = -1R * DirectionalSpotValue(OffsetValue, OffsetExchangeRate(), Me.Quantity)
            End If

            Return dblSum
        End Get
    End Property

    ''' <summary>
    ''' Same rounding as Value but at a caller-supplied offset, which allows what-if valuation
    ''' without touching cached prices.
    ''' </summary>
    Public Function HypotheticalValue(ByVal OffsetValue As Double) As Double
        Return Me.Value(OffsetValue)
    End Function
#End Region

#Region " Greeks "
    ''' <summary>
    ''' Returns 0 for non-options, or when no quote can be obtained.
    ''' </summary>
    Public Function DaysToExpire() As Double Implements BridgeTraderInterfaces.IBTOpenPosition.DaysToExpire
        Dim dblRetVal As Double = 0R

        If Me.isOption Then

            If OptionQuote IsNot Nothing Then
                dblRetVal = OptionQuote.DaysToExpire
            End If

        End If

        Return dblRetVal
    End Function

    ''' <summary>
    ''' Takes the volatility from the quote's option calculation data; returns 0 for non-options or
    ''' when no quote is available.
    ''' </summary>
    Public Function OffsetVolatility() As Double Implements BridgeTraderInterfaces.IBTOpenPosition.OffsetVolatility
        Dim dblRetVal As Double = 0R

        If isOption Then

            If OptionQuote IsNot Nothing Then
                dblRetVal = OptionQuote.OptionCalcData(IxroLor.OptionCalcValueTypes.ovcVola)
            End If

        End If

        Return dblRetVal
    End Function
#End Region
End Class
