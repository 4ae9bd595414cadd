' Holds the small cache and context types that option pricing inside COptionQuote passes around. A
' DayCacheList bundles a value date, interpolation terms, rates, start and end day caches and a
' maturity with a list of OptionPriceCache entries, each pairing prices settings with a day cache.
' SettingsSet wraps one such bundle and turns each entry into an ExpiryContext that carries a time
' to expiry measured from a trade date. InterestRateCache chooses between domestic and foreign
' rates by option type and side. priceDataLevels, PriceBook and premiumCache turn spot price
' entries, trader levels and forward premiums into the levels and spread-adjusted premiums used
' for each value type.
Imports IxroLor

Partial Public Class COptionQuote
    Implements IDisposable
    Implements IOptionQuote

    Partial Friend Class InterestRateCache
        Inherits Dictionary(Of PriceValueTypes, DayCacheList)

        ''' <summary>
        ''' For a put, Bid and TraderBid read DomesticRates and every other value type reads
        ''' ForeignRates. For any option type other than Put the choice is reversed, so a call's Bid
        ''' reads ForeignRates and its Ask or Mid reads DomesticRates.
        ''' </summary>
        Default Friend Overloads ReadOnly Property Item(ByVal optionType As fxbOptionType, ByVal valueType As PriceValueTypes) As InterestRates
            Get
                Dim result As InterestRates = Nothing
                If optionType = fxbOptionType.Put Then
                    If valueType = PriceValueTypes.Bid Or valueType = PriceValueTypes.TraderBid Then
                        result = DomesticRates
                    Else
                        result = ForeignRates
                    End If
                Else
                    If valueType = PriceValueTypes.Bid Or valueType = PriceValueTypes.TraderBid Then
                        result = ForeignRates
                    Else
                        result = DomesticRates
                    End If
                End If
                Return result
            End Get
        End Property

        ''' <summary>
        ''' Builds a mixed rate set level by level, taking the domestic side from first and the
        ''' foreign side from second.
        ''' </summary>
        Private Function CombineRates(ByVal first As InterestRates, ByVal second As InterestRates) As InterestRates
            Dim secondary As IRValues
            Dim tertiary As IRValues
            Dim primary As New IRValues(first.Domestic, second.Foreign)
            secondary = Nothing
            tertiary = Nothing
            ' Secondary and tertiary stay Nothing unless both inputs carry both, so
            ' the result has either all three levels or only the primary one.
            If (first.SecondaryValues IsNot Nothing AndAlso first.TertiaryValues IsNot Nothing) AndAlso (second.SecondaryValues IsNot Nothing AndAlso second.TertiaryValues IsNot Nothing) Then
                secondary = New IRValues(first.SecondaryValues.Domestic, second.SecondaryValues.Foreign)
                tertiary = New IRValues(first.TertiaryValues.Domestic, second.TertiaryValues.Foreign)
            End If
            Return New InterestRates(primary, secondary, tertiary)
        End Function
    End Class


    ''' <summary>
    ''' Pairs one prices settings object with the day cache it is priced against; both are fixed at
    ''' construction.
    ''' </summary>
    Friend Class OptionPriceCache
        Public ReadOnly Settings As IPricesSettings
        Public ReadOnly DayCache As CFXCalendar.dteDayCache

        Public Sub New(ByVal pricesSettings As IPricesSettings, ByVal cache As CFXCalendar.dteDayCache)
            Settings = pricesSettings
            DayCache = cache
        End Sub
    End Class


    ''' <summary>
    ''' Adds a time to expiry to an OptionPriceCache. DayCache and Settings read through the stored
    ''' reference, so several contexts can share one cache.
    ''' </summary>
    Friend Class ExpiryContext
        Private _context As OptionPriceCache
        Public ReadOnly TimeToExpiry As Double

        Public ReadOnly Property DayCache As CFXCalendar.dteDayCache
            Get
                Return _context.DayCache
            End Get
        End Property

        Public ReadOnly Property Settings As IPricesSettings
            Get
                Return _context.Settings
            End Get
        End Property

        Public Sub New(ByRef context As OptionPriceCache, ByVal expiry As Double)
            _context = context
            TimeToExpiry = expiry
        End Sub
    End Class


    ''' <summary>
    ''' Read-only bundle of the inputs shared by a group of option price caches: value date,
    ''' interpolation terms, rates, start and end day caches, and maturity.
    ''' </summary>
    Friend Class DayCacheList
        Public ReadOnly Contexts As List(Of OptionPriceCache)
        Public ReadOnly ValueDate As Date
        Public ReadOnly Terms As InterpolationMode
        Public ReadOnly Rates As InterestRates
        Public ReadOnly StartDayCache As CFXCalendar.dteDayCache
        Public ReadOnly EndDayCache As CFXCalendar.dteDayCache
        Public ReadOnly Maturity As Double

        Public Sub New(ByVal contextList As List(Of OptionPriceCache), ByVal valueDay As Date, ByVal interpolation As InterpolationMode, ByVal rateSet As InterestRates, ByVal startCache As CFXCalendar.dteDayCache, ByVal maturityDays As Double, ByVal endCache As CFXCalendar.dteDayCache)
            Contexts = contextList
            ValueDate = valueDay
            Terms = interpolation
            Rates = rateSet
            StartDayCache = startCache
            Maturity = maturityDays
            EndDayCache = endCache
        End Sub
    End Class


    ''' <summary>
    ''' Read-only view over one DayCacheList that passes through its maturity, terms, rates, start
    ''' day cache and value date, and adds an expiry time for each context.
    ''' </summary>
    Friend Class SettingsSet
        Private _snapshot As DayCacheList
        Public ReadOnly Contexts As List(Of ExpiryContext)

        Public ReadOnly Property Maturity As Double
            Get
                Return _snapshot.Maturity
            End Get
        End Property

        Public ReadOnly Property Terms As InterpolationMode
            Get
                Return _snapshot.Terms
            End Get
        End Property

        Public ReadOnly Property Rates As InterestRates
            Get
                Return _snapshot.Rates
            End Get
        End Property

        Public ReadOnly Property StartDayCache As CFXCalendar.dteDayCache
            Get
                Return _snapshot.StartDayCache
            End Get
        End Property

        Public ReadOnly Property ValueDate As Date
            Get
                Return _snapshot.ValueDate
            End Get
        End Property

        Public Sub New(ByVal list As DayCacheList, ByVal dayCache As CFXCalendar.dteDayCache, ByVal tradeDate As Date)
            _snapshot = list
            ' When the bundle has no contexts, Contexts stays Nothing rather than becoming an
            ' empty list, so callers must check it.
            If list.Contexts IsNot Nothing Then
                Contexts = New List(Of ExpiryContext)
                For Each context As OptionPriceCache In list.Contexts
                    ' Each expiry time is what CFXCalendar.DaysFractional gives from the trade
                    ' date to that entry's expiration date. The list keeps the order of
                    ' list.Contexts.
                    Contexts.Add(New ExpiryContext(context, CFXCalendar.DaysFractional(tradeDate, context.Settings.ExpirationDate)))
                Next
            End If
        End Sub
    End Class


    ''' <summary>
    ''' Exposes core, raw and trader price levels. They come from a spot price cache when one is
    ''' present and otherwise from a single trader level, along with any exception met while getting
    ''' them.
    ''' </summary>
    Public Class priceDataLevels
        ''' <summary>
        ''' Double.MinValue marks an unset trader level, in which case Trader falls back to Core.
        ''' </summary>
        Private _trader As Double = Double.MinValue
        Private _base As CPrices.spotPriceCacheBase
        Public ReadOnly Exception As System.Exception = Nothing

        ''' <summary>
        ''' Without a base cache, Core and Raw both return the trader level, so a Nothing base with
        ''' trader 1.25 gives 1.25 for Core, Raw and Trader.
        ''' </summary>
        Public ReadOnly Property Core As Double
            Get
                If _base Is Nothing Then
                    Return _trader
                End If
                Return _base.Core
            End Get
        End Property

        Public ReadOnly Property Raw As Double
            Get
                If _base Is Nothing Then
                    Return _trader
                End If
                Return _base.Raw
            End Get
        End Property

        Private Sub New(ByRef baseCache As CPrices.spotPriceCacheBase, ByVal traderLevel As Double, ByRef err As System.Exception)
            _trader = traderLevel
            _base = baseCache
            Exception = err
        End Sub

        ''' <summary>
        ''' A base whose Core, Raw and SiteRaw are not all zero wins outright. Otherwise, a zero
        ''' trader level with no exception returns one shared instance, built on the first such call
        ''' and reused by all later ones. Every other case gets a fresh instance.
        ''' </summary>
        Public Shared Function Create(ByRef base As CPrices.spotPriceCacheBase, ByVal trader As Double, ByRef Exception As System.Exception) As priceDataLevels
            If base IsNot Nothing Then
                If Not (base.Core = 0 And base.Raw = 0 And base.SiteRaw = 0) Then
                    Return New priceDataLevels(base, trader, Exception)
                End If
            End If
            If trader = 0 Then
                If Exception Is Nothing Then
                    ' The shared instance keeps the base passed on its first creation, which at
                    ' this point is either Nothing or an all-zero cache.
                    If modSharedFunctions.PriceDataLevelsCache Is Nothing Then
                        modSharedFunctions.PriceDataLevelsCache = New priceDataLevels(base, trader, Exception)
                    End If
                    Return modSharedFunctions.PriceDataLevelsCache
                End If
            End If
            Return New priceDataLevels(base, trader, Exception)
        End Function

        Public ReadOnly Property Trader As Double
            Get
                If _trader <> Double.MinValue Then
                    Return _trader
                End If
                Return Core
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Reads spot levels for one option type from a price dictionary keyed by value type. When no
    ''' dictionary is given, it falls back to a fixed forward value.
    ''' </summary>
    Friend Class PriceBook
        Private _prices As Dictionary(Of PriceValueTypes, CPrices.SpotPriceEntry)
        Private _feedInfo As OptionFeedInfo
        Private _optionType As fxbOptionType
        Private _forwardValue As Double

        Public Sub New(ByRef prices As Dictionary(Of PriceValueTypes, CPrices.SpotPriceEntry), ByVal optionType As fxbOptionType, ByRef feedInfo As OptionFeedInfo, ByVal forwardValue As Double)
            _prices = prices
            _optionType = optionType
            _feedInfo = feedInfo
            _forwardValue = forwardValue
        End Sub

        Default Friend ReadOnly Property Price(ByVal valueType As PriceValueTypes) As Double
            Get
                If _prices Is Nothing Then
                    Return _forwardValue
                End If
                ' A value type missing from the dictionary raises KeyNotFoundException.
                Return _prices(valueType).Price
            End Get
        End Property

        Friend Function GetLevel(ByVal valueType As PriceValueTypes) As Double
            If _prices Is Nothing Then
                Return _forwardValue
            End If
            Dim key As PriceValueTypes
            ' For any type other than Put, Bid and Ask are swapped before the lookup, and
            ' TraderBid and TraderAsk likewise, while Mid keeps its own key. A put looks up the
            ' requested type directly.
            If _optionType <> fxbOptionType.Put Then
                Select Case valueType
                    Case PriceValueTypes.Bid
                        key = PriceValueTypes.Ask
                    Case PriceValueTypes.Ask
                        key = PriceValueTypes.Bid
                    Case PriceValueTypes.Mid
                        key = valueType
                    Case PriceValueTypes.TraderAsk
                        key = PriceValueTypes.TraderBid
                    Case PriceValueTypes.TraderBid
                        key = PriceValueTypes.TraderAsk
                End Select
            Else
                key = valueType
            End If
            Dim level As Double
            ' Raw and Direct feeds read the raw value at the swapped key, so a call's Bid returns
            ' the Ask entry's RawValue.
            If _feedInfo.Type = FeedTypes.Raw Or _feedInfo.Type = FeedTypes.Direct Then
                level = _prices(key).RawValue
            ElseIf valueType = PriceValueTypes.Bid Or valueType = PriceValueTypes.Ask Then
                If _feedInfo.Type <> FeedTypes.Mids Then
                    level = (_prices(PriceValueTypes.Bid).RawValue + _prices(PriceValueTypes.Ask).RawValue) / 2
                Else
                    level = (_prices(PriceValueTypes.Bid).CoreValue + _prices(PriceValueTypes.Ask).CoreValue) / 2
                End If
            Else
                ' Trader and Mid types on other feeds read the swapped key's raw value, or its
                ' core value on a Mids feed.
                level = _prices(key).RawValue
                If _feedInfo.Type = FeedTypes.Mids Then
                    level = _prices(key).CoreValue
                End If
            End If
            Return level
        End Function

        Friend ReadOnly Property MidLevel As Double
            Get
                ' Averaging both sides makes the bid/ask swap irrelevant: a raw feed with bid 1.10
                ' and ask 1.12 gives 1.11 for puts and calls alike.
                Return (GetLevel(PriceValueTypes.Bid) + GetLevel(PriceValueTypes.Ask)) / 2
            End Get
        End Property
    End Class


    Partial Public Class premiumCache
        ''' <summary>
        ''' Forward premium before any spread is applied; premium rescales only the part of it above
        ''' ForwardIntrinsicValue.
        ''' </summary>
        Private _forwardPrice As Double
        Friend ReadOnly _valueType As PriceValueTypes
        Friend ReadOnly SpotPrice As Double
        Public ReadOnly Strike As Double
        Public ReadOnly OptionType As fxbOptionType

        Public Sub New(ByVal forwardPremium As Double, ByVal spot As Double, ByVal strikeValue As Double, ByVal kind As fxbOptionType, ByVal valueType As PriceValueTypes)
            _forwardPrice = forwardPremium
            _valueType = valueType
            SpotPrice = spot
            Strike = strikeValue
            OptionType = kind
        End Sub

        ''' <summary>
        ''' Widens the time value (forward premium less intrinsic value) by half the spread as a
        ''' percentage. Ask and TraderAsk move it up and all other value types move it down. With
        ''' forward 0.05, intrinsic 0.03 and spread 2, Ask gives 0.02 × 1.01 + 0.03 = 0.0502 and Bid
        ''' gives 0.0498. A spread of zero returns the forward premium unchanged.
        ''' </summary>
        Default Friend ReadOnly Property premium(ByVal spread As Double) As Double
            Get
                If spread = 0 Then
                    Return _forwardPrice
                End If
                If Not (_valueType = PriceValueTypes.Ask Or _valueType = PriceValueTypes.TraderAsk) Then
                    spread = -1 * spread
                End If
                Return (_forwardPrice - ForwardIntrinsicValue) * (1 + spread / 200) + ForwardIntrinsicValue
            End Get
        End Property

        Friend ReadOnly Property ForwardIntrinsicValue As Double
            Get
                ' Recomputed on every read from the stored spot price, so each premium read with a
                ' non-zero spread evaluates it twice.
                Return ComputeIntrinsicValue(SpotPrice)
            End Get
        End Property
    End Class

End Class
