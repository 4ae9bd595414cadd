' Handles an option quote's dates, strike and delta, and feed choice. Strike and delta share two
' nullable caches and only one is active at a time: setting one clears the other, and the option
' type keeps the cached delta's sign in step. Dates resolve in a fixed order: live account data,
' then an override, then a stored date, then the prices source's clock. The expiration's date part
' comes from cut-time settings and its time from the cut time, and calendar-based values need the
' company prices calendar.
Imports IxroLor
Imports ElsymLogger
Imports Bridge = BridgeTraderInterfaces


Partial Public Class COptionQuote
    Implements IDisposable
    Implements IxroLor.IOptionQuote


    ''' <summary>
    ''' Account data stored for this price type wins; otherwise the first feed's display ID is
    ''' returned.
    ''' </summary>
    Public Function SettingsFeedUsed(ByVal PriceType As PriceValueTypes) As Integer
        If Me.HasAccountData(PriceType) = True Then
            Return Me.GetAccountOptionData(PriceType).feedInfoUsed.DisplayID
        End If
        Return Me.firstFeedInfo.DisplayID
    End Function
    Public Function SettingsFeedInfoUsed(ByVal PriceType As PriceValueTypes) As OptionFeedInfo
        If Me.HasAccountData(PriceType) = True Then
            Return Me.GetAccountOptionData(PriceType).feedInfoUsed
        End If
        Return Me.firstFeedInfo
    End Function

    ''' <summary>
    ''' Vanilla contracts report their own type. Other styles keep the type only when the matching
    ''' product (CallProduct for a call, PutProduct for a put) equals currency field 1, and flip it
    ''' otherwise.
    ''' </summary>
    Public ReadOnly Property internalOptionType As IxroLor.fxbOptionType
        Get
            If Me.ContractStyle = OptionContractStyle.Vanilla Then
                Return Me.OptionType
            End If
            If Me.OptionType = fxbOptionType.Call_ Then
                If Me.CallProduct = Me.GetCurrencyField(1, False) Then
                    Return fxbOptionType.Call_
                Else
                    Return fxbOptionType.Put
                End If
            End If
            If Me.PutProduct = Me.GetCurrencyField(1, False) Then
                Return fxbOptionType.Put
            Else
                Return fxbOptionType.Call_
            End If
        End Get
    End Property
    Private Property OptionType As IxroLor.fxbOptionType Implements IxroLor.IOptionQuote.OptionType
        Get
            Return _optionType
        End Get
        Set(ByVal value As IxroLor.fxbOptionType)
            ' The cached delta's sign follows the type: switching to Put turns 0.25 into -0.25,
            ' and switching to Call turns -0.25 into 0.25.
            If (Me._cachedDomesticRate.HasValue = True) Then
                If value = fxbOptionType.Put AndAlso Me._cachedDomesticRate > 0 Then
                    Me._cachedDomesticRate = -1 * Me._cachedDomesticRate
                End If
                If value = fxbOptionType.Call_ AndAlso Me._cachedDomesticRate < 0 Then
                    Me._cachedDomesticRate = New Double?(Math.Abs(Me._cachedDomesticRate.GetValueOrDefault()))
                End If
            End If
            Me._optionType = value
        End Set
    End Property

    ''' <summary>
    ''' True in strike mode, and also when neither cache is set, so a fresh quote reads a strike of
    ''' 0.
    ''' </summary>
    Private ReadOnly Property IsUsingStrike As Boolean
        Get
            Return If(Not Me._cachedDomesticRate.HasValue, True, Me._cachedForeignRate.HasValue)
        End Get
    End Property
    ''' <summary>
    ''' The getter throws in delta mode. Setting a strike clears the cached delta, which switches
    ''' the quote to strike mode.
    ''' </summary>
    Private Property StrikePrice As Double Implements IxroLor.IOptionQuote.StrikePrice
        Get
            If (Me.IsUsingStrike = False) Then
                Throw New Exception("")
            End If
            Return Me._cachedForeignRate.GetValueOrDefault()
        End Get
        Set(ByVal value As Double)
            Me._cachedForeignRate = New Double?(value)
            Me._cachedDomesticRate = New Double?()
        End Set
    End Property
    ''' <summary>
    ''' The delta is stored before GreekData is read. Assigning StrikePrice afterwards clears that
    ''' delta and leaves the quote in strike mode.
    ''' </summary>
    Private Sub SetStrikeFromDelta(ByVal deltaValue As Double) Implements IOptionQuote.SetStrikeFromDelta
        Me.Delta = deltaValue
        StrikePrice = GreekData(GreekValueTypes.StrikeFromDelta)
    End Sub

    ''' <summary>
    ''' Reading the delta throws in strike mode. Setting it clears the strike, and its sign picks
    ''' the type, with 0 counting as Call.
    ''' </summary>
    Private Property Delta As Double Implements IxroLor.IOptionQuote.Delta
        Get
            Dim value As Double
            If (Me.IsUsingStrike = False) Then
                value = Me.ApplyDeltaSign(Me._cachedDomesticRate.GetValueOrDefault())
                Return value
            End If
            Throw New Exception("")
        End Get
        Set(ByVal value As Double)
            Me._cachedForeignRate = New Double?()
            Me._cachedDomesticRate = New Double?(value)
            If (value >= 0) Then
                Me.OptionType = fxbOptionType.Call_
            Else
                OptionType = fxbOptionType.Put
            End If
        End Set
    End Property
    ''' <summary>
    ''' Forces the sign to match the type whatever the stored sign: 0.3 on a Put reads as -0.3.
    ''' </summary>
    Private Function ApplyDeltaSign(ByVal value As Double) As Double
        If (Me.OptionType = fxbOptionType.Put) Then
            Return -1 * Math.Abs(value)
        End If
        Return Math.Abs(value)
    End Function

    ''' <summary>
    ''' An explicit date wins, then the prices source's clock, then UTC now. The ByRef argument is
    ''' only read.
    ''' </summary>
    Friend Shared Function ResolveDate(ByVal dateValue As System.Nullable(Of Date), ByRef companyPrices As CCompanyPrices) As Date
        If (dateValue.HasValue = True) Then
            Return dateValue.GetValueOrDefault()
        End If
        If (Not companyPrices Is Nothing) Then
            Return companyPrices.GetNow()
        Else
            Return Date.UtcNow
        End If
    End Function
    Private ReadOnly Property DateOfOption As Date Implements IOptionQuote.DateOfOption
        Get
            Return Me.GetDateOfOption(True)
        End Get
    End Property
    ''' <summary>
    ''' Live account data first, then OverrideDateOfOption, then the stored _expirationDate or the
    ''' current time from _companyPrices2.
    ''' </summary>
    Private Function GetDateOfOption(ByVal useAccountData As Boolean) As Date
        If useAccountData Then
            Dim accountData As COptionQuote.accountOptionDataCache = GetAccountOptionData(PriceValueTypes.Live)
            If (Not accountData Is Nothing) Then
                Return accountData.DateOfOption
            End If
        End If
        If (Me.OverrideDateOfOption.HasValue = True) Then
            Return Me.OverrideDateOfOption.GetValueOrDefault()
        End If
        Return ResolveDate(Me._expirationDate, _companyPrices2)
    End Function
    ''' <summary>
    ''' True only when neither an override nor _expirationDate is set, so the date of option falls
    ''' through to the current time.
    ''' </summary>
    Private ReadOnly Property OptionIsCurrent As Boolean
        Get
            Dim overrideDate As Date? = Me.OverrideDateOfOption
            If (overrideDate.HasValue = True) Then
                Return False
            End If
            If (Not Me._expirationDate.HasValue = True) Then
                Return True
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' The calendar's delivery date for the symbol's currency pair, with the time dropped. Without
    ''' a calendar the fixed tick constant is returned.
    ''' </summary>
    Private ReadOnly Property DeliveryDate As Date Implements IxroLor.IOptionQuote.DeliveryDate
        Get
            Dim calendar As System.DateTime
            If (Not Me._companyPrices Is Nothing) AndAlso (Not Me._companyPrices.Calendar Is Nothing) Then

                With Me.SymbolObject
                    calendar = Me._companyPrices.Calendar.DeliveryDate(.CCY1, .CCY2, Me.ExpirationDate).Date
                End With

                Return calendar
            End If
            Return New Date(630822816000000000L)
        End Get
    End Property
    ''' <summary>
    ''' Built like DeliveryDate, but it takes the spot date from the date of option, not from the
    ''' expiration.
    ''' </summary>
    Private ReadOnly Property SettlementDate As Date Implements IxroLor.IOptionQuote.SettlementDate
        Get
            Dim calendar As System.DateTime
            If (Not Me._companyPrices Is Nothing) AndAlso (Not Me._companyPrices.Calendar Is Nothing) Then

                With Me.SymbolObject
                    calendar = Me._companyPrices.Calendar.SpotDate(.CCY1, .CCY2, Me.GetDateOfOption(True)).Date
                End With

                Return calendar
            End If
            Return New Date(630822816000000000L)
        End Get
    End Property
    ''' <summary>
    ''' A cut time set directly is returned as is. Otherwise text-mode settings give the time of
    ''' their expiration, and non-text settings map the stored date through the CPricesSettings
    ''' indexer. These results are not cached, and with no settings the result is zero.
    ''' </summary>
    Private Property CutTime As TimeSpan Implements IxroLor.IOptionQuote.CutTime
        Get
            If (Me._cachedTimeSpan.HasValue = False) Then
                Dim settings As IPricesSettings = Me.lookupModel0Cache
                If Not Me._cutTimeSettings.TextValue Is Nothing AndAlso Not settings Is Nothing Then
                    Return settings.ExpirationDate.TimeOfDay
                End If
                If Not settings Is Nothing Then

                    Dim pricesSettings As CPricesSettings = CType(settings, CPricesSettings)

                    Dim nullable As System.Nullable(Of Date) = Me._cutTimeSettings.DateValue

                    Return pricesSettings(nullable.GetValueOrDefault(Date.MinValue))

                End If
            End If
            Return Me._cachedTimeSpan.GetValueOrDefault(Date.MinValue.TimeOfDay)
        End Get
        Set(ByVal value As TimeSpan)
            Me._cachedTimeSpan = New System.Nullable(Of TimeSpan)(value)
        End Set
    End Property
    ''' <summary>
    ''' In text mode the settings' expiration is used, or Date.MinValue without settings. Otherwise
    ''' the stored day is combined with CutTime: a stored 14:00 with a cut of 10:00 gives that day
    ''' at 10:00.
    ''' </summary>
    Private Property ExpirationDate As Date Implements IxroLor.IOptionQuote.ExpirationDate
        Get
            If (Not Me._cutTimeSettings.TextValue Is Nothing) Then
                Dim settings As IPricesSettings = Me.lookupModel0Cache
                If (settings Is Nothing) Then
                    Return Date.MinValue
                End If
                Return settings.ExpirationDate
            End If
            Dim optionDate As Date = Me._cutTimeSettings.DateValue.GetValueOrDefault(Date.MinValue)
            Return optionDate.Date + Me.CutTime
        End Get
        Set(ByVal value As Date)
            ' Clearing the cached cut time makes the next CutTime read recompute it from settings
            ' for the new date.
            Me._cutTimeSettings.SetDate(value)
            Me._cachedTimeSpan = New System.Nullable(Of TimeSpan)()
        End Set
    End Property
    ''' <summary>
    ''' Unlike DeliveryDate, this does not check for a missing calendar. It passes empty currency
    ''' codes, while DaysToExpireWhole passes the symbol's pair.
    ''' </summary>
    Private ReadOnly Property DaysToExpire As Double Implements IxroLor.IOptionQuote.DaysToExpire
        Get
            Return Me._companyPrices.Calendar.CalendarDaysFractional(Me.GetDateOfOption(True), Me.ExpirationDate, "", "")
        End Get
    End Property
    Private ReadOnly Property DaysToExpireWhole As Long Implements IxroLor.IOptionQuote.DaysToExpireWhole
        Get
            With Me.SymbolObject
                Return Me._companyPrices.Calendar.CalendarDaysCount(Me.GetDateOfOption(True), Me.ExpirationDate, .CCY1, .CCY2)
            End With
        End Get
    End Property
    ''' <summary>
    ''' Zero passes through unchanged, and a bound of zero or less is ignored. With 0.1 and 5: 0.05
    ''' becomes 0.1 and 7 becomes 5. With a maximum of 0, 7 stays 7.
    ''' </summary>
    Private Shared Function ClampToRange(ByVal minimum As Double, ByVal maximum As Double, ByVal value As Double) As Double
        If (value = 0) Then
            Return 0
        End If
        Dim num As Double = value
        If (minimum > 0 And num < minimum) Then
            num = minimum
        End If
        If (maximum > 0 And num > maximum) Then
            num = maximum
        End If
        Return num
    End Function

End Class
