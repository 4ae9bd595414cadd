' Adds override properties and price accessors to COptionQuote. Each override setter stores its
' value in a backing field, and most setters also replace _priceDepthCache with a fresh
' OptionQuoteCache.OptionCacheStore, so later price lookups recompute with the new override
' instead of reusing cached results. The IOptionQuote methods wrap the Get helpers in Try blocks
' that turn any exception into 0. ForwardRate and UnderlyingValue fall back to a second
' calculation when the helper gives 0 or the Rate price type is requested. SolveVolatility refines
' an estimate iteratively by calling ComputeDelta and ComputeVega.
Imports System.Math
Imports IxroLor
Imports ElsymLogger.LogCodes
Imports System.Collections.Generic
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class COptionQuote
    Implements System.IDisposable, IxroLor.IOptionQuote

#Region " Members "

#End Region

#Region " Properties "

    ''' <summary>
    ''' Setting any value, including Nothing, discards the price cache. The getter returns whatever
    ''' _cachedVega holds.
    ''' </summary>
    Public Property OverrideForeignInterest() As Double?
        Set(ByVal value As Double?)
            If value.HasValue AndAlso Not IsNumeric(value) Then Exit Property
            _cachedVega = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
        Get
            If _cachedVega.HasValue Then Return _cachedVega.Value Else Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Unlike most setters in this region, changing this value leaves _priceDepthCache untouched,
    ''' so cached prices stay as they were.
    ''' </summary>
    Public Property ATMVolatilityAdjustment() As Double
        Get
            Return _atmVolatilityAdjustmentValue
        End Get
        Set(ByVal value As Double)
            _atmVolatilityAdjustmentValue = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same pattern as OverrideForeignInterest, but the value is stored in
    ''' _cachedGamma.
    ''' </summary>
    Public Property OverrideDomesticInterest() As Double?
        Set(ByVal value As Double?)
            If value.HasValue AndAlso Not IsNumeric(value) Then Exit Property
            _cachedGamma = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
        Get
            If _cachedGamma.HasValue Then Return _cachedGamma.Value Else Return Nothing
        End Get
    End Property

    Public Property OverrideDateOfOption() As Date?
        Set(ByVal value As Date?)
            ' Assigning the current value, including Nothing over Nothing, returns early and keeps
            ' the cache. Only a real change discards it.
            If Nullable.Equals(value, _dateOfOptionOverride) Then Exit Property
            _dateOfOptionOverride = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
        Get
            Return _dateOfOptionOverride
        End Get
    End Property

    ''' <summary>
    ''' A non-numeric object is silently ignored and the previous value is kept. The getter returns
    ''' the stored value converted with CDbl, or Nothing when no value is set.
    ''' </summary>
    Public Property OverrideUnderlyingValue() As Object
        Set(ByVal value As Object)
            If value IsNot Nothing AndAlso Not IsNumeric(value) Then Exit Property
            _spareValue = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
        Get
            If _spareValue Is Nothing Then Return Nothing
            If Not IsNumeric(_spareValue) Then Return Nothing
            Return CDbl(_spareValue)
        End Get
    End Property

    Public Property OverrideAggregateFeedType() As AggregateFeedType?
        Get
            Return _aggregateFeedType
        End Get
        Set(ByVal value As AggregateFeedType?)
            _aggregateFeedType = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
    End Property

    Public Property AggregateFeedIncludeOutOfRangeVols() As Boolean
        Get
            Return _aggregateIncludeOutOfRangeVols
        End Get
        Set(ByVal value As Boolean)
            _aggregateIncludeOutOfRangeVols = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
    End Property

    ''' <summary>
    ''' This setter and ATMVolatilityAdjustment are the only ones here that do not reset
    ''' _priceDepthCache.
    ''' </summary>
    Public Property OverrideAggregateShowDepth() As Boolean?
        Get
            Return _aggregateShowDepth
        End Get
        Set(ByVal value As Boolean?)
            _aggregateShowDepth = value
        End Set
    End Property

    ''' <summary>
    ''' When set, ComputeForwardRate returns this value directly instead of computing a forward from
    ''' the rates.
    ''' </summary>
    Public Property OverrideForwardRate() As Double?
        Get
            Return _cachedDelta
        End Get
        Set(ByVal value As Double?)
            _cachedDelta = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
    End Property

    ''' <summary>
    ''' Works the same way as OverrideUnderlyingValue, with the value stored in _unusedObject.
    ''' </summary>
    Public Property OverrideVolatility() As Object
        Get
            If _unusedObject Is Nothing Then Return Nothing
            If Not IsNumeric(_unusedObject) Then Return Nothing
            Return CDbl(_unusedObject)
        End Get
        Set(ByVal value As Object)
            If value IsNot Nothing AndAlso Not IsNumeric(value) Then Exit Property
            _unusedObject = value
            _priceDepthCache = New OptionQuoteCache.OptionCacheStore
        End Set
    End Property

#End Region

#Region " IOptionQuote Methods "

    ''' <summary>
    ''' Iteratively adjusts tauLocal, starting from Tau, until the delta computed by ComputeDelta
    ''' meets the target held in _cachedDomesticRate. It returns the final tauLocal, or 0 when the
    ''' inputs are rejected, the volatility lookup fails, or the result is not positive.
    ''' </summary>
    Private Function SolveVolatility( _
    ByVal Tau As Double, _
    ByVal dteDayOfCalc As Double, _
    ByVal cacheOfDaysAndYears As CFXCalendar.dteDayCache, _
    ByVal dom_r As Double, _
    ByRef accntDetailZ As OptionPriceCache, _
    ByRef optnDetailZ As OptionPriceCache, _
    ByVal spotF As Double, _
    passFTp As FeedTypes, _
    ByVal accntIntr As Double, _
    ByVal optnIntr As Double, _
    Optional ByVal modelDelta As Double = Double.MinValue _
    ) As Double

        Dim output As Double = 0.0#

        Dim tauLocal As Double
        Dim diff As Double
        Dim differential As Double
        Dim counter As Integer
        Dim modelVol As Double
        Dim modelDeltaLocal As Double
        Dim modelVega As Double
        Dim iplySettings As IxroLor.IPricesSettings

        Dim objVol As volCache
        Dim objVolStatus As volStatusCache
        Dim objVolStatusAlt As volStatusCache

        tauLocal = Tau

        ' A missing or zero target counts as no target and causes an immediate return of 0.
        diff = _cachedDomesticRate.GetValueOrDefault()

        If diff = 0.0# Or Tau <= 0.0# Or cacheOfDaysAndYears.calendar <= 0 Then

            Return output

        End If

        differential = 1.0#

        counter = 0
        modelVol = 0.0#

        ' The target is negated when the quote's OptionType differs from internalOptionType, the
        ' type that delta and vega are computed for.
        If Me.OptionType <> internalOptionType Then

            diff *= -1.0#

        End If

        ' The loop stops when a step is no larger than 0.000001 or after 100 passes, whichever
        ' comes first. tauLocal keeps its last estimate either way.
        Do While (Abs(differential) > 0.000001 And counter < 100)

            ' When the caller supplies modelDelta, it is used as the volatility on every pass and
            ' the volatility lookup is skipped.
            If modelDelta <> Double.MinValue Then

                modelVol = modelDelta

            Else

                iplySettings = accntDetailZ.Settings
                objVolStatus = ResolveVolatilityStatus(iplySettings, passFTp, _
                   tauLocal, dteDayOfCalc, True)

                ' Without optnDetailZ, the volatility comes from the account status alone.
                ' Otherwise, BuildVolatilityCache combines the account and option statuses.
                If optnDetailZ Is Nothing Then
                    objVol = volCache.CreateCache(objVolStatus)
                Else
                    iplySettings = optnDetailZ.Settings
                    objVolStatusAlt = ResolveVolatilityStatus(iplySettings, passFTp, _
                       tauLocal, dteDayOfCalc, True)
                    objVol = BuildVolatilityCache(cacheOfDaysAndYears, dom_r, _
                        accntDetailZ.DayCache, optnDetailZ.DayCache, _
                        objVolStatus, objVolStatusAlt, AllowOneOfOutRangeMaxDTE)
                End If

                ' Setting tauLocal to 0 makes the check after the loop return 0.
                If objVol.Status = genericStatus.Failed Then

                    tauLocal = 0.0#

                    Exit Do

                End If

                modelVol = objVol.Raw

            End If

            modelDeltaLocal = ComputeDelta(internalOptionType, Tau, tauLocal, spotF, modelVol, accntIntr, _
                optnIntr, cacheOfDaysAndYears.daysInYear)

            modelVega = ComputeVega(internalOptionType, Tau, tauLocal, spotF, modelVol, accntIntr, _
                optnIntr, False, cacheOfDaysAndYears.daysInYear)

            ' The step is the gap between the target and the model delta divided by vega. For
            ' example, a target of 0.25, a model delta of 0.30 and a vega of 0.5 give -0.1, so
            ' tauLocal rises by 0.1.
            differential = (diff - modelDeltaLocal) / modelVega

            tauLocal -= differential

            counter += 1

        Loop

        ' A non-positive estimate is reported as 0, the same value used for failure.
        If tauLocal <= 0.0# Then Return output

        output = tauLocal

        Return output

    End Function

#End Region

#Region " Friend Methods "

    ''' <summary>
    ''' Returns 0 instead of throwing when GetForwardIntrinsicValue raises an exception.
    ''' </summary>
    Friend Function GetPriceOrZero( _
    ByVal priceType As IxroLor.PriceValueTypes) As Double

        Dim output As Double = 0.0#

        Try
            output = GetForwardIntrinsicValue(priceType)
        Catch ex As Exception
            output = 0.0#
        End Try

        Return output

    End Function
#End Region

#Region " Non dte safe functions "

    Private Function PriceDataUnrounded(priceType As IxroLor.PriceValueTypes) As Double Implements IxroLor.IOptionQuote.PriceDataUnrounded
        Return GetPriceValue(priceType, False, True)
    End Function

    Private Function PriceData(priceType As IxroLor.PriceValueTypes) As Double Implements IxroLor.IOptionQuote.PriceData
        Return GetRoundedPrice(priceType, False, True)
    End Function

    Public Function Price_(priceType As IxroLor.PriceValueTypes, gr As Boolean, incs As Boolean) As Double
        Return GetRoundedPrice(priceType, gr, incs)
    End Function

    ''' <summary>
    ''' Rounds to RoundDecimals when gr is True and to RoundLevelsDecimals otherwise. The unrounded
    ''' value comes from GetPriceValue with the same flags.
    ''' </summary>
    Private Function GetRoundedPrice(priceType As IxroLor.PriceValueTypes, gr As Boolean, incs As Boolean) As Double

        Dim decimals As Integer

        If gr Then
            decimals = RoundDecimals
        Else
            decimals = RoundLevelsDecimals
        End If

        Return modSharedFunctions.RoundToDecimals(GetPriceValue(priceType, gr, incs), decimals)

    End Function

#Region " Forward Rate "

    Private Function ForwardRate(priceType As IxroLor.PriceValueTypes) As Double Implements IxroLor.IOptionQuote.ForwardRate

        Dim optionData As accountOptionDataCache
        Dim output As Double = 0.0#

        Try
            output = GetForwardRate(priceType)
        Catch ex As System.Exception
            output = 0.0#
        End Try

        Try
            ' The Rate price type is always recomputed from account option data. Other types are
            ' recomputed only when GetForwardRate gave 0 or threw.
            If output = 0.0# Or priceType = PriceValueTypes.Rate Then
                optionData = GetAccountOptionData(priceType)
                output = ComputeForwardRate(optionData.underlyingRate, optionData.interestRates, _
                    optionData.dte_calculate_value, optionData.daysToExpire.daysInYear)
            End If
        Catch ex As System.Exception
            output = 0.0#
        End Try

        Return output

    End Function

    Private Function ComputeForwardRate(underlyingRate As Double, rates As InterestRates, daysValue As Double, daysInYear As Integer) As Double

        Dim output As Double
        Dim divisor As Double
        ' A set OverrideForwardRate takes priority over any calculation from the rates.
        If OverrideForwardRate.HasValue Then

            output = OverrideForwardRate.Value

        Else

            ' Either rate at or beyond ±1 gives a result of 0.
            If rates.Domestic > -1.0# And _
               rates.Domestic < 1.0# And _
               rates.Foreign > -1 And _
               rates.Foreign < 1 Then


                ' Applies simple interest on a 360-day basis. With underlyingRate 1.2, Domestic
                ' 0.05, Foreign 0.02 and daysValue 90, the divisor is 1.005 and the numerator
                ' factor is 1.0125, giving about 1.20896.
                divisor = 1.0# + rates.Foreign * daysValue / 360.0#

                ' The divisor is zero only when Foreign × daysValue equals -360. Replacing it with
                ' 1 avoids dividing by zero.
                If divisor = 0 Then

                    divisor = 1.0#

                End If

                output = underlyingRate * _
                 (1.0# + (rates.Domestic * daysValue / 360.0#)) / divisor

                ' Any non-finite result is reported as 0, matching the other failure cases.
                If Double.IsInfinity(output) Or Double.IsNaN(output) Then

                    output = 0.0#

                End If

            Else

                output = 0

            End If

        End If


        Return output

    End Function

#End Region

#Region " Spot Intrinsic "

    ''' <summary>
    ''' Returns 0 instead of throwing when GetSpotIntrinsicValue raises an exception.
    ''' </summary>
    Private Function SpotIntrinsicValue(priceType As IxroLor.PriceValueTypes) As Double Implements IxroLor.IOptionQuote.SpotIntrinsicValue

        Dim output As Double = 0

        Try
            output = GetSpotIntrinsicValue(priceType)
        Catch ex As System.Exception
            output = 0.0#
        End Try

        Return output

    End Function
#End Region

#End Region

#Region " DTE Safe Functions "

    Private Function UnderlyingValue(priceType As IxroLor.PriceValueTypes) As Double Implements IxroLor.IOptionQuote.UnderlyingValue

        Dim output As Double = 0.0#

        Try
            output = GetUnderlyingRate(priceType)
        Catch ex As System.Exception
            output = 0.0#
        End Try

        ' When the helper gives 0, or the Rate price type is requested, the value becomes the
        ' SiteRaw average of the company prices.
        If output = 0.0# Or priceType = PriceValueTypes.Rate Then
            Dim companyPricesLocal As ICompanyPrices
            Dim x As IPrices
            Dim rr As Double
            companyPricesLocal = _companyPrices
            x = companyPricesLocal.Prices
            rr = modSharedFunctions.GetAveragePrice(x, modSharedFunctions.PriceSource.SiteRaw)
            ' The Prices collection is assigned back to the company prices object after the
            ' average is read.
            companyPricesLocal.Prices = x
            output = rr

        End If

        Return output

    End Function
#End Region

End Class
