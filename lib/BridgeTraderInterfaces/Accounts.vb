Imports System.Collections.Generic
Imports System.Xml
Imports IxroLor
Imports ElsymLogger

Public Interface IBTAccounts
    Inherits IDisposable
    Function GetAccount(ByVal accountNumber As String) As IBTAccount
    Function GetOpenPosition(ByVal orderNumber As String) As IBTOpenPosition
End Interface

Public Interface IBTAccount
    Inherits IDisposable
    ReadOnly Property AccountNumber As String
    Function BalanceInfo(ByVal AccountNumber As String) As IBTAccountBalanceInfo
    Function Balances() As ArrayList
    Function ClosedCancelledPositions(ByVal RequestDate As Date, ByVal DateCoverage As BridgeTraderReportCoverages) As ArrayList
    Function CustomSummaries(ByVal txnType As BridgeTraderTxnTypes, ByVal putOrCall As BridgeTraderOptionType?, ByVal book As BridgeTraderBookType?) As Dictionary(Of String, List(Of IBTAccountProductSummary))
    Function DefaultCommission(ByVal commType As BridgeTraderCommissionType) As Double
    Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As ArrayList) As IBTAccountBalanceInfo
    Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As ArrayList, ByVal IsolateToNewOrders As Boolean) As IBTAccountBalanceInfo
    Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As ArrayList, ByVal IsolateToNewOrders As Boolean, ByVal OverrideSpotPrice As Object) As IBTAccountBalanceInfo
    Function GroupOpenPosition(ByVal GroupOrderNumber As Long) As IBTOpenPosition
    Function GroupPositions() As ArrayList
    Function OpenPosition(ByVal OrderNumber As Long) As IBTOpenPosition
    Function OpenPositionByGroupOrderNumber(ByVal GroupOrderNumber As Long, ByVal AccountNumber As String) As IBTOpenPosition
    Function OpenPositionByPositionNumber(ByVal PositionNumber As Long) As IBTOpenPosition
    Function OpenPositions() As ArrayList
    Function OptionSummaries() As List(Of IBTAccountProductSummary)
    Function OptionSummary(ByVal Product As String) As List(Of IBTAccountProductSummary)
    Function OptionSummary(ByVal AccountNumber As String, ByVal Product As String) As List(Of IBTAccountProductSummary)
    Sub Reload()
    Function SpotSummaries() As List(Of IBTAccountProductSummary)
    Function SpotSummary(ByVal Product As String) As List(Of IBTAccountProductSummary)
    Function SpotSummary(ByVal AccountNumber As String, ByVal Product As String) As List(Of IBTAccountProductSummary)
    Event Update As AccountUpdateHandler
End Interface

Public Interface IBTPosition
    Property AccountNumber As String
    ReadOnly Property BaseCurrency As String
    ReadOnly Property Book As BridgeTraderBookType
    Property BTL As IBridgeTrader
    ReadOnly Property CashRoundingLength As Integer
    Property ClientOrderID As String
    Property CloseExchangeRate As Double
    Property ContractSize As Double
    Property Cost As Double
    Property ExpirationDate As Date
    Property Fees As Double
    Property Filled As Double
    Property GroupLimitOrderNumber As Long
    Property GroupOrderNumber As Long
    Property GroupStopOrderNumber As Long
    ReadOnly Property isBuy As Boolean
    ReadOnly Property isCall As Boolean
    ReadOnly Property isCancelled As Boolean
    ReadOnly Property isClose As Boolean
    ReadOnly Property isDemo As Boolean
    ReadOnly Property isFilled As Boolean
    ReadOnly Property isForward As Boolean
    ReadOnly Property isOpen As Boolean
    ReadOnly Property isOption As Boolean
    ReadOnly Property isPut As Boolean
    ReadOnly Property isSell As Boolean
    ReadOnly Property isSpot As Boolean
    Property LimitOrderNumber As Long
    Property LimitQuantityAvailable As Long
    Property LimitRequestedPrice As Double
    Property LP As String
    Property LPOrderId As String
    ReadOnly Property MaxAccountLastUpdated As Date
    Property OpenExchangeRate As Double
    Property OpenFilled As Double
    Property OrderDate As Date
    Property OrderNumber As Long
    Property OrderType As BridgeTraderOrderType
    Property PositionNumber As Long
    Property Product As String
    Property Quantity As Long
    Property RequestedPrice As Double?
    Property StopOrderNumber As Long
    Property StopQuantityAvailable As Long
    Property StopRequestedPrice As Double
    Property Strike As Double
    Property TimeInForce As BridgeTraderTimeInForce
    ReadOnly Property TotalQuantity As Double
    ReadOnly Property TransactionType As BridgeTraderTxnTypes
End Interface

''' <summary>An open position with its current prices, value, profit and Greeks.</summary>
Public Interface IBTOpenPosition
    Inherits IBTPosition
    ReadOnly Property Ask As Double
    ReadOnly Property Bid As Double
    ReadOnly Property Change As Double
    ReadOnly Property DayCashPnL As Double
    Function DaysToExpire() As Double
    Function GreekData(ByVal greekType As GreekValueTypes) As Double
    Function HypotheticalGreekData(ByVal greekType As GreekValueTypes, ByVal OptionQuote As IOptionQuote) As Double
    Function HypotheticalPnL(ByVal OffsetValue As Double) As Double
    ReadOnly Property Offset As Double
    Function OffsetExchangeRate() As Double
    Function OffsetVolatility() As Double
    ReadOnly Property PnL As Double
    Property RolloverContribution As Double
    ReadOnly Property Value As Double
End Interface

Public Interface IBTAccountBalanceInfo
    ReadOnly Property AccountNumber As String
    ReadOnly Property BalanceAdjustment As Double
    ReadOnly Property BaseCurrency As String
    ReadOnly Property CashExcess As Double
    Function ContainsProduct(ByVal Product As String) As Boolean
    ReadOnly Property CreditLine As Double
    ReadOnly Property EndBalance As Double
    Function ExportXMLNode(ByVal xmlDoc As XmlDocument) As XmlNode
    Function GetCurrentLiquidityInfo() As IAccountLiquidityInfo
    ReadOnly Property InitialMargin As Double
    ReadOnly Property LiquidityAdjustment As Double
    ReadOnly Property MarginAdjustment As Double
    ReadOnly Property Multiplier As Double
End Interface

Public Interface IAccountLiquidityInfo
    ReadOnly Property DayCashPNL As Double
    ReadOnly Property InMaintMarginDeficit As Boolean
    ReadOnly Property InMarginDeficit As Boolean
    ReadOnly Property MarginPercent As Double
    ReadOnly Property MarginPercentApplicable As Boolean
    ReadOnly Property MarginUtilizationPercent As Double
    ReadOnly Property NetLiquidity As Double
    ReadOnly Property OptionValue As Double
End Interface

''' <summary>The totals of an account's positions in one product.</summary>
Public Interface IBTAccountProductSummary
    ReadOnly Property AverageBuy As Double
    ReadOnly Property AverageDaysToExpire As Double
    Function AverageGreek(ByVal greekType As GreekValueTypes) As Double
    ReadOnly Property AverageOffsetVolatility As Double
    ReadOnly Property AverageSell As Double
    ReadOnly Property AverageStrike As Double
    ReadOnly Property BaseCurrency As String
    ReadOnly Property NetAverageFill As Double
    ReadOnly Property NetCost As Double
    ReadOnly Property NetOffsetPremium As Double
    ReadOnly Property NetOpenPremium As Double
    ReadOnly Property NetPNL As Double
    ReadOnly Property NetPNLBuy As Double
    ReadOnly Property NetPNLSell As Double
    ReadOnly Property NetPremium As Double
    ReadOnly Property NetPremiumBuy As Double
    ReadOnly Property NetPremiumSell As Double
    ReadOnly Property NetQuantity As Double
    ReadOnly Property NetTotalQuantity As Double
    ReadOnly Property NetUnrealizedValue As Double
    ReadOnly Property OffsetExchangeRate As Double
    ReadOnly Property Product As String
    ReadOnly Property Quantity As Double
    ReadOnly Property QuantityBuy As Double
    ReadOnly Property QuantitySell As Double
    Function TotalGreek(ByVal greekType As GreekValueTypes) As Double
    ReadOnly Property TotalOffsetPremium As Double
    ReadOnly Property TotalOffsetPremiumBuy As Double
    ReadOnly Property TotalOffsetPremiumSell As Double
    ReadOnly Property TotalOpenCost As Double
    ReadOnly Property TotalOpenCostBuy As Double
    ReadOnly Property TotalOpenCostSell As Double
    ReadOnly Property TotalOpenPremium As Double
    ReadOnly Property TotalOpenPremiumBuy As Double
    ReadOnly Property TotalOpenPremiumSell As Double
    ReadOnly Property TotalQuantity As Double
    ReadOnly Property TotalQuantityBuy As Double
    ReadOnly Property TotalQuantitySell As Double
    ReadOnly Property TotalUnrealizedValueBuy As Double
    ReadOnly Property TotalUnrealizedValueSell As Double
    ReadOnly Property TransactionType As BridgeTraderTxnTypes
End Interface

''' <summary>An account reload finished (or failed, then Exception is set).</summary>
Public Class accountUpdateEventArgs
    Inherits EventArgs
    Public Property Account As IBTAccount
    Public Property UpdatedAccounts As HashSet(Of String)
    Public Property ReloadReason As String
    Public Property Exception As Exception
    Public Property Benchmarker As Benchmarker
End Class

Public Delegate Sub AccountUpdateHandler(ByVal e As accountUpdateEventArgs)
