Imports IxroLor

''' <summary>
''' The spot prices of one symbol, held in a price snapshot. The raw price is the value the
''' snapshot stores; the trader price adds the company's spot increments to it (bid lowered, ask
''' raised). Mid is the stored mid, or the middle of bid and ask when none is stored.
''' </summary>
Public Class CPrices
    Implements IPrices, IDisposable

    Private _owner As CCompanyPrices
    Private _data As OptionQuoteCache.PriceSnapshot
    Private _disposed As Boolean = False

    ''' <summary>
    ''' The three levels of one spot price: SiteRaw is the trader price, Raw the stored price and
    ''' Core the site's core price.
    ''' </summary>
    Public Class spotPriceCacheBase
        Public ReadOnly SiteRaw As Double
        Public ReadOnly Raw As Double
        Public ReadOnly Core As Double

        Public Sub New(ByVal price As Double, ByVal raw As Double, ByVal core As Double)
            SiteRaw = price
            Me.Raw = raw
            Me.Core = core
        End Sub
    End Class

    ''' <summary>One side of the underlying as an option reads it.</summary>
    Public Class SpotPriceEntry
        Public ReadOnly Price As Double
        Public ReadOnly RawValue As Double
        Public ReadOnly CoreValue As Double

        Public Sub New(ByVal price As Double, ByVal rawValue As Double, ByVal coreValue As Double)
            Me.Price = price
            Me.RawValue = rawValue
            Me.CoreValue = coreValue
        End Sub

        Friend Sub New(ByVal levels As spotPriceCacheBase)
            Me.New(levels.SiteRaw, levels.Raw, levels.Core)
        End Sub
    End Class

    Public Sub New(ByVal owner As CCompanyPrices)
        Me.New(owner, Nothing)
    End Sub

    ''' <summary>
    ''' The snapshot is shared, not copied, so prices that share it (an account's clone and its
    ''' parent) see the same updates. Nothing starts an empty snapshot.
    ''' </summary>
    Friend Sub New(ByVal owner As CCompanyPrices, ByVal data As OptionQuoteCache.PriceSnapshot)
        _owner = owner
        _data = If(data, New OptionQuoteCache.PriceSnapshot())
    End Sub

    Friend ReadOnly Property PriceData As OptionQuoteCache.PriceSnapshot
        Get
            Return _data
        End Get
    End Property

    ''' <summary>Drops the spot levels built from the snapshot, so the next read builds them anew.</summary>
    Friend Sub ClearCache()
        _data.onPXRateUpdate()
    End Sub

    ''' <summary>A copy of the prices as they are now, for the price history.</summary>
    Friend Function GetWrappedPrices() As IPrices
        Return New CPrices(_owner, _data.GetCachedCopy())
    End Function

    ''' <summary>The stored price; for Mid the middle of bid and ask when no mid is stored.</summary>
    Friend Function GetRawPriceValue(ByVal priceType As PriceValueTypes) As Double
        Dim value As Double = _data(priceType)
        If value = 0 AndAlso priceType = PriceValueTypes.Mid Then
            value = (_data(PriceValueTypes.Bid) + _data(PriceValueTypes.Ask)) / 2
        End If
        Return value
    End Function

    ''' <summary>
    ''' The site's core price. The snapshot holds one price per side, so it is the stored price;
    ''' the modifiers (RefBid, DeviationPerc) travel with the snapshot but change no price.
    ''' </summary>
    Friend Function GetCorePriceValue(ByVal priceType As PriceValueTypes) As Double
        Return GetRawPriceValue(priceType)
    End Function

    ''' <summary>The core price before the company's spot increments.</summary>
    Friend Function GetUnadjustedPrice(ByVal priceType As PriceValueTypes) As Double
        Return GetCorePriceValue(priceType)
    End Function

    ''' <summary>
    ''' The trader price: the bid lowered by the spot bid increment and the ask raised by the spot
    ''' ask increment; Mid is the middle of those two.
    ''' </summary>
    Friend Function GetPriceValue(ByVal priceType As PriceValueTypes) As Double
        Select Case priceType
            Case PriceValueTypes.Bid
                Return GetUnadjustedPrice(priceType) - BidIncrement()
            Case PriceValueTypes.Ask
                Return GetUnadjustedPrice(priceType) + AskIncrement()
            Case PriceValueTypes.Mid
                If _data(PriceValueTypes.Mid) = 0 Then
                    Return (GetPriceValue(PriceValueTypes.Bid) + GetPriceValue(PriceValueTypes.Ask)) / 2
                End If
        End Select
        Return GetUnadjustedPrice(priceType)
    End Function

    ''' <summary>
    ''' A price as the broker link reads it: with the spot increments when increments is True, the
    ''' stored price when raw is True, rounded to the snapshot's precision when rounded is True and
    ''' a precision is set.
    ''' </summary>
    Public Function gpd(ByVal priceType As PriceValueTypes, ByVal increments As Boolean, ByVal rounded As Boolean, ByVal raw As Boolean) As Double
        Dim value As Double
        If raw Then
            value = GetRawPriceValue(priceType)
        ElseIf increments Then
            value = GetPriceValue(priceType)
        Else
            value = GetUnadjustedPrice(priceType)
        End If
        If rounded AndAlso _data.Precision > 0 Then value = RoundToDecimals(value, Math.Min(_data.Precision, 15))
        Return value
    End Function

    Private Function BidIncrement() As Double
        If _owner Is Nothing Then Return 0
        Return _owner.SpotBidIncrement
    End Function

    Private Function AskIncrement() As Double
        If _owner Is Nothing Then Return 0
        Return _owner.SpotAskIncrement
    End Function

#Region "IPrices"
    ''' <summary>The symbol code, kept as the snapshot's identifier.</summary>
    Private Property Symbol As String Implements IPrices.Symbol
        Get
            Return _data.Identifier
        End Get
        Set(ByVal value As String)
            _data.Identifier = value
        End Set
    End Property

    ''' <summary>The long name of the owner's symbol, or the code when the symbol is not known.</summary>
    Private ReadOnly Property SymbolLongName As String Implements IPrices.SymbolLongName
        Get
            Dim sym As ISymbol = Nothing
            If _owner IsNot Nothing Then sym = DirectCast(_owner, ICompanyPrices).Symbol
            If sym IsNot Nothing Then Return sym.SymbolLongName
            Return _data.Identifier
        End Get
    End Property

    Private Property XMLFormat As FxBXMLFormat Implements IPrices.XMLFormat
        Get
            Return _data._xmlFormat
        End Get
        Set(ByVal value As FxBXMLFormat)
            _data._xmlFormat = value
        End Set
    End Property

    Private Function IPrices_PriceData(ByVal priceType As PriceValueTypes) As Double Implements IPrices.PriceData
        Return GetPriceValue(priceType)
    End Function

    Private Sub ImportXmlMerge(ByVal Xml As String) Implements IPrices.ImportXmlMerge
        _data.LoadFromXmlText(Xml, False)
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _disposed Then
            _owner = Nothing
        End If
        _disposed = True
    End Sub

End Class
