' Holds one option quote from a price request, which may carry an attached hedge quote, and
' exposes every value only through ILPOptionQuote. The constructor copies its arguments into
' private fields one to one. Each read-only property returns its field unchanged. Nothing is
' validated, parsed or derived, so callers see exactly what the constructor got, including Nothing
' for the nullable dates, strike, delta and mid premium. Unlike CLPHedgeQuote, this class carries
' no DataContract attributes.
Imports IxroLor

Public Class CLPOptionQuote
    Implements ILPOptionQuote

    ''' <summary>
    ''' The parameter order here must match every caller positionally. Several neighbours share a
    ''' type (Double? midPremium, Delta and Strike; String QuoteID, QuoteReqID and Maturity), so
    ''' swapping two of them still compiles but mislabels the values.
    ''' </summary>
    Public Sub New(ByVal priceType As PriceValueTypes,
                   ByVal Symbol As String,
                   ByVal midPremium As Double?,
                   ByVal TradeDate As Date?,
                   ByVal QuoteID As String,
                   ByVal QuoteReqID As String,
                   ByVal Maturity As String,
                   ByVal premium As Double,
                   ByVal PremiumDate As Date?,
                   ByVal DeliveryDate As Date?,
                   ByVal TradingSessionID As String,
                   ByVal PremiumCurrency As String,
                   ByVal volatility As Double,
                   ByVal Delta As Double?,
                   ByVal Strike As Double?,
                   ByVal Tradeable As Boolean, ByVal validUntil As Date?, ByRef hedge As ILPHedgeQuote)
        m_priceType = priceType
        m_symbol = Symbol
        m_midPremium = midPremium
        m_tradeDate = TradeDate
        m_quoteID = QuoteID
        m_quoteReqID = QuoteReqID
        m_maturity = Maturity
        m_premiumDate = PremiumDate
        m_deliveryDate = DeliveryDate
        m_tradingSessionID = TradingSessionID
        m_premiumCurrency = PremiumCurrency
        m_delta = Delta
        m_strike = Strike
        m_tradeable = Tradeable
        m_validUntil = validUntil
        m_premium = premium
        m_volatility = volatility
        ' Although hedge is passed ByRef, only the reference it holds at this moment is kept.
        ' Assigning the caller's variable later does not change m_hedge, while changes made to the
        ' shared hedge object itself remain visible here.
        m_hedge = hedge
    End Sub

    ''' <summary>
    ''' As in CLPHedgeQuote, the Private properties make each value readable only through an
    ''' ILPOptionQuote reference.
    ''' </summary>
    Private ReadOnly Property hedge() As ILPHedgeQuote Implements ILPOptionQuote.hedge
        Get
            Return m_hedge
        End Get
    End Property

    Private ReadOnly Property premium() As Double Implements ILPOptionQuote.premium
        Get
            Return m_premium
        End Get
    End Property

    Private ReadOnly Property priceType() As PriceValueTypes Implements ILPOptionQuote.priceType
        Get
            Return m_priceType
        End Get
    End Property

    Private ReadOnly Property volatility() As Double Implements ILPOptionQuote.volatility
        Get
            Return m_volatility
        End Get
    End Property

    ''' <summary>
    ''' A field declared Date? or Double? uses Nothing to mean that the value was not supplied.
    ''' Readers must test HasValue before using Value, or they will get an exception.
    ''' </summary>
    Private m_deliveryDate As Date?

    Private ReadOnly Property DeliveryDate() As Date? _
        Implements ILPOptionQuote.DeliveryDate
        Get
            Return m_deliveryDate
        End Get
    End Property

    Private m_delta As Double?

    Private ReadOnly Property Delta() As Double? _
        Implements ILPOptionQuote.Delta
        Get
            Return m_delta
        End Get
    End Property

    ''' <summary>
    ''' Maturity is kept as the raw string passed in and is never parsed into a date, so its format
    ''' is whatever the caller supplied.
    ''' </summary>
    Private m_maturity As String

    Private ReadOnly Property Maturity() As String _
        Implements ILPOptionQuote.Maturity
        Get
            Return m_maturity
        End Get
    End Property

    Private m_midPremium As Double?

    Private ReadOnly Property midPremium() As Double? _
        Implements ILPOptionQuote.midPremium
        Get
            Return m_midPremium
        End Get
    End Property

    ''' <summary>
    ''' premium and volatility are plain Double and cannot be absent, whereas midPremium is
    ''' nullable. A quote without a premium therefore shows up as whatever number the caller passed,
    ''' such as 0.
    ''' </summary>
    Private m_premium As Double

    Private m_premiumCurrency As String

    Private ReadOnly Property PremiumCurrency() As String _
        Implements ILPOptionQuote.PremiumCurrency
        Get
            Return m_premiumCurrency
        End Get
    End Property

    Private m_premiumDate As Date?

    Private ReadOnly Property PremiumDate() As Date? _
        Implements ILPOptionQuote.PremiumDate
        Get
            Return m_premiumDate
        End Get
    End Property

    Private m_quoteID As String

    Private ReadOnly Property QuoteID() As String _
        Implements ILPOptionQuote.QuoteID
        Get
            Return m_quoteID
        End Get
    End Property

    Private m_quoteReqID As String

    Private ReadOnly Property QuoteReqID() As String _
        Implements ILPOptionQuote.QuoteReqID
        Get
            Return m_quoteReqID
        End Get
    End Property

    Private m_strike As Double?

    Private ReadOnly Property Strike() As Double? _
        Implements ILPOptionQuote.Strike
        Get
            Return m_strike
        End Get
    End Property

    Private m_symbol As String

    Private ReadOnly Property Symbol() As String _
        Implements ILPOptionQuote.Symbol
        Get
            Return m_symbol
        End Get
    End Property

    Private m_tradeable As Boolean

    Private ReadOnly Property Tradeable() As Boolean _
        Implements ILPOptionQuote.Tradeable
        Get
            Return m_tradeable
        End Get
    End Property

    Private m_tradeDate As Date?

    Private ReadOnly Property TradeDate() As Date? _
        Implements ILPOptionQuote.TradeDate
        Get
            Return m_tradeDate
        End Get
    End Property

    Private m_tradingSessionID As String

    Private ReadOnly Property TradingSessionID() As String _
        Implements ILPOptionQuote.TradingSessionID
        Get
            Return m_tradingSessionID
        End Get
    End Property

    ''' <summary>
    ''' priceType has no property declared beside it. It is read through the priceType property near
    ''' the top of the class.
    ''' </summary>
    Private m_priceType As PriceValueTypes

    Private m_validUntil As Date?

    Private ReadOnly Property validUntil() As Date? _
        Implements ILPOptionQuote.validUntil
        Get
            Return m_validUntil
        End Get
    End Property

    Private m_volatility As Double

    ''' <summary>
    ''' This field is Nothing when the constructor was given no hedge, so readers of
    ''' ILPOptionQuote.hedge must check for Nothing first.
    ''' </summary>
    Private m_hedge As ILPHedgeQuote
End Class
