' Exposes option quote data through IOptionQuote: pricing status, symbol details, in-the-money
' tests, expiry tenor, and the call and put products of the contract. Status and InTheMoney both
' read the per-price-type account data from GetAccountOptionData. Settings in _companyPrices2
' supply the defaults for contract style and the out-of-range limits. CallProduct and PutProduct
' share the two explicit product fields, so setting one clears the other and the unset leg is
' derived from the set one. Dispose drops the shared references and the user dictionary.
Imports IxroLor
Imports System.Collections.Specialized

Partial Public Class COptionQuote
    Implements IxroLor.IOptionQuote, IDisposable

    ''' <summary>
    ''' Checks run in a fixed order and the first match sets the result: depth exception, missing or
    ''' filtered data, unusable volatility, then volatility, delta and days-to-expiry range tests,
    ''' and finally the status stored in the option data.
    ''' </summary>
    Private Function Status(ByVal priceType As PriceValueTypes) As PriceDataStatus Implements IxroLor.IOptionQuote.Status
        Dim optionData As accountOptionDataCache = Nothing
        Dim allowOutOfRange As Integer = 0
        Dim r As PriceDataStatus = PriceDataStatus.Invalid
        Dim levels As priceDataLevels
        Try
            levels = Nothing
            ' When no depth levels exist for this price type, a rounded price is computed first.
            ' levels is not read again afterwards, so the exception test below applies only to
            ' levels that were already present.
            If Not getSortedPriceDepth.PriceLevelsByType.TryGetValue(priceType, levels) Then
                GetRoundedPrice(priceType, False, True)
            End If
            optionData = GetAccountOptionData(priceType)
            ' A value of 0 makes out-of-range volatility report OutOfRange. Any other value lets
            ' it fall through to the delta and expiry checks.
            allowOutOfRange = _companyPrices2.GetConfigurationInt2("", "", 0)

            If levels IsNot Nothing AndAlso levels.Exception IsNot Nothing Then
                r = PriceDataStatus.Invalid
            ElseIf optionData Is Nothing OrElse optionData.FilteredOut Then
                r = PriceDataStatus.Invalid
            ElseIf optionData.volatility.Status = genericStatus.None OrElse optionData.volatility.Status = genericStatus.InvalidInterpolationData Then
                r = PriceDataStatus.Invalid
            ElseIf optionData.volatility.Status = genericStatus.OutOfRange And allowOutOfRange = 0 Then
                r = PriceDataStatus.OutOfRange
            ElseIf optionData IsNot Nothing AndAlso (Math.Abs(optionData.Delta.Raw) > optionData._companyPriceData.GetMaximumSetting("") OrElse Not (Math.Abs(optionData.Delta.Raw) >= optionData._companyPriceData.GetMinimumSetting(""))) Then
                r = PriceDataStatus.OutOfRange
            ElseIf optionData IsNot Nothing AndAlso (Not (Me.DaysToExpireWhole <= optionData._companyPriceData.GetMaximumSetting("")) OrElse Not (Me.DaysToExpireWhole >= optionData._companyPriceData.GetMinimumSetting(""))) Then
                r = PriceDataStatus.OutOfRange
            Else
                r = optionData.status
            End If
        Catch ex As Exception
            ' Any exception raised while gathering the data turns the status into Invalid rather
            ' than propagating to the caller.
            r = PriceDataStatus.Invalid
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Returns the symbol object from _companyPrices, while Symbol and SymbolLongName read their
    ''' strings from _companyPrices.Prices.
    ''' </summary>
    Private ReadOnly Property SymbolObject As ISymbol Implements IxroLor.IOptionQuote.SymbolObject
        Get
            Return _companyPrices.Symbol
        End Get
    End Property

    Private ReadOnly Property Symbol As String Implements IxroLor.IOptionQuote.Symbol
        Get
            Return _companyPrices.Prices.Symbol
        End Get
    End Property

    Private ReadOnly Property SymbolLongName As String Implements IxroLor.IOptionQuote.SymbolLongName
        Get
            Return _companyPrices.Prices.SymbolLongName
        End Get
    End Property

    Private ReadOnly Property UserData As IDictionary Implements IxroLor.IOptionQuote.UserData
        Get
            ' The dictionary is created lazily on first access. Dispose sets it back to Nothing,
            ' so a later read starts with a fresh empty one.
            If _extraProperties Is Nothing Then
                _extraProperties = New HybridDictionary()
            End If
            Return _extraProperties
        End Get
    End Property

    Private Overloads Function InTheMoney(ByVal priceType As PriceValueTypes) As Boolean Implements IxroLor.IOptionQuote.InTheMoney
        Dim r As Boolean
        Dim nativePrice As Double
        ' A cached foreign rate, when present, is compared in place of the strike.
        If _cachedForeignRate.HasValue Then
            nativePrice = _cachedForeignRate.GetValueOrDefault
        Else

            Dim p As accountOptionDataCache = GetAccountOptionData(priceType)
            ' Without account option data for this price type, the strike comes from GreekData
            ' instead.
            If p Is Nothing Then
                nativePrice = GreekData(GreekValueTypes.Strike, priceType)
            Else
                nativePrice = p.Strike
            End If
        End If


        ' Every type other than Put_Vanilla is treated as a call. A call is in the money only
        ' with the strike below the threshold and a put only above it. With strike 1.10 and
        ' threshold 1.10, neither is in the money.
        If Me.internalOptionType <> fxbOptionType.Put_Vanilla Then
            ' Strictly below the threshold counts for a call. Equality counts as out of the money
            ' for both sides.
            If nativePrice >= GetPriceThreshold(priceType) Then
                r = False
            Else
                r = True
            End If
        Else
            If nativePrice > GetPriceThreshold(priceType) Then
                r = True
            Else
                r = False
            End If
        End If


        Return r
    End Function

    ''' <summary>
    ''' underlying symbol spot
    ''' </summary>

    Private Function GetPriceThreshold(ByVal r As PriceValueTypes) As Double
        ' Only PriceValueTypes.bid selects the bid side. Every other price type is treated as the
        ' ask side.
        Dim retValue As Double
        Dim IsAskSpot As Boolean

        If r = PriceValueTypes.bid Then
            IsAskSpot = False
        Else
            IsAskSpot = True
        End If

        ' Puts and calls use opposite underlying values. A put on the ask side uses
        ' GetUnderlyingValue, while a call on the ask side uses GetUnderlyingAlternate, and the
        ' bid side swaps them.
        If Me.internalOptionType = fxbOptionType.Put_Vanilla Then
            If IsAskSpot Then
                retValue = GetUnderlyingValue(r)
            Else
                retValue = GetUnderlyingAlternate(r)
            End If
        Else
            If IsAskSpot Then
                retValue = GetUnderlyingAlternate(r)
            Else
                retValue = GetUnderlyingValue(r)
            End If

        End If

        Return retValue

    End Function

    Private Property ExpirationTenor As String Implements IxroLor.IOptionQuote.ExpirationTenor
        Get
            Dim r As String
            Dim settings As IPricesSettings
            ' An explicitly set tenor text takes precedence. Otherwise the tenor comes from the
            ' cached model settings, or an empty string when none exist.
            If _cutTimeSettings.TextValue IsNot Nothing Then
                r = _cutTimeSettings.TextValue
            Else
                settings = lookupModel0Cache
                If settings IsNot Nothing Then
                    r = settings.Tenor
                Else
                    r = ""
                End If
            End If
            Return r
        End Get
        Set(value As String)
            _cutTimeSettings.SetText(value)
            ' Clearing the cached time span keeps no value derived from the previous tenor.
            _cachedTimeSpan = Nothing
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets option contract call-leg product 
    ''' </summary>
    ''' <value>if sets, value must be the underlying symbol product or currency</value>

    Public Property CallProduct() As String
        Get
            ' Resolution order: the explicit call name; then the currency resolved from an
            ' explicit put name; then style-based defaults.
            Dim r As String = _callProductName
            If Not String.IsNullOrEmpty(_callProductName) Then
                Return r
            End If

            If Not _putProductName Is Nothing Then
                Return ResolveCurrency(_putProductName)

            End If

            ' Common style picks currency field 1 for a put and field 2 otherwise.
            If Me.ContractStyle = OptionContractStyle.Common Then
                If Me.OptionType = fxbOptionType.Put_Vanilla Then
                    Return Me.GetCurrencyField(1, False)
                End If
                Return Me.GetCurrencyField(2, True)

            End If

            ' For styles other than Common and Currencies, the stored name is returned as is,
            ' which may be Nothing or empty.
            If Me.ContractStyle <> OptionContractStyle.Currencies Then
                Return r
            End If

            If Me.OptionType = fxbOptionType.Put_Vanilla Then
                Return Me.FormatSymbolCode(True)

            End If

            Return Me.FormatSymbolCode(False)

        End Get
        Set(value As String)


            ' Common-style contracts derive their products, so assigning one is rejected.
            If ContractStyle = OptionContractStyle.Common Then

                Throw New Exception("option contract properties, call product cannot be set")

            End If

            Dim s = Me.SymbolObject

            If value Is Nothing Then
                Me._callProductName = Nothing

                Return
            End If

            ' The value must equal CCY1, CCY2 or BaseCurrency of the symbol. All three comparisons
            ' are evaluated because Or does not short-circuit.
            If Not (s.CCY1 = value Or s.CCY2 = value Or s.BaseCurrency = value) Then

                Throw New Exception("option price settings CallProduct<<>> has to be equal to either symbol.CC1 or symbol.CCY2  ")
            End If

            ' Only one leg is stored explicitly. Clearing the put name makes PutProduct derive
            ' itself from this call product.
            Me._putProductName = Nothing
            Me._callProductName = value

        End Set
    End Property

    Private _putProductName As String

    ''' <summary>
    '''  Gets or sets option contract put-leg product 
    ''' </summary>
    ''' <value>if sets, value must be the underlying symbol product or currency</value>
    Public Property PutProduct() As String
        Get
            Dim r As String = _putProductName
            If Not String.IsNullOrEmpty(_putProductName) Then
                Return r
            End If

            ' Mirrors CallProduct: an explicit call name gives the put leg through
            ' ResolveCurrency.
            If Not _callProductName Is Nothing Then

                Return ResolveCurrency(_callProductName)

            End If

            ' In Common style a call takes currency field 1 and any other type takes field 2, the
            ' reverse of CallProduct.
            If Me.ContractStyle = OptionContractStyle.Common Then
                If Me.OptionType = fxbOptionType.Call_Vanilla Then
                    Return GetCurrencyField(1, False)
                End If
                Return GetCurrencyField(2, True)

            End If

            If Me.ContractStyle <> OptionContractStyle.Currencies Then
                Return r
            End If

            If Me.OptionType <> fxbOptionType.Call_Vanilla Then

                Return FormatSymbolCode(False)

            Else
                Return Me.FormatSymbolCode(True)

            End If

        End Get
        Set(value As String)
            If Me.ContractStyle = OptionContractStyle.Common Then
                Throw New Exception("option contract properties, call product cannot be set")
            End If

            Dim s = Me.SymbolObject

            If value Is Nothing Then
                _putProductName = Nothing
                Return


            End If

            ' On a match the call name is cleared, so CallProduct is then derived from this put
            ' product.
            If s.CCY1 = value Or s.CCY2 = value Or s.BaseCurrency = value Then
                _callProductName = Nothing
                _putProductName = value
                Return
            End If

            ' Reached only when the value matches none of the symbol's currencies.
            Throw New Exception("option contract properties, put product cannot be set")
        End Set
    End Property



    ''' <summary>
    ''' Gets or set option contract style 
    ''' </summary>
    ''' <value>Common or currency specific</value>
    Public Property ContractStyle() As OptionContractStyle
        Get
            ' An explicitly set style wins. Otherwise the company default applies, or Common when
            ' no company settings exist.
            Dim r As OptionContractStyle = OptionContractStyle.Common
            If Not Me._companyPrices2 Is Nothing Then
                r = Me._companyPrices2.DefaultContractStyle
            End If

            Return Me._contractStyle.GetValueOrDefault(r)
        End Get
        Set(value As OptionContractStyle)
            Me._contractStyle = value
        End Set
    End Property

    Public ReadOnly Property AllowOneOfOutRangeMaxDTE As Integer Implements IOptionQuote.AllowOneOfOutRangeMaxDTE
        Get
            ' Falls back to 0 when no company settings are attached.
            Dim dte As Integer = 0
            If Not Me._companyPrices2 Is Nothing Then
                dte = Me._companyPrices2.AllowOneOfOfRangeMaxDTE

            End If
            Return dte

        End Get
    End Property


    ''' <summary>
    ''' dispose option instance
    ''' </summary>

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' References are released only on the first call. Later calls just set the flag again.
        If Not Me._disposed Then
            Me._companyPrices = Nothing
            Me._companyPrices2 = Nothing
            Me._extraProperties = Nothing
            Me._priceDepthCache = Nothing
        End If
        Me._disposed = True
    End Sub

End Class
