Namespace Global.IxroLor
    ''' <summary>
    ''' A liquidity provider's option quote as received. It sits here beside ILPHedgeQuote, which
    ''' its hedge leg uses.
    ''' </summary>
    Public Interface ILPOptionQuote
        ReadOnly Property DeliveryDate As Date?
        ReadOnly Property Delta As Double?
        ReadOnly Property hedge As ILPHedgeQuote
        ReadOnly Property Maturity As String
        ReadOnly Property midPremium As Double?
        ReadOnly Property premium As Double
        ReadOnly Property PremiumCurrency As String
        ReadOnly Property PremiumDate As Date?
        ReadOnly Property priceType As PriceValueTypes
        ReadOnly Property QuoteID As String
        ReadOnly Property QuoteReqID As String
        ReadOnly Property Strike As Double?
        ReadOnly Property Symbol As String
        ReadOnly Property Tradeable As Boolean
        ReadOnly Property TradeDate As Date?
        ReadOnly Property TradingSessionID As String
        ReadOnly Property validUntil As Date?
        ReadOnly Property volatility As Double
    End Interface
End Namespace
