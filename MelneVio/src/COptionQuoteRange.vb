' Builds a ladder of option quotes on one underlying in one of three modes, picked in this order:
' a non-empty Deltas list, a non-empty Strikes list, or strikes generated StrikeIncrement apart
' around the current or overridden underlying price. Item creates a new COptionQuote for an index
' on each call and copies the range's feeds, no-data mode, cache timeout, option type, overrides
' and expiry setting onto it. Refresh computes generated strikes into a price cache keyed 1 to
' Count, and StrikePrice rebuilds that cache when an index is missing or the cache is older than
' CacheTimeout_ms. Setting Size, PercentageOutOfMoney, StrikeIncrement or OverrideUnderlying
' clears the cache so the next lookup recomputes it.
Imports IxroLor

Public Class COptionQuoteRange
    Implements IOptionQuoteRange
    Implements IDisposable


#Region "Members, properties and construction"
    Private m_OptionType As fxbOptionType = fxbOptionType.Call
    Private m_CompanyPrices As ICompanyPrices
    Private mcCompanyPrices As CCompanyPrices
    Private m_DateOfOption As Nullable(Of Date)
    Private m_OverrideFeeds As String
    Private m_OverrideUnderlying As Object
    Private m_OverrideDateOfOption As Nullable(Of Date)
    Private m_CalculateAllPriceTypes As Boolean = True
    Private m_CacheTimeout_ms As Integer = 250      'we have a cacheout to prevent a spike of UMD requests. In this case updates max every 1/4 second
    ''' <summary>
    ''' Generated strike prices keyed by a 1-based Integer index from 1 to Count, written only by
    ''' Refresh, so index 0 is never present.
    ''' </summary>
    Private m_PriceCache As New Hashtable
    ''' <summary>
    ''' UTC time of the last Refresh; its default value makes the first generated-strike lookup
    ''' refresh.
    ''' </summary>
    Private m_CacheTimeStamp As Date
    ''' <summary>
    ''' 1-based index of the first generated strike at or above the underlying, found by Refresh; 0
    ''' means not yet known.
    ''' </summary>
    Private m_AtTheMoneyIndexCachedValue As Integer
    Private m_Deltas() As Double
    Private m_Strikes() As Double
    ''' <summary>
    ''' Explicit gap between generated strikes; Nothing means the gap is read from the pricing
    ''' settings.
    ''' </summary>
    Private m_StrikeIncrement As Nullable(Of Double)
    ''' <summary>
    ''' Share of Size placed out of the money: with 60 strikes and 2/3, a call ladder centres on
    ''' index 20 and a put ladder on index 40.
    ''' </summary>
    Private m_PercentageOutOfMoney As Double = 2 / 3
    Private m_Size As Integer = 60
    ''' <summary>
    ''' Holds the expiry as a date or a tenor text; it picks how StrikeIncrement looks up settings
    ''' and is handed to each quote Item builds.
    ''' </summary>
    Private m_OptionsCache As COptionQuote.DateOrTextValue
    Private m_SetStrikeFromDelta As Boolean = True

    Friend ReadOnly Property CompanyPrices() As ICompanyPrices
        Get
            Return Me.m_CompanyPrices
        End Get
    End Property

    ''' <summary>
    ''' CP is stored in both the interface field and the CCompanyPrices field that DateOfOption
    ''' passes to COptionQuote.ResolveDate, so it is expected to be a CCompanyPrices.
    ''' </summary>
    Public Sub New(ByRef CP As ICompanyPrices, DateOfOption As Nullable(Of Date))
        Me.m_CompanyPrices = CP
        Me.m_DateOfOption = DateOfOption
        Me.mcCompanyPrices = CP
        Me.m_OptionsCache = New COptionQuote.DateOrTextValue
        m_AtTheMoneyIndexCachedValue = 0
        m_Deltas = Nothing
        m_Strikes = Nothing
        m_StrikeIncrement = Nothing
        Me.m_OverrideDateOfOption = Nothing
        Me.m_OverrideFeeds = Nothing
        NoDataBehavior = NoDataHandlingMode.GetNoDataPriceFromCacheOrReturnNoData
        UseSharedPriceDepthCache = True
    End Sub

    Public Property PercentageOutOfMoney As Double Implements IOptionQuoteRange.PercentageOutOfMoney
        Get
            Return Me.m_PercentageOutOfMoney
        End Get
        Set(value As Double)
            If Me.m_PercentageOutOfMoney <> value Then
                Me.m_PercentageOutOfMoney = value
                Me.m_PriceCache.Clear()
            End If
        End Set
    End Property

    Public Property Size As Integer Implements IOptionQuoteRange.Size
        Get
            Return Me.m_Size
        End Get
        Set(value As Integer)
            If value <> Me.m_Size Then
                Me.m_Size = value
                Me.m_PriceCache.Clear()
            End If
        End Set
    End Property

    Public Property StrikeIncrement As Double Implements IOptionQuoteRange.StrikeIncrement
        Get
            Dim Volatility As Double = 0.0#
            ' Without an explicit increment, the step is the volatility setting of the first
            ' settings model, looked up by tenor text when one is set and by expiry date
            ' otherwise.
            If Not Me.m_StrikeIncrement.HasValue Then
                Dim PS As IPricesSettings = Nothing
                If Me.m_CompanyPrices IsNot Nothing Then
                    If Me.m_CompanyPrices.SettingsModels(0) IsNot Nothing Then
                        If Me.m_OptionsCache.TextValue IsNot Nothing Then
                            PS = Me.m_CompanyPrices.SettingsModels(0).PricesSettings(Me.m_OptionsCache.TextValue, Me.DateOfOption)
                        Else
                            PS = Me.m_CompanyPrices.SettingsModels(0).PricesSettings(Me.m_OptionsCache.DateValue.GetValueOrDefault)
                        End If
                    End If
                End If
                If Not PS Is Nothing Then Volatility = PS.SettingsData(SettingValueTypes.Settings_VolatilitySetting)
            Else
                Volatility = Me.m_StrikeIncrement.GetValueOrDefault
            End If
            ' A zero step is replaced by a tiny positive one, so Refresh never divides by zero and
            ' generated strikes stay distinct.
            If Volatility = 0.0 Then Volatility = 0.00001
            Return Volatility
        End Get
        Set(value As Double)
            ' And binds tighter than Or here: setting 0 clears a stored increment so settings are
            ' used again, setting 0 when none is stored changes nothing, and any other new value
            ' is stored.
            If value = 0.0 And Me.m_StrikeIncrement.HasValue Or value <> Me.m_StrikeIncrement.GetValueOrDefault Then
                If value <> 0#
                    Me.m_StrikeIncrement = value
                Else
                    Me.m_StrikeIncrement = Nothing
                End If
                Me.m_PriceCache.Clear()
            End If
        End Set
    End Property

    Public Property StrikeIncrementPips As Double Implements IOptionQuoteRange.StrikeIncrementPips
        Get
            Dim S As ISymbol = Me.m_CompanyPrices.Symbol
            If S.PipSize = 0.0 Then Return 0.0
            ' Example: an increment of 0.0005 with a pip size of 0.0001 reads as 5 pips.
            Return Me.StrikeIncrement / S.PipSize
        End Get
        Set(value As Double)
            ' Zero pips clears the explicit increment instead of storing it, so the step falls
            ' back to the settings value.
            If value = 0.0 Then
                Me.StrikeIncrement = 0.0
                Return
            End If
            Dim S As ISymbol = Me.m_CompanyPrices.Symbol
            If S.PipSize <> 0.0 Then
                Me.StrikeIncrement = value * S.PipSize
            Else
                Throw New Exception("Cannot get pips for the symbol")
            End If
        End Set
    End Property

    Public Property OverrideUnderlying As Object
        Get
            If Me.m_OverrideUnderlying Is Nothing Then Return Nothing
            ' Only numeric values are returned, as Double; anything else reads as Nothing.
            If IsNumeric(Me.m_OverrideUnderlying) Then Return CDbl(Me.m_OverrideUnderlying)
            Return Nothing
        End Get
        Set(value As Object)
            ' Non-numeric values are ignored and leave both the stored value and the cache
            ' unchanged.
            If value Is Nothing OrElse IsNumeric(value) Then
                Me.m_OverrideUnderlying = value
                Me.m_PriceCache.Clear()
            End If
        End Set
    End Property

    Public Property OverrideDateOfOption As Nullable(Of Date)
        Get
            Return Me.m_OverrideDateOfOption
        End Get
        Set(value As Nullable(Of Date))
            ' The field is assigned only when the new value differs from it; unlike the other
            ' setters, this one keeps the price cache.
            If value.HasValue Then
                If Me.m_OverrideDateOfOption.HasValue Then
                    If Date.Compare(value.GetValueOrDefault, Me.m_OverrideDateOfOption.GetValueOrDefault) = 0 Then Return
                End If
                Me.m_OverrideDateOfOption = value
            ElseIf Me.m_OverrideDateOfOption.HasValue Then
                Me.m_OverrideDateOfOption = value
            End If
        End Set
    End Property

    Public ReadOnly Property AtTheMoneyIndex As Integer Implements IOptionQuoteRange.AtTheMoneyIndex
        Get
            ' The three modes are checked in Item's order: a delta ladder reports the first delta
            ' of magnitude 0.5 or -1, and a strike list reports 0.
            Dim Ret As Integer = Me.m_AtTheMoneyIndexCachedValue
            If Me.m_Deltas IsNot Nothing AndAlso Me.m_Deltas.Length <> 0 Then
                Ret = -1
                For I As Integer = 0 To Me.m_Deltas.Length - 1
                    If Math.Abs(Me.m_Deltas(I)) = 0.5 Then
                        Ret = I
                        Exit For
                    End If
                Next I
                Return Ret
            End If
            If Me.m_Strikes IsNot Nothing AndAlso Me.m_Strikes.Length <> 0 Then Return 0
            ' In generated mode the index Refresh found wins; otherwise the centre comes from Size
            ' and PercentageOutOfMoney, e.g. a call with Size 60 and 2/3 gives 60 - 40 = 20.
            If Ret <> 0 Then Return Ret
            If Me.m_OptionType = fxbOptionType.Call Then
                Ret = Me.Size - CInt(modSharedFunctions.RoundToDecimals(Me.Size * Me.PercentageOutOfMoney, 0))
            Else
                Ret = CInt(modSharedFunctions.RoundToDecimals(Me.Size * Me.PercentageOutOfMoney, 0))
            End If
            If Ret < 0 Then Ret = 0
            If Ret > Me.Size Then Ret = Me.Size - 1
            Return Ret
        End Get
    End Property

    Public ReadOnly Property Count As Integer Implements IOptionQuoteRange.Count
        Get
            If Me.m_CompanyPrices Is Nothing Then Return 0
            ' The count is the delta list length, else the strike list length, else Size for
            ' generated strikes.
            If Me.m_Deltas Is Nothing OrElse Me.m_Deltas.Length <= 0 Then
                If Me.m_Strikes Is Nothing OrElse Me.m_Strikes.Length <= 0 Then Return Me.Size
                Return Me.m_Strikes.Length
            End If
            Return Me.m_Deltas.Length
        End Get
    End Property

    Public ReadOnly Property DateOfOption As Date Implements IOptionQuoteRange.DateOfOption
        Get
            ' An override date, when set, replaces the date resolved from the constructor's value
            ' and the company prices.
            If Not Me.m_OverrideDateOfOption.HasValue Then
                Return COptionQuote.ResolveDate(Me.m_DateOfOption, Me.mcCompanyPrices)
            Else
                Return Me.m_OverrideDateOfOption.GetValueOrDefault
            End If
        End Get
    End Property

    Public Property ExpirationDate As Date Implements IOptionQuoteRange.ExpirationDate
        Get
            ' Index 1 is the first generated strike, while a delta or strike list starts at
            ' index 0. An unavailable quote gives Date.MinValue.
            Dim FirstIndex As Integer = 1
            If (Me.m_Deltas IsNot Nothing AndAlso Me.m_Deltas.Length <> 0) OrElse (Me.m_Strikes IsNot Nothing AndAlso Me.m_Strikes.Length <> 0) Then FirstIndex = 0
            Dim O As IOptionQuote = Me.Item(FirstIndex)
            If O Is Nothing Then Return Nothing Else Return O.ExpirationDate
        End Get
        Set(value As Date)
            Me.m_OptionsCache.SetDate(value)
        End Set
    End Property

    Public Sub SetOverrideFeeds(FeedsCSV As String)
        ' Nothing, an empty string or whitespace alone clears the override, since Trim of Nothing
        ' gives an empty string.
        If Len(Trim(FeedsCSV)) = 0 Then
            Me.UnsetOverrideFeeds()
            Return
        End If
        Me.m_OverrideFeeds = FeedsCSV
    End Sub

    Public Sub UnsetOverrideFeeds()
        Me.m_OverrideFeeds = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' Each read builds a new quote; a failure while creating or configuring it gives Nothing,
    ''' while an out-of-range index fails earlier in StrikePrice or Delta, which run outside the
    ''' Try.
    ''' </summary>
    Private ReadOnly Property Item(Index As Integer) As IOptionQuote Implements IOptionQuoteRange.Item
        Get
            If Me.m_Deltas Is Nothing OrElse Me.m_Deltas.Length = 0 Then
                Dim Strike As Double = Me.StrikePrice(Index)
                Dim O As IOptionQuote
                Try
                    ' The constructor date is passed unchanged, and any override date is applied
                    ' to the quote separately below.
                    O = New COptionQuote(Me.m_CompanyPrices, Me.m_DateOfOption, Me.m_OptionsCache)
                    CType(O, COptionQuote).SetOverrideFeeds(Me.m_OverrideFeeds)
                    CType(O, COptionQuote).NoDataBehavior = Me.NoDataBehavior
                    CType(O, COptionQuote).UseSharedPriceDepthCache = Me.UseSharedPriceDepthCache
                    O.OptionType = Me.OptionType
                    O.StrikePrice = Strike
                    O.CalculateAllPriceTypes = Me.m_CalculateAllPriceTypes
                    O.CacheTimeout_ms = Me.CacheTimeout_ms
                    CType(O, COptionQuote).OverrideUnderlyingValue = Me.OverrideUnderlying
                    CType(O, COptionQuote).OverrideDateOfOption = Me.OverrideDateOfOption
                Catch ex As Exception
                    O = Nothing
                End Try
                Return O
            End If
            Dim Delta As Double = Me.Delta(Index)
            Dim OQP As IOptionQuote
            Try
                OQP = New COptionQuote(Me.m_CompanyPrices, Me.m_DateOfOption, Me.m_OptionsCache)
                CType(OQP, COptionQuote).SetOverrideFeeds(Me.m_OverrideFeeds)
                CType(OQP, COptionQuote).NoDataBehavior = Me.NoDataBehavior
                CType(OQP, COptionQuote).UseSharedPriceDepthCache = Me.UseSharedPriceDepthCache
                OQP.OptionType = Me.OptionType
                OQP.CalculateAllPriceTypes = Me.m_CalculateAllPriceTypes
                OQP.CacheTimeout_ms = Me.CacheTimeout_ms
                ' The delta is set before the optional strike-from-delta call, which works from
                ' that delta.
                OQP.Delta = Delta
                If Me.m_SetStrikeFromDelta Then OQP.SetStrikeFromDelta(Delta)
                CType(OQP, COptionQuote).OverrideUnderlyingValue = Me.OverrideUnderlying
                CType(OQP, COptionQuote).OverrideDateOfOption = Me.OverrideDateOfOption
            Catch ex As Exception
                OQP = Nothing
            End Try
            Return OQP
        End Get
    End Property

    Public Property OptionType As fxbOptionType Implements IOptionQuoteRange.OptionType
        Get
            Return Me.m_OptionType
        End Get
        Set(Value As fxbOptionType)
            Me.m_OptionType = Value
        End Set
    End Property

    Public Property CalculateAllPriceTypes As Boolean Implements IOptionQuoteRange.CalculateAllPriceTypes
        Get
            ' The field keeps its initial True value, as the setter never stores anything.
            Return Me.m_CalculateAllPriceTypes
        End Get
        Set(value As Boolean)
            'we have a special rule. We are always calculating all instrument types.
        End Set
    End Property

    Public Property CacheTimeout_ms As Integer Implements IOptionQuoteRange.CacheTimeout_ms
        Get
            Return Me.m_CacheTimeout_ms
        End Get
        Set(Value As Integer)
            Me.m_CacheTimeout_ms = Value
        End Set
    End Property


    Public Property Deltas As Double() Implements IOptionQuoteRange.Deltas
        Get
            Return Me.m_Deltas
        End Get
        Set(Value As Double())
            Me.m_Deltas = Value
        End Set
    End Property

    ''' <summary>
    ''' Throws when no delta list is set, when it is empty, or when Index is outside it.
    ''' </summary>
    Public Function Delta(Index As Integer) As Double Implements IOptionQuoteRange.Delta
        If Not Me.m_Deltas Is Nothing Then
            If Me.m_Deltas.Length = 0 Then Throw New Exception("Delta market disabled")
            If (Index > Me.m_Deltas.Length - 1) Or Index < 0 Then Throw New Exception("Delta index out of range")
            Return Me.m_Deltas(Index)
        End If
        Throw New Exception("Delta market disabled")
    End Function

    Public Property Strikes As Double() Implements IOptionQuoteRange.Strikes
        Get
            Return Me.m_Strikes
        End Get
        Set(Value As Double())
            Me.m_Strikes = Value
        End Set
    End Property

    Public Function StrikePrice(Index As Integer) As Double Implements IOptionQuoteRange.StrikePrice
        ' Strike prices exist only when no delta list is set; a strike list is read with a 0-based
        ' index, generated strikes with a 1-based one.
        If Me.m_Deltas IsNot Nothing AndAlso Me.m_Deltas.Length <> 0 Then Throw New Exception("Strike info not available for fixed strike options")
        If Me.m_Strikes IsNot Nothing AndAlso Me.m_Strikes.Length > 0 Then
            If Me.m_Strikes.Length <= Index Then Throw New Exception("Not enough strike prices")
            Return Me.m_Strikes(Index)
        End If
        ' The cache is rebuilt when the index is missing or its age exceeds CacheTimeout_ms; an
        ' index outside 1 to Count still misses after the rebuild and gives 0.0.
        If Not Me.m_PriceCache.ContainsKey(Index) Or Date.Compare(Date.UtcNow, Me.m_CacheTimeStamp.AddMilliseconds(Me.CacheTimeout_ms)) > 0 Then Refresh()
        If Not Me.m_PriceCache.ContainsKey(Index) Then Return 0.0
        Return CDbl(Me.m_PriceCache(Index))
    End Function

    Private Sub Refresh()
        Dim StrikeStep As Double
        Dim StrikeTarget As Double
        Dim BestStrikePrice As Double
        Dim LastIndex As Integer
        Dim CheckPrice As Double
        Dim Shift As Integer = 0
        ' Resetting to 0 makes the AtTheMoneyIndex call below use the Size and
        ' PercentageOutOfMoney formula instead of a stale index.
        Me.m_AtTheMoneyIndexCachedValue = 0
        StrikeStep = Me.StrikeIncrement
        StrikeTarget = modSharedFunctions.GetAveragePrice(Me.m_CompanyPrices.Prices, modSharedFunctions.PriceSource.SiteCore)
        ' A numeric override replaces the average SiteCore price as the centre of the ladder.
        If Me.OverrideUnderlying IsNot Nothing Then StrikeTarget = CDbl(Me.OverrideUnderlying)
        If StrikeStep <> 0.0# Then
            ' Rounds the target to the nearest step: a target of 1.23456 with step 0.001 gives
            ' 1235 steps, so 1.235.
            BestStrikePrice = CInt(modSharedFunctions.RoundToDecimals(StrikeTarget / StrikeStep, 0)) * StrikeStep
        Else
            BestStrikePrice = 0.0#
        End If
        ' Moves back to index 1 so the centre index lands on the rounded strike: with centre 20,
        ' 1.235 - 0.020 + 0.001 = 1.216, and index 20 is 1.216 + 19 * 0.001 = 1.235.
        BestStrikePrice = BestStrikePrice - StrikeStep * Me.AtTheMoneyIndex + StrikeStep
        ' Raises a non-positive first strike by 0, 1, 2 and more steps in turn until it is above
        ' zero, keeping it on the step grid.
        Do While BestStrikePrice <= 0.0#
            BestStrikePrice += Shift * StrikeStep
            Shift += 1
        Loop
        LastIndex = Me.Count
        For I As Integer = 1 To LastIndex
            ' Rounding to 6 decimals removes floating drift from adding the step many times.
            CheckPrice = modSharedFunctions.RoundToDecimals(BestStrikePrice + (I - 1) * StrikeStep, 6)
            ' Records the first strike at or above the target; in the example, index 19 gives
            ' 1.234 and index 20 gives 1.235, so 20 is stored.
            If Me.m_AtTheMoneyIndexCachedValue = 0 And CheckPrice >= StrikeTarget Then Me.m_AtTheMoneyIndexCachedValue = I
            Me.m_PriceCache(I) = CheckPrice
        Next I
        Me.m_CacheTimeStamp = Date.UtcNow
    End Sub

    Public Property ExpirationTenor As String Implements IOptionQuoteRange.ExpirationTenor
        Get
            ' Index 1 is read in every mode, so in strike-list and delta modes this is the second
            ' entry.
            Dim O As IOptionQuote = Me.Item(1)
            If O Is Nothing Then Return "" Else Return O.ExpirationTenor
        End Get
        Set(value As String)
            Me.m_OptionsCache.SetText(value)
        End Set
    End Property

#Region "Dispose"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Dropping the company prices and the cache leaves the range unusable; members that price
        ' strikes must not be called after Dispose.
        If Not Me.disposedValue Then
            Me.mcCompanyPrices = Nothing
            If Me.m_PriceCache IsNot Nothing Then
                Me.m_PriceCache.Clear()
                Me.m_PriceCache = Nothing
            End If
            Me.m_CompanyPrices = Nothing
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' When False, delta quotes from Item get the delta only, and their strike is not derived from
    ''' it.
    ''' </summary>
    Public Property SetStrikeFromDelta As Boolean Implements IOptionQuoteRange.SetStrikeFromDelta
        Get
            Return Me.m_SetStrikeFromDelta
        End Get
        Set(value As Boolean)
            Me.m_SetStrikeFromDelta = value
        End Set
    End Property

    Public Property NoDataBehavior As NoDataHandlingMode Implements IOptionQuoteRange.NoDataBehavior

    Public Property UseSharedPriceDepthCache As Boolean Implements IOptionQuoteRange.UseSharedPriceDepthCache

End Class
