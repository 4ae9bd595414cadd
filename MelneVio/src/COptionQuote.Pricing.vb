' Combines per-account market depth into single pricing inputs and prices FX options from them in
' the Garman-Kohlhagen form, with domestic and foreign rates. Volatility caches are merged by a
' weighted average and interest rates by a per-leg median. Depth lists are copied and sorted for
' ranking, or exported to XML for auditing. The price, digital, delta and vega routines each
' compute T = days / divisor and d1 the same way, and all rely on the shared NormalCdf and
' NormalPdf approximations. Per-pip vega also needs GetSymbol to resolve the instance's symbol.
Option Strict On
Option Explicit On

Imports System.Xml
Imports IxroLor
Imports MelneVio.modSharedFunctions
Imports MelneVio.Constants

Partial Public Class COptionQuote
    Implements System.IDisposable, IxroLor.IOptionQuote

#Region " Volatility Cache Creation Functions "


    ''' <summary>
    ''' Weighted average over accounts, where each account's Raw feeds the bid and Trader feeds the
    ''' ask, weighted by the Double in its pair. Example: Raw 10 with weight 1 and Raw 12 with
    ''' weight 3 gives a bid of (10 + 36) / 4 = 11.5.
    ''' </summary>
    Private Function BuildVolatilityCache(ByRef DepthByAccount As Dictionary(Of Int32, KeyValuePair(Of volCache, Double))) As volCache

        ' A single account is returned unchanged, even if its weight is zero.
        If DepthByAccount.Count = 1 Then
            'shortcut when there is only one account
            Return DepthByAccount.First().Value.Key
        End If

        Dim BidRaw As Double = 0.0
        Dim AskRaw As Double = 0.0
        Dim SumWeight As Double = 0.0
        Dim avgStatus As genericStatus = genericStatus.Success

        For Each kvp As KeyValuePair(Of Integer, KeyValuePair(Of volCache, Double)) In DepthByAccount
            BidRaw += kvp.Value.Key.Raw * kvp.Value.Value
            AskRaw += kvp.Value.Key.Trader * kvp.Value.Value
            SumWeight += kvp.Value.Value
            ' Any non-success status marks the result, and the last one seen in enumeration order
            ' wins.
            If kvp.Value.Key.Status <> genericStatus.Success Then
                avgStatus = kvp.Value.Key.Status
            End If
        Next

        ' ------------------------------------------------------------------------
        If SumWeight = 0.0 Then
            ' Zero total weight, which includes an empty dictionary, would divide by zero, so the
            ' result is zero bid and ask flagged Failed.
            BidRaw = 0.0
            AskRaw = 0.0
            avgStatus = genericStatus.Failed
        Else
            'Average and turn into class again
            BidRaw = BidRaw / SumWeight
            AskRaw = AskRaw / SumWeight
        End If

        Dim vs As volStatusCache = volStatusCache.CreateCache(BidRaw, AskRaw, avgStatus, 0.0, 0.0)
        BuildVolatilityCache = volCache.CreateCache(vs)

    End Function

    ''' <summary>
    ''' Takes the median of each leg independently, so the domestic and foreign values may come from
    ''' different accounts. Example: domestic rates 1%, 2% and 5% give 2%. A single-entry list
    ''' returns that same instance.
    ''' </summary>
    Private Function AggregateInterestRates(ByRef masterDepth As List(Of InterestRates)) As InterestRates
        If masterDepth.Count = 1 Then
            Return masterDepth(0)
        End If

        Dim domesticList As New List(Of Double)
        Dim foreignList As New List(Of Double)

        For Each ir As InterestRates In masterDepth
            domesticList.Add(ir.Domestic)
            foreignList.Add(ir.Foreign)
        Next

        Dim iRV As New IRValues(GetMedian(domesticList), GetMedian(foreignList))

        Return New InterestRates(iRV)
    End Function

    ''' <summary>
    ''' Exports the depth cache to an XML string for auditing
    ''' </summary>
    Public Function AuditDepth(ByVal priceType As PriceValueTypes) As String
        Dim DepthArray As List(Of COptionQuote.accountOptionDataCache) = OptionDepth(priceType)
        Dim doc As New XmlDocument
        Dim rootNode As XmlNode = CreateXmlElement(doc, t(176779183))
        doc.AppendChild(rootNode)
        SetXmlAttribute(rootNode, t(543307376), priceType.ToString())

        Dim betaCounter As Integer = 0
        ' Each account node receives its zero-based position in the OptionDepth order as the
        ' counter.
        For Each accountOptionData As COptionQuote.accountOptionDataCache In DepthArray
            rootNode.AppendChild(accountOptionData.exportAuditXMLNode(doc, betaCounter))
            betaCounter += 1
        Next
        Return doc.OuterXml

    End Function

    ''' <summary>
    ''' Copies every entry into a new list and sorts only the copy with AccountOptionComparer at
    ''' RoundDecimals precision, so the caller's masterDepth keeps its order.
    ''' </summary>
    Private Function SortOptionDepth(ByVal priceType As PriceValueTypes, _
                                          ByRef masterDepth As accountOptionDataCacheList) _
                                          As COptionQuote.accountOptionDataCacheList

        ' ------------------------------------------------------------------------
        Dim rank As Integer = 1
        Dim discardList As New COptionQuote.accountOptionDataCacheList
        For Each pData As COptionQuote.accountOptionDataCache In masterDepth
            rank += 1
            discardList.Add(pData)
        Next

        discardList.Sort(New AccountOptionComparer(Me.RoundDecimals))

        Return discardList

    End Function

    ''' <summary>
    ''' Price = n * (e^-fT * S * N(n*d1) - e^-dT * K * N(n*d2)), with n = +1 for a call and -1 for a
    ''' put. Example: 30 days with divisor 365 gives T of about 0.0822.
    ''' </summary>
    Private Function CalculateBlackScholesPrice(ByVal callPut As IxroLor.fxbOptionType, _
                            ByVal StockPrice As Double, _
                            ByVal Strike As Double, _
                            ByVal DaysToExpiration As Double, _
                            ByVal Volatility As Double, _
                            ByVal Interest As InterestRates, _
                            ByVal divisor As Integer) As Double

        'inputs taken from MibeVanOptionPricer
        'StockPrice - MibeVanOptionPricer.StockPrice
        'Strike - MibeVanOptionPricer.StrikePrice
        'callPut - Option type, either call or put
        'DaysToExpiration = DateDiff(DateTime.Now, MibeVanOptionPricer.ExpirationDate) + 1 (makes sure it is never zero or 0.5)

        Dim domestic As Double = Interest.Domestic
        Dim foreign As Double = Interest.Foreign
        Dim T As Double
        Dim d1 As Double
        Dim d2 As Double
        Dim dSigma As Double
        Dim OutputValue As Double
        Dim n As Integer
        Dim nd1 As Double
        Dim nd2 As Double
        Dim eForeignT As Double
        Dim eDomesticT As Double

        If callPut = IxroLor.fxbOptionType.Call Then
            n = 1
        Else
            n = -1
        End If

        T = DaysToExpiration / divisor
        eForeignT = Math.Exp(-foreign * T)
        eDomesticT = Math.Exp(-domestic * T)
        dSigma = Volatility * Math.Sqrt(T)

        ' Zero volatility, spot or strike would break the Log or the division, so d1 is forced to
        ' n * 999. With dSigma at zero, n*d1 and n*d2 both reach NormalCdf's saturated branch, and
        ' the price becomes n * (e^-fT * S - e^-dT * K).
        If dSigma * StockPrice * Strike > 0 Then
            d1 = (Math.Log(StockPrice / Strike) + (domestic - foreign + Volatility * Volatility / 2) * T) / dSigma
        Else
            d1 = n * 999.0#
        End If
        d2 = d1 - dSigma

        nd1 = NormalCdf(n * d1)
        nd2 = NormalCdf(n * d2)

        OutputValue = n * (eForeignT * StockPrice * nd1 - eDomesticT * Strike * nd2)

        ' Negative values are returned as zero.
        If OutputValue >= 0 Then
            Return OutputValue
        End If

        Return 0.0#

    End Function

    ''' <summary>
    ''' Returns N(n*d2) with no discount factor applied, using the same d1 and degenerate fallback
    ''' as the vanilla price.
    ''' </summary>
    Private Function ComputeDigitalPrice(ByVal callPut As IxroLor.fxbOptionType, _
                         ByVal DaysToExpiration As Double, _
                         ByVal divisor As Integer, _
                         ByVal Interest As InterestRates, _
                         ByVal StockPrice As Double, _
                         ByVal Volatility As Double, _
                         ByVal Strike As Double) As Double

        Dim n As Integer
        If callPut = IxroLor.fxbOptionType.Call Then
            n = 1
        Else
            n = -1
        End If

        Dim T As Double = DaysToExpiration / divisor
        Dim sigmaT As Double = Volatility * Math.Sqrt(T)
        Dim d1 As Double
        Dim d2 As Double

        ' When sigmaT is zero, d2 equals n * 999, so n*d2 is 999 and the result is 1 for both
        ' calls and puts.
        If sigmaT * StockPrice * Strike <= 0 Then
            d1 = n * 999.0#
        Else
            d1 = (Math.Log(StockPrice / Strike) + (Interest.Domestic - Interest.Foreign + (Volatility ^ 2) / 2) * T) / sigmaT
        End If
        d2 = d1 - sigmaT

        Return NormalCdf(n * d2)

    End Function

    ''' <summary>
    ''' Returns the first, top-ranked entry of the sorted depth for the price type. It yields
    ''' Nothing when the type is absent, the list is empty or any exception is raised.
    ''' </summary>
    Friend ReadOnly Property GetAccountOptionData(priceType As PriceValueTypes) As accountOptionDataCache
        Get
            Try
                Dim entry As OptionQuoteCache.OptionCacheEntry = getSortedPriceDepth
                ' The dictionary lookup and the read of item 0 both happen while holding
                ' entry.SyncRoot.
                SyncLock entry.SyncRoot
                    Dim result As accountOptionDataCache = Nothing
                    Dim depth As accountOptionDataCacheList = Nothing
                    If entry.AccountDataByType.TryGetValue(priceType, depth) Then
                        If depth.Count > 0 Then
                            result = depth.Item(0)
                        End If
                    End If
                    Return result
                End SyncLock
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Vanilla pricing is delegated entirely to CalculateBlackScholesPrice.
    ''' </summary>
    Private Function ComputeOptionPrice(ByVal callPut As IxroLor.fxbOptionType, _
                            ByVal StockPrice As Double, _
                            ByVal Strike As Double, _
                            ByVal DaysToExpiration As Double, _
                            ByVal Volatility As Double, _
                            ByVal Interest As InterestRates, _
                            ByVal divisor As Integer) As Double

        Return CalculateBlackScholesPrice(callPut, StockPrice, Strike, DaysToExpiration, Volatility, Interest, divisor)

    End Function

    ''' <summary>
    ''' Polynomial approximation of the standard normal CDF, clamped to 1 at 10 and above and to 0
    ''' at -10 and below. Positive X gives 1 minus the tail, and other X gives the tail directly.
    ''' Example: X = 0 gives K = 1 and poly = -0.50001014, so the result is 0.50001014.
    ''' </summary>
    Private Function NormalCdf(ByVal X As Double) As Double
        Dim K As Double
        Dim poly As Double

        Select Case X
            Case Is >= 10
                NormalCdf = 1
            Case Is > 0
                K = 4.3170082787 / (4.3170082787 + X)
                poly = 0.72657606 + K * -0.53070257
                poly = -0.71070693 + K * poly
                poly = 0.14223809 + K * poly
                poly = -0.12741479 + K * poly
                poly = K * poly
                NormalCdf = 1 + Math.Exp(-(X ^ 2) / 2) * poly
            Case Is <= -10
                NormalCdf = 0
            Case Else
                K = 4.3170082787 / (4.3170082787 - X)
                poly = 0.72657606 + K * -0.53070257
                poly = -0.71070693 + K * poly
                poly = 0.14223809 + K * poly
                poly = -0.12741479 + K * poly
                poly = K * poly
                NormalCdf = -Math.Exp(-(X ^ 2) / 2) * poly
        End Select
    End Function

    ''' <summary>
    ''' Density is returned as zero once |X| reaches 10, matching the clamp in NormalCdf.
    ''' </summary>
    Private Function NormalPdf(ByVal X As Double) As Double
        If Math.Abs(X) >= 10 Then
            NormalPdf = 0
        Else
            NormalPdf = 0.3989423 * Math.Exp(-(X ^ 2) / 2)
        End If
    End Function

    ''' <summary>
    ''' Delta = n * e^-fT * N(n*d1). If vol, spot or strike is not positive, n becomes 0, so any
    ''' nonzero volatility then gives a delta of 0.
    ''' </summary>
    Private Function ComputeDelta(ByVal callPut As IxroLor.fxbOptionType, _
                            ByVal StockPrice As Double, _
                            ByVal Strike As Double, _
                            ByVal DaysToExpiration As Double, _
                            ByVal Volatility As Double, _
                            ByVal domestic As Double, _
                            ByVal foreign As Double, _
                            ByVal divisor As Integer) As Double

        Dim n As Integer
        Dim T As Double
        Dim eForeignT As Double
        Dim dSigma As Double
        Dim d1 As Double

        If callPut = IxroLor.fxbOptionType.Call Then
            n = 1
        Else
            n = -1
        End If

        T = DaysToExpiration / divisor
        eForeignT = Math.Exp(-foreign * T)
        dSigma = Volatility * Math.Sqrt(T)

        If dSigma * StockPrice * Strike > 0 Then
            d1 = (Math.Log(StockPrice / Strike) + (domestic - foreign + Volatility * Volatility / 2) * T) / dSigma
        Else
            n = 0
        End If

        ' With zero volatility the intrinsic delta is chosen by the instance field
        ' internalOptionType, not by callPut. Example: a call with strike 1.10 and spot 1.12 gives
        ' 1, and a put at the same levels gives 0.
        If Volatility <> 0 Then
            ComputeDelta = n * eForeignT * NormalCdf(n * d1)
        ElseIf internalOptionType = IxroLor.fxbOptionType.Call Then
            'no volatility, delta is the intrinsic one
            If Strike >= StockPrice Then
                ComputeDelta = 0
            Else
                ComputeDelta = 1
            End If
        Else
            If Strike <= StockPrice Then
                ComputeDelta = 0
            Else
                ComputeDelta = -1
            End If
        End If

    End Function

    ''' <summary>
    ''' Computes e^-fT * pdf(d1) / (S * dSigma), then scales by pipFactor. In per-pip mode pipFactor
    ''' is the symbol's pip size times 100, so a pip of 0.0001 gives 0.01. If no symbol resolves,
    ''' pipFactor stays 0 and the guard returns 0.
    ''' </summary>
    Private Function ComputeVega(ByVal callPut As IxroLor.fxbOptionType, _
                            ByVal StockPrice As Double, _
                            ByVal Strike As Double, _
                            ByVal DaysToExpiration As Double, _
                            ByVal Volatility As Double, _
                            ByVal domestic As Double, _
                            ByVal foreign As Double, _
                            ByVal perPip As Boolean, _
                            ByVal divisor As Integer) As Double

        Dim pipFactor As Double
        Dim T As Double
        Dim eForeignT As Double
        Dim dSigma As Double
        Dim d1 As Double
        Dim OutputValue As Double

        If perPip Then
            Dim sym As CSymbol = GetSymbol()
            If sym IsNot Nothing Then
                pipFactor = sym.GetPipSize(False) * 100
            End If
        Else
            pipFactor = 1
        End If

        T = DaysToExpiration / divisor
        eForeignT = Math.Exp(-foreign * T)
        dSigma = Volatility * Math.Sqrt(T)

        ' Zero or negative volatility, T, spot, strike or pipFactor returns 0 before Log or
        ' division runs.
        If dSigma * StockPrice * Strike * pipFactor <= 0 Then
            Return 0.0#
        End If

        d1 = (Math.Log(StockPrice / Strike) + (domestic - foreign + Volatility * Volatility / 2) * T) / dSigma
        OutputValue = eForeignT * (NormalPdf(d1) / (StockPrice * dSigma))
        OutputValue *= pipFactor

        Return OutputValue

    End Function

    ''' <summary>
    ''' Returns Nothing when _companyPrices, Symbol or SymbolObject is missing. The CType cast
    ''' throws InvalidCastException if SymbolObject is an ISymbol that is not a CSymbol.
    ''' </summary>
    Private Function GetSymbol() As CSymbol
        If _companyPrices Is Nothing Then
            Return Nothing
        End If

        If Symbol Is Nothing Then
            Return Nothing
        End If

        Dim symbolObj As IxroLor.ISymbol = SymbolObject
        If symbolObj Is Nothing Then
            Return Nothing
        End If

        Return CType(symbolObj, CSymbol)
    End Function

#End Region
End Class
