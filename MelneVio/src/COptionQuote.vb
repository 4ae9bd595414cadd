' Wraps a company-prices source and an optional expiry date to give option quote values for each
' price type. Most accessors fetch a per-price-type account data entry through
' GetAccountOptionData and return one of its fields, or a default value when no entry exists.
' Other helpers read configuration values from the company prices, keyed by an id and often
' indexed by the expiry month. Setting override feeds replaces the price-depth cache, so depth
' data built before the change is not reused.
Imports IxroLor

Partial Public Class COptionQuote
    Implements IDisposable, IOptionQuote

    Private _optionType As mibevanOptionType = mibevanOptionType.UNDEFINED
    Private _cachedForeignRate As Double? = Nothing
    Private _cachedDomesticRate As Double? = Nothing
    ''' <summary>
    ''' Kept as the interface for the caller, while _companyPrices2 holds the same object as the
    ''' concrete type so that its configuration and indexer members can be used.
    ''' </summary>
    Private _companyPrices As ICompanyPrices
    Private _companyPrices2 As CCompanyPrices
    Private _expirationDate As Date? = Nothing
    ''' <summary>
    ''' SetOverrideFeeds replaces this store on every call, so cached depth from the previous feed
    ''' selection is dropped.
    ''' </summary>
    Private _priceDepthCache As OptionQuoteCache.OptionCacheStore = New OptionQuoteCache.OptionCacheStore
    ''' <summary>
    ''' Nothing means no feed override is active, and UnsetOverrideFeeds returns it to that state.
    ''' </summary>
    Private _feedList As ArrayList
    Private _spareValue As Object
    Private _unusedObject As Object
    Private _cachedDelta As Double?
    Private _cachedGamma As Double?
    Private _cachedVega As Double?
    Private _rawTradeableAge As Object
    Private _dateOfOptionOverride As Date?
    Private _aggregateFeedType As AggregateFeedType?
    Private _aggregateShowDepth As Boolean?
    Private _aggregateIncludeOutOfRangeVols As Boolean = False
    Private _atmVolatilityAdjustmentValue As Double = 0
    Private _cacheTimeoutMs As Integer = 250
    ''' <summary>
    ''' Keeps this default instance unless the constructor receives a non-Nothing value, so lookups
    ''' always have a cut-time argument.
    ''' </summary>
    Private _cutTimeSettings As DateOrTextValue = New DateOrTextValue
    Private _cachedTimeSpan As TimeSpan? = Nothing
    Private _extraProperties As System.Collections.Specialized.HybridDictionary
    Private _contractStyle As OptionContractStyle? = Nothing
    Private _optionClass As String = Nothing
    Private _callProductName As String = Nothing
    Public RoundDecimals As Integer = 6
    Public RoundLevelsDecimals As Integer = 6
    Public NoDataBehavior As NoDataHandlingMode = NoDataHandlingMode.clone
    Public UseSharedPriceDepthCache As Boolean = False
    Private _disposed As Boolean = False

    Public Sub New(ByRef prices As ICompanyPrices, ByVal expiry As Date?)
        Me.New(prices, expiry, Nothing)
    End Sub

    ''' <summary>
    ''' prices must be a CCompanyPrices or Nothing, because CType throws InvalidCastException for
    ''' any other ICompanyPrices implementation.
    ''' </summary>
    Friend Sub New(ByRef prices As ICompanyPrices, ByVal expiry As Date?, ByVal cutTimeSettings As DateOrTextValue)
        _companyPrices = prices
        _companyPrices2 = CType(_companyPrices, CCompanyPrices)
        If cutTimeSettings IsNot Nothing Then
            _cutTimeSettings = cutTimeSettings
        End If
        _expirationDate = expiry
    End Sub

    Private Sub TraceScope(ByVal scope As String)

    End Sub

    Friend ReadOnly Property CompanyPrices As CCompanyPrices
        Get
            Return _companyPrices2
        End Get
    End Property

    ''' <summary>
    ''' Uses the cut-time settings and the option date as a composite key into the company prices,
    ''' and returns that entry's settings. It returns Nothing when no prices object is set or no
    ''' entry matches.
    ''' </summary>
    Private ReadOnly Property lookupModel0Cache As IPricesSettings
        Get
            Dim entry As CCompanyPrices.AccountCacheEntry

            TraceScope("get_lookupModel0Cache")
            Try
                If _companyPrices2 IsNot Nothing Then
                    entry = _companyPrices2(_cutTimeSettings, GetDateOfOption(False))
                    If entry IsNot Nothing Then
                        Return entry.Settings
                    End If
                End If
            Finally
                ' Runs in Finally so the exit trace is paired with the entry trace even when the
                ' lookup throws.
                TraceScope("~get_lookupModel0Cache")
            End Try

            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Declared Private, so callers can reach it only through the IOptionQuote interface.
    ''' </summary>
    Private Property CacheTimeout_ms As Integer Implements IxroLor.IOptionQuote.CacheTimeout_ms
        Get
            Return _cacheTimeoutMs
        End Get
        Set(ByVal value As Integer)
            _cacheTimeoutMs = value
        End Set
    End Property

    Default Public ReadOnly Property EntryDateUsed(ByVal PriceType As PriceValueTypes) As Date
        Get
            Dim ad As accountOptionDataCache = GetAccountOptionData(PriceType)

            If ad Is Nothing Then
                ' Returning Nothing from a Date property gives Date.MinValue, not a null value.
                Return Nothing
            End If

            Return ad.settingsDate
        End Get
    End Property


    ''' <summary>
    ''' Returns an empty list instead of Nothing when no prices object is set, so callers can
    ''' enumerate it without a null check.
    ''' </summary>
    Private ReadOnly Property ShowModelIfDealMode0 As ArrayList
        Get
            Dim rr As New ArrayList

            If _companyPrices2 IsNot Nothing Then
                rr = _companyPrices2.GetConfigurationArrayList2("CACHE_MODEL_LOADED_0", False, "")
            End If

            Return rr
        End Get
    End Property


    Public Sub SetOverrideFeeds(ByVal FeedsCSV As String)
        Dim SplitStr() As String

        ' The cache is reset before the blank check, so even a call that clears the override drops
        ' cached depth.
        _priceDepthCache = New OptionQuoteCache.OptionCacheStore

        ' Trim of Nothing gives an empty string, so both Nothing and whitespace-only input clear
        ' the override.
        If Len(Trim(FeedsCSV)) = 0 Then
            Me.UnsetOverrideFeeds()
            Exit Sub
        End If

        _feedList = New ArrayList
        ' For example, "3;7" gives the feed list [3, 7]. Any piece that is not an integer, such as
        ' an empty piece from a trailing ";", makes CInt throw partway through the loop.
        SplitStr = Split(FeedsCSV, ";")

        Dim aa As Integer = 0
        While aa < SplitStr.Length
            Dim val As String = SplitStr(aa)
            _feedList.Add(CInt(val))
            aa += 1
        End While
    End Sub

    Public Sub UnsetOverrideFeeds()
        _feedList = Nothing
    End Sub


    ''' <summary>
    ''' Accepts any object, but the getter exposes it only when it is numeric. For example, "500" is
    ''' returned as 500.0, while "abc" is returned as Nothing.
    ''' </summary>
    Public Property OverrideMaxTradeableSettingsAgeMilliseconds As Object
        Get
            If _rawTradeableAge Is Nothing Then
                Return Nothing
            End If

            If IsNumeric(_rawTradeableAge) Then
                Return CDbl(_rawTradeableAge)
            End If

            Return Nothing
        End Get
        Set(ByVal value As Object)
            _rawTradeableAge = value
        End Set
    End Property

    ''' <summary>
    ''' The precedence is: a numeric override, then the configured value, then Double.MaxValue when
    ''' there is neither an override nor a prices object. A non-numeric override reads as Nothing
    ''' here, so it falls through to configuration.
    ''' </summary>
    Private ReadOnly Property MaxTradeableSettingsAgeMilliseconds As Double
        Get
            Dim rr As Double

            Dim x As Object = OverrideMaxTradeableSettingsAgeMilliseconds

            If x Is Nothing AndAlso _companyPrices2 Is Nothing Then
                rr = Double.MaxValue
            ElseIf x Is Nothing Then
                rr = _companyPrices2.GetConfigurationDouble("OQT_MAX_MS", "", Double.MaxValue, #9/9/9999#)
            Else
                rr = CDbl(x)
            End If

            Return rr
        End Get
    End Property

    Private Function ReadDepthRate(ByVal id As Integer) As Double
        Dim rr As Double = 0

        ' Returns 0 when no prices object is set, which matches the configuration default passed
        ' in.
        If _companyPrices2 IsNot Nothing Then
            rr = _companyPrices2.GetConfigurationDouble("CCP_GET_ORIG_SPREAD_LEVEL", id.ToString, 0, #9/9/9999#)
        End If

        Return rr
    End Function

    Private Function ReadDepthSpread(ByVal id As Integer) As Double
        Dim rr As Double = 0

        If _companyPrices2 IsNot Nothing Then
            rr = _companyPrices2.GetConfigurationDouble("CCP_GET_ORIG_DEPTH", id.ToString, 0, #9/9/9999#)
        End If

        Return rr
    End Function

    ''' <summary>
    ''' Do ... Loop Until True runs exactly once. For a March expiry the month index is 2, so the
    ''' configured list needs at least three items, or the result stays 0. Values are parsed with
    ''' the invariant culture, so "1.5" parses the same way in every locale.
    ''' </summary>
    Private Function ReadDepthByExpiryMonth(ByVal id As Integer) As Double
        Dim ss As ArrayList
        Dim rr As Double = 0

        Do
            If _companyPrices2 IsNot Nothing Then
                ss = _companyPrices2.GetConfigurationArrayList2("CCP_GET_ORIG_SKEW", id.ToString, "")
                If ss IsNot Nothing Then
                    ' Reads ExpirationDate, so a quote with no expiry set cannot reach this month
                    ' lookup safely.
                    If ss.Count - 1 >= Me.ExpirationDate.Month - 1 Then
                        rr = Double.Parse(ss(Me.ExpirationDate.Month - 1).ToString, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If
        Loop Until True

        Return rr
    End Function

    ''' <summary>
    ''' Uses the same month-indexed scheme as ReadDepthByExpiryMonth, under a different
    ''' configuration key.
    ''' </summary>
    Private Function ReadDepthForMonth(ByVal id As Integer) As Double
        Dim ss As ArrayList
        Dim rr As Double = 0

        Do
            If _companyPrices2 IsNot Nothing Then
                ss = _companyPrices2.GetConfigurationArrayList2("CCP_GET_ORIG_SEQNUM", id.ToString, "")
                If ss IsNot Nothing Then
                    If ss.Count - 1 >= Me.ExpirationDate.Month - 1 Then
                        rr = Double.Parse(ss(Me.ExpirationDate.Month - 1).ToString, System.Globalization.CultureInfo.InvariantCulture)
                    End If
                End If
            End If
        Loop Until True

        Return rr
    End Function

    ''' <summary>
    ''' True only when the feed's display and base ids match and the entry for the expiry month,
    ''' keyed by the provider id, parses to a non-zero number. Exit Do leaves the single-pass block
    ''' early with False.
    ''' </summary>
    Private Function HasLinkedFeedData(ByVal feed As OptionFeedInfo) As Boolean
        Dim ss As ArrayList
        Dim rr As Boolean = False

        Do
            If Not (feed.DisplayID = feed.BaseID) Then
                Exit Do
            End If

            If _companyPrices2 IsNot Nothing Then
                ss = _companyPrices2.GetConfigurationArrayList2("CCP_GET_LP_ORIG_SWAP_H10", feed.BTLPProviderID.ToString, "")
                If ss IsNot Nothing Then
                    If ss.Count - 1 >= Me.ExpirationDate.Month - 1 Then
                        If Double.Parse(ss(Me.ExpirationDate.Month - 1).ToString, System.Globalization.CultureInfo.InvariantCulture) <> 0 Then
                            rr = True
                        End If
                    End If
                End If
            End If
        Loop Until True

        Return rr
    End Function

    Private Function GetUnderlyingRate(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        If ad Is Nothing Then
            ' Nothing converts to 0.0 for a Double return, so a missing entry is indistinguishable
            ' from a zero rate.
            Return Nothing
        End If

        Return ad.underlyingRate
    End Function

    Private Function GetUnderlyingValue(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        Do
            If ad Is Nothing Then
                Return Nothing
            End If

            ' priceType only chooses the cache entry. The bid side of the underlying is always
            ' returned, and GetUnderlyingAlternate returns the ask side.
            Return ad.underlying(PriceValueTypes._bid)
        Loop Until True
    End Function

    Private Function GetUnderlyingAlternate(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        If ad Is Nothing Then
            Return Nothing
        End If

        Return ad.underlying(PriceValueTypes._ask)
    End Function

    Private Function GetForwardRate(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        If ad Is Nothing Then
            Return Nothing
        End If

        Return ad.ForwardRate
    End Function

    Private Function GetForwardIntrinsicValue(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        If ad Is Nothing Then
            Return Nothing
        End If

        Return ad.ForwardIntrinsicValue

    End Function

    Private Function GetSpotIntrinsicValue(ByVal priceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        If ad Is Nothing Then
            Return Nothing
        End If

        Return ad.SpotIntrinsicValue

    End Function


    Public Function VolatilityUsed(ByVal PriceType As PriceValueTypes) As Double
        Dim ad As accountOptionDataCache = GetAccountOptionData(PriceType)

        Do
            If ad Is Nothing Then
                Return Nothing
            End If

            ' Returns the trader volatility of the chosen entry, or 0.0 when there is no entry.
            Return ad.Volatility.Trader

        Loop Until True
    End Function

    Public Function IRUsed(ByVal priceType As PriceValueTypes) As InterestRates
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        ' Falls back to the shared interest rate set rather than Nothing when no account data
        ' exists for the price type.
        Return If(ad IsNot Nothing, ad.interestRates, modSharedFunctions.InterestRateSet)
    End Function


    ''' <summary>
    ''' The single-pass Do block only wraps the two returns, so the result is simply whether an
    ''' entry exists.
    ''' </summary>
    Private Function HasAccountData(ByVal priceType As PriceValueTypes) As Boolean
        Dim ad As accountOptionDataCache = GetAccountOptionData(priceType)

        Do
            If ad Is Nothing Then
                Return False
            End If

            Return True
        Loop Until True
    End Function

    Public Function OptionDepth(ByVal pricetype As PriceValueTypes) As accountOptionDataCacheList
        Dim rr As accountOptionDataCacheList = Nothing

        ' TryGetValue leaves rr as Nothing when the price type has no depth list, so callers must
        ' check for Nothing.
        getSortedPriceDepth.AccountDataByType.TryGetValue(pricetype, rr)

        Return rr
    End Function

End Class
