Imports System.Xml.Serialization
Imports BridgeTraderInterfaces
Imports IxroLor

Partial Public Class CBTAccount

    ''' <summary>The index a position query goes through.</summary>
    Private Enum PositionsFilter
        Account
        Product
    End Enum

    ''' <summary>What a queued reload is asked to do.</summary>
    Private Class ReloadArguments
        Public ReadOnly ReloadAllAccounts As Boolean
        Public ReadOnly ReloadReason As String

        Public Sub New(ByVal reloadAllAccounts As Boolean, ByVal reloadReason As String)
            Me.ReloadAllAccounts = reloadAllAccounts
            Me.ReloadReason = reloadReason
        End Sub
    End Class

    ''' <summary>A position's base values for the margin scenarios: its repriced quote, rates and volatility.</summary>
    Private Class OptionScenarioData
        Public Quote As IOptionQuote
        Public BasePrice As Double
        Public BaseVolatility As Double
        Public VolatilityShift As Double
        Public DomesticInterest As Double
        Public ForeignInterest As Double
        Public Quantity As Long
    End Class

    Partial Public Class XmlOpenPositions
        ''' <summary>The report's rows: &lt;queryresults&gt;&lt;row&gt;...&lt;/row&gt;...&lt;/queryresults&gt;.</summary>
        <XmlElement("row")> Public Rows As List(Of CBTOpenPosition)
    End Class

    Partial Public Class XmlPositions
        <XmlElement("row")> Public Rows As List(Of CBTPosition)
    End Class

    Partial Private Class CBTAccountPositionsCollection
        ''' <summary>The currencies the positions are held in, in the order first seen.</summary>
        Public Function CurrencyCodeList() As List(Of String)
            Return Positions.Select(Function(p) p.BaseCurrency).Where(Function(c) Not String.IsNullOrEmpty(c)).Distinct().ToList()
        End Function

        ''' <summary>The balance of the positions held in one currency.</summary>
        Public Function Balance(ByVal currencyCode As String) As IBTAccountBalanceInfo
            Dim positions As List(Of IBTPosition) = Me.Positions.Where(Function(p) p.BaseCurrency = currencyCode).ToList()
            Dim stats As PositionStats = Nothing
            If positions.Count > 0 Then stats = GetSubAccount(positions(0).AccountNumber)
            Return New CBTAccountBalanceInfo(m_BridgeTrader, positions, stats)
        End Function
    End Class

    ''' <summary>
    ''' The balance after the new orders: new opening orders are priced as positions, closing
    ''' orders replace the positions they close, and the floating profit is worked out per
    ''' product. IsolateToNewOrders leaves the existing positions out; OverrideSpotPrice, when
    ''' numeric, is the price used for every product; IsolateToExistingOrdersCurrency is the
    ''' currency the profit is counted in (the positions' own when empty).
    ''' </summary>
    Private Function CalculateEstimatedBalanceInfo(ByVal SessionID As String, ByVal AccountNumber As String, ByVal NewOrders As ArrayList, ByVal IsolateToNewOrders As Boolean, ByVal IsolateToExistingOrdersCurrency As String, ByVal OverrideSpotPrice As Object) As IBTAccountBalanceInfo
        Return GetBalanceInfo(IsolateToExistingOrdersCurrency, AccountNumber, NewOrders, IsolateToNewOrders, "", OverrideSpotPrice)
    End Function

    ''' <summary>The product's open positions of a group order (ungrouped ones left out), keyed by the currency they are held in.</summary>
    Private Function CustomPositionGroups(ByVal ProductID As String) As Dictionary(Of String, List(Of IBTPosition))
        Dim groups As New Dictionary(Of String, List(Of IBTPosition))
        Dim container As CBTAccountPositionsCollection = OpenPositionsContainer
        If container Is Nothing Then Return groups
        For Each position As IBTPosition In container.GetByProduct(ProductID)
            If position.GroupOrderNumber > 0 Then AddToCollection(groups, position.BaseCurrency, position)
        Next
        Return groups
    End Function

    ''' <summary>
    ''' The long and short quantities of the product's positions (a closing position takes its
    ''' quantity off the side it closes), the quantity of other products' positions, and the
    ''' product's contract size.
    ''' </summary>
    Private Shared Function GetPositionTotals(ByVal positions As IEnumerable(Of IBTOpenPosition), ByVal product As String) As PositionTotals
        Dim totals As New PositionTotals
        For Each position As IBTOpenPosition In positions
            If position.Product <> product Then
                totals.ExcludedQuantity += position.Quantity
                Continue For
            End If
            If totals.ContractSize = 0 Then totals.ContractSize = position.ContractSize
            Dim longSide As Boolean = position.isBuy Xor position.isClose
            Dim change As Long = If(position.isClose, -position.Quantity, position.Quantity)
            If longSide Then
                totals.LongQuantity = Math.Max(0, totals.LongQuantity + change)
            Else
                totals.ShortQuantity = Math.Max(0, totals.ShortQuantity + change)
            End If
        Next
        Return totals
    End Function

    ''' <summary>
    ''' The floating profit of one product's positions: spot and forward positions valued at the
    ''' price given, options at their quote; in accountCurrency when one is given.
    ''' </summary>
    Private Function GetFloatingPLForIntent(ByVal accountCurrency As String, ByVal positions As IEnumerable(Of IBTOpenPosition), ByVal prices As ICompanyPrices, ByVal price As Double) As Double
        Dim total As Double = 0
        For Each position As IBTOpenPosition In positions
            Dim pnl As Double = If(position.isOption, position.PnL, position.HypotheticalPnL(price))
            If Not String.IsNullOrEmpty(accountCurrency) AndAlso Not String.IsNullOrEmpty(position.BaseCurrency) AndAlso position.BaseCurrency <> accountCurrency Then
                pnl *= GetMidExchangeRate(position.BaseCurrency, accountCurrency)
            End If
            total += pnl
        Next
        Return total
    End Function

    ''' <summary>The rate from the given currency into the account's base currency (1 for none or the same).</summary>
    Private Function GetCurrencyCoefficient(ByVal intent As String, ByVal currency As String) As Double
        If String.IsNullOrEmpty(currency) OrElse currency = m_btl.BaseCurrency Then Return 1
        Return GetMidExchangeRate(currency, m_btl.BaseCurrency)
    End Function

End Class
