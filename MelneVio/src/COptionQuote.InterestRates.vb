' Adds currency-lookup helpers and several immutable value holders to the option quote. The three
' private helpers read the quote's SymbolObject and pick codes either from its two currency fields
' or from its long name and base currency, depending on a Contains test on the long name. The
' nested holders keep interest-rate pairs, volatility readings and raw/trader value pairs.
' volCache and volStatusCache are built only through their CreateCache factories, which hand back
' lazily created shared instances kept in modSharedFunctions for failed zero and failed Tolerance
' readings. InterestRateCache maps price value types to day lists and derives combined domestic
' and foreign rates from its bid and offer entries once.
Imports IxroLor

Partial Public Class COptionQuote
    Implements IDisposable, IxroLor.IOptionQuote

    ''' <summary>
    ''' Returns the opposite side of the pair from the one passed. On the currency-field branch,
    ''' passing CCY1 gives CCY2 and any other value gives CCY1. On the other branch, passing the
    ''' long name gives the base currency and anything else gives the long name, so an unknown input
    ''' still yields a code.
    ''' </summary>
    Private Function ResolveCurrency(ByVal currency As String) As String
        Dim result As String = Nothing
        Dim sym As ISymbol = SymbolObject
        If sym.SymbolLongName.Contains("") Then
            If currency = sym.CCY1 Then
                result = sym.CCY2
            Else
                result = sym.CCY1
            End If
        Else
            If currency = sym.SymbolLongName Then
                result = sym.BaseCurrency
            Else
                result = sym.SymbolLongName
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Picks one currency by position: index 1 gives CCY1 and any other index gives CCY2. On the
    ''' other branch index is ignored and useBase chooses between the base currency and the long
    ''' name.
    ''' </summary>
    Private Function GetCurrencyField(ByVal index As Integer, ByVal useBase As Boolean) As String
        Dim result As String = Nothing
        Dim sym As ISymbol = SymbolObject
        If sym.SymbolLongName.Contains("") Then
            If index = 1 Then
                result = sym.CCY1
            Else
                result = sym.CCY2
            End If
        Else
            If useBase Then
                result = sym.BaseCurrency
            Else
                result = sym.SymbolLongName
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds a first and a second part of the symbol code and returns the one chosen by primary.
    ''' The parts start as the long name and the base currency and are replaced from CCY1 and CCY2
    ''' when the Contains test passes.
    ''' </summary>
    Private Function FormatSymbolCode(ByVal primary As Boolean) As String
        Dim result As String = Nothing
        Dim first As String
        Dim second As String
        Dim currency1 As String
        Dim currency2 As String
        Dim sym As ISymbol = SymbolObject
        Dim longName As String = sym.SymbolLongName
        first = longName
        second = sym.BaseCurrency
        If longName.Contains("") Then
            currency1 = sym.CCY1
            currency2 = sym.CCY2
            ' When either currency matches the compared literal, second is set to that literal and
            ' first takes whichever currency does not match it.
            If currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 <> "" Then
                    first = currency1
                Else
                    first = currency2
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 = "" Then
                    first = currency2
                Else
                    first = currency1
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 <> "" Then
                    first = currency1
                Else
                    first = currency2
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 = "" Then
                    first = currency2
                Else
                    first = currency1
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 <> "" Then
                    first = currency1
                Else
                    first = currency2
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                second = ""
                If currency1 <> "" Then
                    first = currency1
                Else
                    first = currency2
                End If
            ElseIf currency1 = "" Or currency2 = "" Then
                first = ""
                If currency1 = "" Then
                    second = currency2
                Else
                    second = currency1
                End If
            Else
                ' Neither currency matched, so the pair is taken in order, CCY1 first and CCY2
                ' second.
                first = currency1
                second = currency2
            End If
        End If
        If primary Then
            result = first
        Else
            result = second
        End If
        Return result
    End Function

#Region "IRValues for Month Maturity"
    ''' <summary>
    ''' Immutable domestic and foreign rate pair for one maturity; both fields are set once in the
    ''' constructor.
    ''' </summary>
    Class IRValues
        Public ReadOnly Domestic As Double
        Public ReadOnly Foreign As Double

        Public Sub New(ByVal dom As Double, ByVal frg As Double)
            Domestic = dom
            Foreign = frg
        End Sub
    End Class

    ''' <summary>
    ''' Groups up to three rate pairs; Domestic and Foreign read from PrimaryValues, so the
    ''' secondary and tertiary pairs are reachable only through the Friend fields.
    ''' </summary>
    Class InterestRates
        Public ReadOnly Property Domestic As Double
            Get
                Return PrimaryValues.Domestic
            End Get
        End Property

        Public ReadOnly Property Foreign As Double
            Get
                Return PrimaryValues.Foreign
            End Get
        End Property

        Friend ReadOnly PrimaryValues As IRValues
        Friend ReadOnly SecondaryValues As IRValues
        Friend ReadOnly TertiaryValues As IRValues

        ''' <summary>
        ''' The single-pair form leaves SecondaryValues and TertiaryValues as Nothing, so code
        ''' reading them must check for Nothing.
        ''' </summary>
        Public Sub New(ByRef ir As IRValues)
            PrimaryValues = ir
        End Sub

        ''' <summary>
        ''' Bid goes to primary, mid to secondary and offer to tertiary, so Domestic and Foreign
        ''' report the bid pair.
        ''' </summary>
        Public Sub New(ByRef bidIR As IRValues, ByRef midIR As IRValues, ByRef offerIR As IRValues)
            PrimaryValues = bidIR
            SecondaryValues = midIR
            TertiaryValues = offerIR
        End Sub
    End Class
#End Region


    ''' <summary>
    ''' Wraps a current volatility reading with optional lower and upper readings. The constructor
    ''' is private, so instances come only from CreateCache, and the public properties read from
    ''' Current.
    ''' </summary>
    Class volCache

        Private Sub New(ByRef mid As volStatusCache, ByRef low As volStatusCache, ByRef high As volStatusCache)
            Current = mid
            Lower = low
            Upper = high
        End Sub

        Public readonly Property Status As genericStatus
            Get
                Return Current.Status
            End Get
        End Property

        ''' <summary>
        ''' Passes Nothing for both bounds, which lets the shared-instance checks in the
        ''' three-argument overload apply.
        ''' </summary>
        Public Shared Function CreateCache(ByRef volValue As volStatusCache) As volCache
            Return CreateCache(volValue, Nothing, Nothing)
        End Function

        Public Shared Function CreateCache(ByRef volValue As volStatusCache, ByRef lower As volStatusCache, ByRef upper As volStatusCache) As volCache
            ' A failed reading with zero raw and trader values and no bounds returns one shared
            ' instance created on first use. Strike and Underlying of volValue are not compared,
            ' so the shared instance reports 0 for both. Because instances may be shared, they
            ' must stay unchanged after creation.
            If volValue.Raw = 0 And volValue.Trader = 0 And volValue.Status = genericStatus.Failed And lower Is Nothing And upper Is Nothing Then
                If modSharedFunctions.VolCache Is Nothing Then modSharedFunctions.VolCache = New volCache(volStatusCache.CreateCache(0#, 0#, genericStatus.Failed, 0#, 0#), Nothing, Nothing)
                Return modSharedFunctions.VolCache
            End If

            ' The same sharing applies to a failed reading whose raw and trader values both equal
            ' Tolerance. For example, Raw = Trader = Tolerance with status Failed and no bounds
            ' returns DefaultVolCache.
            If volValue.Raw = modSharedFunctions.Tolerance And volValue.Trader = modSharedFunctions.Tolerance And volValue.Status = genericStatus.Failed And lower Is Nothing And upper Is Nothing Then
                If modSharedFunctions.DefaultVolCache Is Nothing Then modSharedFunctions.DefaultVolCache = New volCache(volStatusCache.CreateCache(modSharedFunctions.Tolerance, modSharedFunctions.Tolerance, genericStatus.Failed, 0#, 0#), Nothing, Nothing)
                Return modSharedFunctions.DefaultVolCache
            End If

            ' Any other combination, including one with either bound set, gets its own instance
            ' holding the references given.
            Return New volCache(volValue, lower, upper)
        End Function

        Public readonly Property Raw As Double
            Get
                Return Current.Raw
            End Get
        End Property

        Public readonly Property Trader As Double
            Get
                Return Current.Trader
            End Get
        End Property

        Public readonly Property Strike As Double
            Get
                Return Current.Strike
            End Get
        End Property

        Public readonly Property Underlying As Double
            Get
                Return Current.Underlying
            End Get
        End Property

        Friend readonly Current As volStatusCache
        Friend readonly Lower As volStatusCache
        Friend readonly Upper As volStatusCache
    End Class

    ''' <summary>
    ''' Immutable raw and trader value pair, used as the base of volStatusCache.
    ''' </summary>
    Public Class valueCache
        Public ReadOnly Raw As Double
        Public ReadOnly Trader As Double

        Public Sub New(ByVal rawValue As Double, ByVal traderValue As Double)
            Raw = rawValue
            Trader = traderValue
        End Sub
    End Class

    Public Class volStatusCache
        Inherits valueCache
        Public readonly Status As genericStatus
        Public readonly Strike As Double
        Public readonly Underlying As Double

        ''' <summary>
        ''' Private, so volStatusCache instances come only from CreateCache.
        ''' </summary>
        Private Sub New(ByVal rawV As Double, ByVal traderV As Double, ByVal st As genericStatus, ByVal cStrike As Double, ByVal underline_ As Double)
            MyBase.New(rawV, traderV)
            Status = st
            Strike = cStrike
            Underlying = underline_
        End Sub

        Public Shared Function CreateCache(ByVal Raw As Double, ByVal Trader As Double, ByVal Status As genericStatus, ByVal Strike As Double, ByVal Underlying As Double) As volStatusCache
            ' Failed readings with zero raw and trader values share StatusCache, created on the
            ' first such call. The Strike and Underlying arguments are dropped and read back as 0.
            If Raw = 0 And Trader = 0 And Status = genericStatus.Failed Then
                If modSharedFunctions.StatusCache Is Nothing Then modSharedFunctions.StatusCache = New volStatusCache(0#, 0#, genericStatus.Failed, 0#, 0#)
                Return modSharedFunctions.StatusCache
            End If

            ' Failed readings at Tolerance likewise share DefaultVolStatusCache, again with Strike
            ' and Underlying at 0.
            If Raw = modSharedFunctions.Tolerance And Trader = modSharedFunctions.Tolerance And Status = genericStatus.Failed Then
                If modSharedFunctions.DefaultVolStatusCache Is Nothing Then modSharedFunctions.DefaultVolStatusCache = New volStatusCache(Raw, Trader, Status, 0#, 0#)
                Return modSharedFunctions.DefaultVolStatusCache
            End If

            Return New volStatusCache(Raw, Trader, Status, Strike, Underlying)
        End Function
    End Class

    Partial Friend Class InterestRateCache
        Inherits Dictionary(Of PriceValueTypes, DayCacheList)

        ''' <summary>
        ''' Combined rates are built on first access and then kept, so later changes to the bid or
        ''' offer entries are not reflected in them.
        ''' </summary>
        Private _cachedDomestic As InterestRates = Nothing
        Private _cachedForeign As InterestRates = Nothing

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Holds the UTC time at which the instance was constructed.
        ''' </summary>
        Public CreatedUtc As DateTime = DateTime.UtcNow

        Private ReadOnly Property DomesticRates As InterestRates
            Get
                ' Domestic combines the bid entry then the offer entry; Item throws
                ' KeyNotFoundException if either entry is missing.
                If _cachedDomestic Is Nothing Then _cachedDomestic = CombineRates(Item(PriceValueTypes.foBidIR).Rates, Item(PriceValueTypes.foOffrIR).Rates)
                Return _cachedDomestic
            End Get
        End Property

        Private ReadOnly Property ForeignRates As InterestRates
            Get
                ' Foreign passes the same two entries in reverse order, offer then bid.
                If _cachedForeign Is Nothing Then _cachedForeign = CombineRates(Item(PriceValueTypes.foOffrIR).Rates, Item(PriceValueTypes.foBidIR).Rates)
                Return _cachedForeign
            End Get
        End Property
    End Class
#Region "IDisposable Support"
    ''' <summary>
    ''' Runs the Dispose(Boolean) overload with True, then tells the garbage collector not to run
    ''' this object's finalizer.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
