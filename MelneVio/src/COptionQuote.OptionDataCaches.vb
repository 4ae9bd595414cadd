' Caches the pricing inputs for one option quote at two levels. premiumCache computes intrinsic
' value. siteOptionDataCache bundles premium, volatility, delta, the underlying price book and
' settings for one model date, and exposes values derived from them. accountOptionDataCache wraps
' one site cache and validates it once in its main constructor: price sanity, settings age,
' interpolation rules, display filtering and the volatility cap combine into a single status. The
' copy constructor shares the same site cache and replaces only the price levels.
Imports IxroLor

Partial Public Class COptionQuote
    Implements IDisposable, IOptionQuote

    Partial Public Class premiumCache

        ''' <summary>
        ''' A put gives strike minus rate, and any other type gives rate minus strike; the result is
        ''' floored at zero. Example: strike 1.10 and rate 1.05 give 0.05 for a put, while a call
        ''' gives -0.05, which becomes 0.
        ''' </summary>
        Friend Function ComputeIntrinsicValue(ByVal rate As Double) As Double
            Dim priceDifference As Double = 0.0
            If Me.OptionType = fxbOptionType.Put Then
                priceDifference = Me.Strike - rate
            Else
                priceDifference = rate - Me.Strike
            End If

            ' Written as Not (>= 0) rather than < 0 so that a NaN difference also fails the test
            ' and is returned as 0.
            If Not (priceDifference >= 0.0) Then
                priceDifference = 0.0
            End If
            Return priceDifference
        End Function

    End Class

    ''' <summary>
    ''' Holds the data shared by every accountOptionDataCache built from it; the account level reads
    ''' premium, dates, feed info and settings through this object.
    ''' </summary>
    Public Class siteOptionDataCache

        Private _premiumData As premiumCache
        Private _volatilityData As volCache
        Private _deltaData As valueCache

        Friend ReadOnly OptionDate As Date
        Friend ReadOnly UnderlyingSource As PriceBook
        Friend ReadOnly PricingSettings As SettingsSet

        Public ReadOnly [exception] As Exception
        Public ReadOnly feedInfoUsed As OptionFeedInfo
        Public ReadOnly interestRates As InterestRates

        Friend Sub New(ByRef premData As premiumCache, ByRef OptionFeedInfo As OptionFeedInfo, ByRef myvola As volCache, _
         ByVal modelDate As Date, ByRef ir As InterestRates, ByRef exc As Exception, ByRef settingsIn As SettingsSet, _
         ByRef deltaCache As valueCache, ByRef underlyingCache As PriceBook)
            Me._premiumData = premData
            Me.feedInfoUsed = OptionFeedInfo
            Me._volatilityData = myvola
            ' With no volatility cache supplied, the shared module cache is used instead of
            ' keeping Nothing, so account-level reads of volatility.Status and Raw have an object
            ' to read.
            If Me._volatilityData Is Nothing Then
                Me._volatilityData = modSharedFunctions.VolCache
            End If
            Me.OptionDate = modelDate
            Me.interestRates = ir
            Me.[exception] = exc
            Me.PricingSettings = settingsIn
            Me._deltaData = deltaCache
            Me.UnderlyingSource = underlyingCache
        End Sub

        'main attributes of cache
        Public ReadOnly Property volatility() As volCache
            Get
                Return Me._volatilityData
            End Get
        End Property
        Public ReadOnly Property delta() As valueCache
            Get
                Return Me._deltaData
            End Get
        End Property
        ''' <summary>
        ''' This price type also selects which level underlyingRate reads from the price book and
        ''' which feed entry IsUpToDate checks.
        ''' </summary>
        Public ReadOnly Property priceTypeForSort As PriceValueTypes
            Get
                Return Me._premiumData._valueType
            End Get
        End Property

        'derived values from cache
        Friend ReadOnly Property ForwardRate() As Double
            Get
                ' Returns the premium cache's SpotPrice; accountOptionDataCache marks its status
                ' Invalid when this is 0.
                Return Me._premiumData.SpotPrice
            End Get
        End Property
        Default Friend ReadOnly Property premium(ByVal spot As Double) As Double
            Get
                Return Me._premiumData(spot)
            End Get
        End Property
        Friend ReadOnly Property ForwardIntrinsicValue() As Double
            Get
                Return Me._premiumData.ForwardIntrinsicValue
            End Get
        End Property
        ''' <summary>
        ''' Unlike ForwardIntrinsicValue, which the premium cache supplies ready-made, this is
        ''' recomputed on each read from the current underlying level.
        ''' </summary>
        Friend ReadOnly Property SpotIntrinsicValue As Double
            Get
                Return Me._premiumData.ComputeIntrinsicValue(Me.underlyingRate)
            End Get
        End Property
        Public ReadOnly Property Strike As Double
            Get
                Return Me._premiumData.Strike
            End Get
        End Property
        Friend ReadOnly Property underlyingRate As Double
            Get
                Return Me.UnderlyingSource.GetLevel(Me.priceTypeForSort)
            End Get
        End Property

        ''' <summary>
        ''' Starts at True and returns False only when all of these hold: settings and underlying
        ''' exist, the offset is nonzero, the shifted model date is later than the quote's option
        ''' date, the quote has no override, and the feed's settings time equals the settings value
        ''' date. A zero offset or missing settings therefore always yields True.
        ''' </summary>
        Friend Function IsUpToDate(ByVal nrOfSecondsToAdd As Integer, ByRef quote As COptionQuote) As Boolean
            Dim willChange As Boolean = True

            If Not Me.PricingSettings Is Nothing AndAlso Not Me.UnderlyingSource Is Nothing AndAlso nrOfSecondsToAdd <> 0 Then
                Dim modelDate As Date = Me.OptionDate
                ' Example: a model date of 10:00:00 with 30 seconds added gives 10:00:30, which
                ' passes when the quote's option date is 10:00:10.
                If modelDate.AddSeconds(nrOfSecondsToAdd) > quote.GetDateOfOption(False) Then
                    If Not quote.HasAnyOverride() AndAlso quote._companyPrices2.GetSettingTime(Me.feedInfoUsed(Me.priceTypeForSort)) = Me.PricingSettings.ValueDate Then
                        willChange = False
                    End If
                End If
            End If

            Return willChange
        End Function

    End Class

    Partial Public Class accountOptionDataCache

        ''' <summary>
        ''' Shared by reference with any copy made through the copy constructor, so copies see the
        ''' same premium, volatility and delta data.
        ''' </summary>
        Private _siteData As siteOptionDataCache
        Private CacheTime As Date
        Friend ReadOnly PremiumInput As Double

        Public ReadOnly value As priceDataLevels
        Public ReadOnly settingsDateStale As Boolean
        Public ReadOnly sortPriority As Integer
        Public ReadOnly size As Double
        Public ReadOnly status As PriceDataStatus
        Public ReadOnly model0Date As Date
        Public ReadOnly FilteredOut As Boolean
        Friend ReadOnly TimeToExpiry As Double
        Friend ReadOnly IncludeInCalc As Boolean
        Friend ReadOnly _companyPriceData As CCompanyPrices.CachedConfigSet
        Public ReadOnly volatility As volCache

        Friend ReadOnly Property dte_calculate_value() As Double
            Get
                ' The year fraction is delegated to the feed info, using the settings' day cache
                ' and the TimeToExpiry given at construction.
                Return Me.feedInfoUsed.CalculateYearFraction(Me.daysToExpire, Me.TimeToExpiry)
            End Get
        End Property
        ''' <summary>
        ''' Success only when calendar days fall within the inclusive range configured for the
        ''' feed's BaseID. Example: with min 7 and max 30, 30 days gives Success and 31 gives
        ''' Failed.
        ''' </summary>
        Friend ReadOnly Property dteStatus() As genericStatus
            Get
                If Me.daysToExpire.calendar >= Me._companyPriceData.MinDaysToExpiry(Me.feedInfoUsed.BaseID) Then
                    If Not (Me.daysToExpire.calendar > Me._companyPriceData.MaxDaysToExpiry(Me.feedInfoUsed.BaseID)) Then
                        Return genericStatus.Success
                    End If
                End If
                Return genericStatus.Failed
            End Get
        End Property
        Friend ReadOnly Property deltaStatus() As genericStatus
            Get
                ' Compares the absolute raw delta with the lower bound from the config's default
                ' indexer and with MaxDelta, both keyed by BaseID. Example: bounds 0.1 to 0.9 and
                ' delta -0.95 give abs 0.95, which is OutOfRange.
                If Math.Abs(Me.Delta.Raw) < Me._companyPriceData(Me.feedInfoUsed.BaseID) Or Math.Abs(Me.Delta.Raw) > Me._companyPriceData.MaxDelta(Me.feedInfoUsed.BaseID) Then
                    Return genericStatus.OutOfRange
                End If
                Return genericStatus.Success
            End Get
        End Property
        Friend ReadOnly Property strikeStatus() As genericStatus
            Get
                ' A zero strike is Failed. Otherwise any disagreement with the volatility strike
                ' (checked only when it is positive) or with a lower or upper neighbour's strike
                ' gives OutOfRange.
                If Me.Strike <> 0.0 Then
                    If Me.volatility.Strike > 0.0 And Me.volatility.Strike <> Me.Strike Then
                        Return genericStatus.OutOfRange
                    ElseIf Me.volatility.Lower IsNot Nothing AndAlso Me.volatility.Lower.Strike <> Me.Strike Then
                        Return genericStatus.OutOfRange
                    ElseIf Me.volatility.Upper IsNot Nothing AndAlso Me.volatility.Upper.Strike <> Me.Strike Then
                        Return genericStatus.OutOfRange
                    Else
                        Return genericStatus.Success
                    End If
                End If
                Return genericStatus.Failed
            End Get
        End Property

        ''' <summary>
        ''' Copies every field from the source except value, which takes the new levels; the site
        ''' cache and volatility cache are shared, not duplicated.
        ''' </summary>
        Friend Sub New(ByRef copy As accountOptionDataCache, ByRef data As priceDataLevels)
            Me._siteData = copy._siteData
            Me.PremiumInput = copy.PremiumInput
            Me.value = data
            Me.settingsDateStale = copy.settingsDateStale
            Me.sortPriority = copy.sortPriority
            Me.size = copy.size
            Me.status = copy.status
            Me.model0Date = copy.model0Date
            Me.FilteredOut = copy.FilteredOut
            Me.CacheTime = copy.CacheTime
            Me.TimeToExpiry = copy.TimeToExpiry
            Me.IncludeInCalc = copy.IncludeInCalc
            Me._companyPriceData = copy._companyPriceData
            Me.volatility = copy.volatility
        End Sub

        ''' <summary>
        ''' _siteData must be assigned first, because premium, feedInfoUsed, settings and
        ''' DateOfOption all read through it later in this constructor.
        ''' </summary>
        Friend Sub New(ByVal inData As siteOptionDataCache, ByVal levels As priceDataLevels, ByVal maxVolatility As Double, ByVal premiumIn As Double, ByVal maxSettingsAge As Double, ByVal modelDate As Date, ByVal noFilter As Boolean, ByVal displayList As List(Of Integer), ByVal timeToExpiryIn As Double, ByVal sortPriorityIn As Integer, ByVal interpolationBlacklist As List(Of Integer), ByVal nonStandardList As List(Of Integer), ByVal includeInCalcIn As Boolean, ByRef companyPriceData As CCompanyPrices.CachedConfigSet)
            Dim invalidValue As Boolean
            Dim volStatus As genericStatus

            Me._siteData = inData
            Me.sortPriority = sortPriorityIn
            Me.IncludeInCalc = includeInCalcIn
            Me.value = levels
            Me._companyPriceData = companyPriceData
            Me.TimeToExpiry = timeToExpiryIn
            Me.PremiumInput = premiumIn
            Me.model0Date = modelDate
            ' With no levels supplied, a single level is built from the premium evaluated at
            ' premiumIn.
            If Me.value Is Nothing Then
                Me.value = priceDataLevels.Create(Nothing, Me.premium(premiumIn), Nothing)
            End If

            invalidValue = False
            ' A NaN or infinite raw value is replaced with the shared levels cache and flagged,
            ' and the flag forces an Invalid status below.
            If Double.IsNaN(Me.value.Raw) Or Double.IsInfinity(Me.value.Raw) Then
                Me.value = modSharedFunctions.PriceDataLevelsCache
                invalidValue = True
            End If

            Me.settingsDateStale = False
            ' Only feeds with a positive BaseID are checked for staleness. A missing settings date
            ' (MinValue) counts as stale. Example: maxSettingsAge 60000 with the option two
            ' minutes after settings gives 120000 ms, which is stale.
            If Me.feedInfoUsed.BaseID > 0 Then
                If Me.settingsDate <> Date.MinValue Then
                    If Me.DateOfOption.Subtract(Me.settingsDate).TotalMilliseconds > maxSettingsAge Then
                        Me.settingsDateStale = True
                    End If
                Else
                    Me.settingsDateStale = True
                End If
            End If

            ' Only a Success status can be downgraded here. In either interpolating mode a
            ' blacklisted BaseID is rejected, and non-standard interpolation also requires the
            ' BaseID to be in nonStandardList.
            volStatus = inData.volatility.Status
            If inData.volatility.Status = genericStatus.Success Then
                If Me.settings.Terms = InterpolationMode.InterpolateNonStandard Or Me.settings.Terms = InterpolationMode.InterpolateStandardTenors Then
                    If interpolationBlacklist.Contains(Me.feedInfoUsed.BaseID) Then
                        volStatus = genericStatus.InvalidInterpolationData
                    ElseIf Me.settings.Terms = InterpolationMode.InterpolateNonStandard AndAlso Not nonStandardList.Contains(Me.feedInfoUsed.BaseID) Then
                        volStatus = genericStatus.InvalidInterpolationData
                    End If
                End If
            End If

            ' Aggregate feeds, or any feed when noFilter is set, are never filtered out; otherwise
            ' a feed is kept only when its DisplayID is in displayList.
            If noFilter OrElse Me.feedInfoUsed.IsAggregateFeed Then
                Me.FilteredOut = False
            ElseIf displayList.Contains(Me.feedInfoUsed.DisplayID) Then
                Me.FilteredOut = False
            Else
                Me.FilteredOut = True
            End If

            ' Volatility above the cap turns a Success into Failed. Example: a cap of 0.5 and raw
            ' 0.62 give Failed.
            If volStatus = genericStatus.Success Then
                If inData.volatility.Raw > maxVolatility Then
                    volStatus = genericStatus.Failed
                End If
            End If

            ' When the status is unchanged, the site's cache is reused. Otherwise a new cache with
            ' the same raw, trader, strike, underlying and neighbours but the new status is built,
            ' so the shared site cache is left untouched.
            If inData.volatility.Status = volStatus Then
                Me.volatility = inData.volatility
            Else
                Me.volatility = volCache.CreateCache(volStatusCache.CreateCache(inData.volatility.Raw, inData.volatility.Trader, volStatus, _
                                                    inData.volatility.Strike, inData.volatility.Underlying), _
                                                    inData.volatility.Lower, inData.volatility.Upper)
            End If

            ' Invalid takes priority over Excluded, and Excluded over OK. Only Failed statuses
            ' invalidate, so an OutOfRange strike or InvalidInterpolationData volatility does not
            ' on its own make the price Invalid.
            If invalidValue Or _
                Me.strikeStatus = genericStatus.Failed Or _
                Me.volatility.Raw = 0.0 Or _
                Me.volatility.Status = genericStatus.Failed Or _
                Me.ForwardRate = 0.0 Then
                Me.status = PriceDataStatus.Invalid
            ElseIf Not includeInCalcIn Then
                Me.status = PriceDataStatus.Excluded
            Else
                Me.status = PriceDataStatus.OK
            End If
        End Sub

        Friend ReadOnly Property DateOfOption() As Date
            Get
                Return Me._siteData.OptionDate
            End Get
        End Property
        Public ReadOnly Property Delta() As valueCache
            Get
                Return Me._siteData.delta
            End Get
        End Property
        Public ReadOnly Property feedInfoUsed() As OptionFeedInfo
            Get
                Return Me._siteData.feedInfoUsed
            End Get
        End Property
        Friend ReadOnly Property ForwardRate() As Double
            Get
                Return Me._siteData.ForwardRate
            End Get
        End Property
        Friend ReadOnly Property ForwardIntrinsicValue() As Double
            Get
                Return Me._siteData.ForwardIntrinsicValue
            End Get
        End Property
        Friend ReadOnly Property SpotIntrinsicValue() As Double
            Get
                Return Me._siteData.SpotIntrinsicValue
            End Get
        End Property
        Public ReadOnly Property interestRates() As InterestRates
            Get
                Return Me._siteData.interestRates
            End Get
        End Property
        Default Friend ReadOnly Property premium(ByVal spot As Double) As Double
            Get
                Return Me._siteData.premium(spot)
            End Get
        End Property
        Public ReadOnly Property priceTypeForSort() As PriceValueTypes
            Get
                Return Me._siteData.priceTypeForSort
            End Get
        End Property
        Friend ReadOnly Property settings() As SettingsSet
            Get
                Return Me._siteData.PricingSettings
            End Get
        End Property
        Public ReadOnly Property Strike() As Double
            Get
                Return Me._siteData.Strike
            End Get
        End Property
        Friend ReadOnly Property underlying() As PriceBook
            Get
                Return Me._siteData.UnderlyingSource
            End Get
        End Property
        Friend ReadOnly Property underlyingRate() As Double
            Get
                Return Me._siteData.underlyingRate
            End Get
        End Property
        ''' <summary>
        ''' Read from the site's settings on every access; dteStatus and dte_calculate_value both
        ''' depend on it and need PricingSettings to be set.
        ''' </summary>
        Public ReadOnly Property daysToExpire() As CFXCalendar.dteDayCache
            Get
                Return Me._siteData.PricingSettings.StartDayCache
            End Get
        End Property

    End Class

End Class
