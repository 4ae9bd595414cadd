Imports IxroLor

Partial Public Class CCompanyPrices
    Implements ICompanyPrices, IDisposable

    ''' <summary>
    ''' Prices and settings for the remote's own account. With subscribeEvents the caches reset
    ''' when the server reports new configuration, spreads or liquidity providers.
    ''' </summary>
    Public Sub New(ByRef remote As IMelneVioRemote2, ByVal subscribeEvents As Boolean)
        Me.New(remote, Nothing, Nothing, Nothing, subscribeEvents)
    End Sub

    ''' <summary>
    ''' The depth cache the option quotes of this account share, one per account and symbol. It is
    ''' replaced once the account cache was reset after it was made.
    ''' </summary>
    Friend Function GetSharedDepthCache() As OptionQuoteCache.OptionCacheStore
        Dim prices As IPrices = _prices
        Dim key As New CacheKey(DirectCast(Me, ICompanyPrices).AccountNumber, If(prices Is Nothing, Nothing, prices.Symbol))
        SyncLock _configOverride.optionCacheLock
            Dim store As OptionQuoteCache.OptionCacheStore = Nothing
            If Not _configOverride.quoteKeys.TryGetValue(key, store) OrElse store.CreatedUtc < AccountCacheResetDate Then
                store = New OptionQuoteCache.OptionCacheStore
                _configOverride.quoteKeys(key) = store
            End If
            Return store
        End SyncLock
    End Function

    ''' <summary>
    ''' Loads the option limits the option quotes read: weekday validation, the days an
    ''' interpolation may run out of range, aggregate weights and depth, the volatility caps and
    ''' the feeds that may or may not interpolate. Every value falls back to its open default (no
    ''' cap, no list) when the account is not resolved or the configuration cannot be read.
    ''' </summary>
    Private Sub LoadOptionLimits(ByVal account As String, ByVal sym As ISymbol)
        Dim resolved As Boolean = account IsNot Nothing AndAlso sym IsNot Nothing AndAlso _remote IsNot Nothing AndAlso _remote.BridgeTraderLink IsNot Nothing
        mCache.validateExpirationWeekday = ReadOrDefault(resolved, Function() GetConfigurationInt3(account, sym, OptionSection, ValidateWeekdayKey, 1) <> 0, True)
        mCache.allowOneOfOfRangeMaxDTE = ReadOrDefault(resolved, Function() GetConfigurationInt3(account, sym, OptionSection, OutOfRangeMaxDteKey, 0), 0)
        mCache.aggregateShowDepth = ReadOrDefault(resolved, Function() GetConfigurationInt3(account, sym, OptionSection, AggregateShowDepthKey, 0) <> 0, False)
        mCache.maxVolatility = ReadOrDefault(resolved, Function() GetConfigurationDouble(account, sym, OptionSection, MaxVolatilityKey, Double.MaxValue, #9/9/9999#), Double.MaxValue)
        mCache.maxVolatilityMultipleOfAtm = ReadOrDefault(resolved, Function() GetConfigurationDouble(account, sym, OptionSection, MaxVolatilityAtmKey, Double.MaxValue, #9/9/9999#), Double.MaxValue)
        mCache.allowFixedInterpolationFeedIDs = ReadOrDefault(resolved, Function() ParseFeedIds(GetConfigurationArrayList3(account, sym, OptionSection, InterpolationFeedsKey, "")), New List(Of Integer))
        mCache.denyAnyInterpolationFeedIDs = ReadOrDefault(resolved, Function() ParseFeedIds(GetConfigurationArrayList3(account, sym, OptionSection, NoInterpolationFeedsKey, "")), New List(Of Integer))
        ' Each entry is "feed,weight"; a missing weight counts as 1.
        mCache.aggregateFeedsWeights = ReadOrDefault(resolved, Function() ParseFeedWeights(GetConfigurationArrayList3(account, sym, OptionSection, AggregateWeightsKey, "")), New Dictionary(Of Integer, Double))
    End Sub

    Private Shared Function ReadOrDefault(Of T)(ByVal resolved As Boolean, ByVal read As Func(Of T), ByVal defaultValue As T) As T
        If Not resolved Then Return defaultValue
        Try
            Return read()
        Catch ex As Exception
            Return defaultValue
        End Try
    End Function

    Private Shared Function ParseFeedWeights(ByVal entries As ArrayList) As Dictionary(Of Integer, Double)
        Dim result As New Dictionary(Of Integer, Double)
        If entries Is Nothing Then Return result
        For Each entry As Object In entries
            Dim parts() As String = CStr(entry).Split(","c)
            Dim feed As Integer
            Dim weight As Double = 1
            If Not Integer.TryParse(parts(0), feed) Then Continue For
            If parts.Length > 1 AndAlso Not Double.TryParse(parts(1), System.Globalization.NumberStyles.Any, USCULTURE, weight) Then weight = 1
            result(feed) = weight
        Next
        Return result
    End Function

    ''' <summary>The settings of one expiry of model 0, as Model0Cache keeps them.</summary>
    Friend Class AccountCacheEntry
        Public LastUpdatedUtc As DateTime = DateTime.UtcNow
        ''' <summary>A snapshot of the model-0 settings for the expiry.</summary>
        Public Settings As IPricesSettings
        ''' <summary>The settings stamp of model 0 when the entry was made.</summary>
        Public Model0Date As DateTime
        ''' <summary>The calendar day a tenor was resolved on.</summary>
        Public CalendarDay As Date
    End Class

    Partial Private Class AccountCache
        Public CacheDaysEnabled As Boolean
        Public OptionOffset As Integer
        Public DayPercentages As Dictionary(Of Integer, Double)
        Public LimitEnabled As Boolean
        Public OptionFeedIds As List(Of Integer)
        Public Sizes As List(Of Integer)
        Public MaxLimit As Double
        Public MaxOptionLimit As Double

        Public optionBidIncrement As Double?
        Public optionAskIncrement As Double?
        Public spotBidIncrement As Double?
        Public spotAskIncrement As Double?

        Public validateExpirationWeekday As Boolean?
        Public allowOneOfOfRangeMaxDTE As Integer?
        Public aggregateFeedsWeights As Dictionary(Of Integer, Double)
        Public aggregateShowDepth As Boolean?
        Public maxVolatility As Double?
        Public maxVolatilityMultipleOfAtm As Double?
        Public allowFixedInterpolationFeedIDs As List(Of Integer)
        Public denyAnyInterpolationFeedIDs As List(Of Integer)

        ''' <summary>
        ''' The providers changed: the provider snapshot and the feed lists made from it are
        ''' dropped, and option depth built before now is rebuilt.
        ''' </summary>
        Public Sub Invalidate()
            SyncLock accountCacheLock
                configSet = Nothing
                symbolFeeds.Clear()
                resetDate = DateTime.UtcNow
            End SyncLock
        End Sub

        Public Sub ClearOptionKeys()
            SyncLock accountCacheLock
                accountOptionKeys.Clear()
            End SyncLock
        End Sub

        ''' <summary>Every loaded setting is dropped, so the next read loads it again.</summary>
        Public Sub ClearSettings()
            SyncLock accountCacheLock
                optionsEnabled = Nothing
                contractStyle = Nothing
                feedIds = Nothing
                lpIds = Nothing
                excludedIds = Nothing
                feedId = Nothing
                aggregateFeedType = Nothing
                useAggregate = Nothing
                feedMarkups = Nothing
                OptionFeedIds = Nothing
                Sizes = Nothing
                DayPercentages = Nothing
                optionBidIncrement = Nothing
                optionAskIncrement = Nothing
                spotBidIncrement = Nothing
                spotAskIncrement = Nothing
                validateExpirationWeekday = Nothing
                allowOneOfOfRangeMaxDTE = Nothing
                aggregateFeedsWeights = Nothing
                aggregateShowDepth = Nothing
                maxVolatility = Nothing
                maxVolatilityMultipleOfAtm = Nothing
                allowFixedInterpolationFeedIDs = Nothing
                denyAnyInterpolationFeedIDs = Nothing
                configSet = Nothing
                symbolFeeds.Clear()
                resetDate = DateTime.UtcNow
            End SyncLock
        End Sub
    End Class

    ''' <summary>Limits of the price feeds; a limit no provider sets is open.</summary>
    Partial Friend Class CachedConfigSet
        ''' <summary>The feed's own minimum of calendar days to expiry.</summary>
        Friend Function MinDaysToExpiry(ByVal feed As Integer) As Double
            Return New OptionFeedInfo(feed).MinCalendarDTE
        End Function

        Friend Function MaxDaysToExpiry(ByVal feed As Integer) As Double
            Return GetFeedValue(feed, "MaxDaysToExpiry", Double.MaxValue)
        End Function

        Friend Function MaxDelta(ByVal feed As Integer) As Double
            Return GetFeedValue(feed, "MaxDelta", 1.0)
        End Function

        Friend Function GetMaximumSetting(ByVal settingName As String) As Double
            Return LPMax(settingName)
        End Function

        Friend Function GetMinimumSetting(ByVal settingName As String) As Double
            Return LPMin(settingName)
        End Function
    End Class

    ''' <summary>
    ''' Caches shared by an account and its clones: the feed infos, the option depth caches of the
    ''' quotes and the last option prices.
    ''' </summary>
    Friend Class ConfigOverride
        Public ReadOnly optionCacheLock As New Object
        Public ReadOnly feedInfos As New Dictionary(Of Int32, OptionFeedInfo)
        Public ReadOnly quoteKeys As New Dictionary(Of CacheKey, OptionQuoteCache.OptionCacheStore)
        Public ReadOnly optionPrices As New Dictionary(Of OptionPriceKey, CachedOptionPrice)

        Public Sub Reset()
            SyncLock optionCacheLock
                feedInfos.Clear()
                quoteKeys.Clear()
                optionPrices.Clear()
            End SyncLock
        End Sub
    End Class

    ''' <summary>The last good price of one option, by price type.</summary>
    Friend Class CachedOptionPrice
        Public LastUpdatedUtc As DateTime = DateTime.UtcNow
        Public ReadOnly Prices As New Dictionary(Of PriceValueTypes, Double)
    End Class

    ''' <summary>An option of the shared price cache: strike or delta, type, expiry and request.</summary>
    Friend Class OptionPriceKey
        Private ReadOnly _strike As Double?
        Private ReadOnly _deltaCP As Double?
        Private ReadOnly _type As fxbOptionType
        Private ReadOnly _expiry As DateTime
        Private ReadOnly _request As Integer

        Public Sub New(ByVal strike As Double?, ByVal deltaCP As Double?, ByVal type As fxbOptionType, ByVal expiry As DateTime, ByVal request As Integer)
            _strike = strike
            _deltaCP = deltaCP
            _type = type
            _expiry = expiry
            _request = request
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As OptionPriceKey = TryCast(obj, OptionPriceKey)
            If other Is Nothing Then Return False
            Return Nullable.Equals(_strike, other._strike) AndAlso Nullable.Equals(_deltaCP, other._deltaCP) AndAlso
                _type = other._type AndAlso _expiry = other._expiry AndAlso _request = other._request
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim hash As Long = 17
            hash = hash * 23 + _strike.GetHashCode()
            hash = hash * 23 + _deltaCP.GetHashCode()
            hash = hash * 23 + _type.GetHashCode()
            hash = hash * 23 + _expiry.GetHashCode()
            hash = hash * 23 + _request
            Return modSharedFunctions.LongToIntegerNoOverflow(hash)
        End Function
    End Class

    ''' <summary>The account and symbol a shared depth cache belongs to.</summary>
    Friend Class CacheKey
        Private ReadOnly _account As String
        Private ReadOnly _symbol As String

        Public Sub New(ByVal account As String, ByVal symbol As String)
            _account = If(account, "")
            _symbol = If(symbol, "")
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As CacheKey = TryCast(obj, CacheKey)
            Return other IsNot Nothing AndAlso String.Equals(_account, other._account) AndAlso String.Equals(_symbol, other._symbol)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return modSharedFunctions.LongToIntegerNoOverflow(17L * 23 + _account.GetHashCode() * 23L + _symbol.GetHashCode())
        End Function
    End Class

End Class
