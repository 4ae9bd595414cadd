Imports System.Collections.Generic
Imports IxroLor

Public Interface IOrder
    ReadOnly Property ExecutionResult As IOrderResult
    Property ClientOrderID As String
    ReadOnly Property ExtraData As Dictionary(Of String, String)
End Interface

Public Interface IOrderContingent
    Property RequestedPrice As Double?
    Property TimeInForce As BridgeTraderTimeInForce
End Interface

Public Interface IOrderOpen
    Inherits IOrder
    Property BuyIndicator As BridgeTraderBuyIndicator
    Property ClerkOverride As String
    Property CommissionOverride As Double?
    Property ContingentLimit As IOrderContingent
    Property ContingentStop As IOrderContingent
    Property ContractSizeOverride As Double?
    Property OrderType As BridgeTraderOrderType
    Property PersonNumber As String
    Property Quantity As Integer
    Property RequestedPrice As Double?
    Property RequestedPriceTolerance As Double?
    Property Symbol As String
    Property TimeInForce As BridgeTraderTimeInForce
End Interface

Public Interface IOrderOpenSpot
    Inherits IOrderOpen
End Interface

Public Interface IOrderOpenOption
    Inherits IOrderOpen
    Property Delta As Double
    Property ExpireCuttime As String
    Property ExpireDate As Date
    Property HedgeAmount As Integer
    Property HedgeRate As Double
    ReadOnly Property HedgeResult As IOrderResult
    Property HedgeType As HedgeType
    Property OptionType As BridgeTraderOptionType
    Property Strike As Double
    Property Volatility As Double
End Interface

Public Interface IOrderOptionLeg
    Property BuyIndicator As BridgeTraderBuyIndicator
    Property Delta As Double
    ReadOnly Property ExecutionResult As IOrderResult
    Property ExpireCuttime As String
    Property ExpireDate As Date
    ReadOnly Property LegID As Integer
    Property OptionType As BridgeTraderOptionType
    Property Quantity As Integer
    Property RequestedPrice As Double?
    Property Strike As Double
    Property Volatility As Double
End Interface

Public Interface IOrderOpenOptionMultileg
    Inherits IOrder
    Sub AddLeg(ByVal leg As IOrderOptionLeg)
    Sub AddLeg()
    Property ClerkOverride As String
    Property CommissionOverride As Double?
    Property ContractSizeOverride As Double?
    ReadOnly Property Count As Integer
    Property HedgeAmount As Integer
    Property HedgeBuyIndicator As BridgeTraderBuyIndicator?
    Property HedgeRate As Double
    ReadOnly Property HedgeResult As IOrderResult
    Property HedgeType As HedgeType
    Default ReadOnly Property Item(ByVal Index As Integer) As IOrderOptionLeg
    Property OrderType As BridgeTraderOrderType
    Property PersonNumber As String
    Sub RemoveLeg(ByVal Index As Integer)
    Property RequestedPrice As Double?
    Property Strategy As OptionStrategies
    Property Symbol As String
    Property TimeInForce As BridgeTraderTimeInForce
End Interface

Public Interface IOrderClose
    Inherits IOrder
    Property ClerkOverride As String
    Property CommissionOverride As Double?
    Property OpenTransactionNumber As String
    Property OrderType As BridgeTraderOrderType
    Property Quantity As Integer?
    Property RequestedPrice As Double?
    Property RequestedPriceTolerance As Double?
    Property TimeInForce As BridgeTraderTimeInForce
End Interface

Public Interface IOrderCancel
    Inherits IOrder
    Property OpenTransactionNumber As String
End Interface

Public Interface IOrderResult
    ReadOnly Property ActivitySuccessText As String
    ReadOnly Property BuyIndicator As BridgeTraderBuyIndicator
    ReadOnly Property ClientOrderID As String
    ReadOnly Property Currency As String
    ReadOnly Property DecimalPlaces As Integer
    ReadOnly Property ExceptionMessage As String
    ReadOnly Property GroupOpenTransactionNumber As String
    ReadOnly Property GroupTransactionNumber As String
    ReadOnly Property LiquidityProvider As String
    ReadOnly Property MultilegID As String
    ReadOnly Property OpenOrderNumber As String
    ReadOnly Property PersonNumber As String
    ReadOnly Property PrimeBroker As String
    ReadOnly Property ProcessIndicator As BridgeTraderProcessIndicator
    ReadOnly Property RequestedMaximumValue As Double
    ReadOnly Property RequestedMinimumValue As Double
    ReadOnly Property SettledPrice As Double
    ReadOnly Property Success As Boolean
    ReadOnly Property SuccessCode As Integer
    ReadOnly Property TransactionNumber As String
    ReadOnly Property ValidStrikeCode As Integer
End Interface

''' <summary>A batch of orders sent to the server in one request.</summary>
Public Interface IOrders
    Inherits IEnumerable
    Sub Add(ByVal Order As IOrder)
    ReadOnly Property ClientOrdersID As Guid
    ReadOnly Property Count As Integer
    Sub DeserializeResults(ByVal strResultXML As String, ByVal orderException As Exception, ByVal forHedge As Boolean)
    Default ReadOnly Property Item(ByVal Index As Integer) As IOrder
    ReadOnly Property QuoteAttributes As quoteAttributes
    Sub RemoveAt(ByVal index As Integer)
    Sub ResetResults()
    ReadOnly Property UnknownResults As List(Of IOrderResult)
End Interface

Public Interface IOrdersClose
    Inherits IOrders
    Property ClerkOverride As String
    Property CommissionOverride As Double?
    Property OrderType As BridgeTraderOrderType
    Property TimeInForce As BridgeTraderTimeInForce
End Interface

Public Interface IOrdersGroupOpen
    Inherits IOrders
    Property GroupNumber As String
End Interface

Public Interface IOrdersGroupClose
    Inherits IOrders
    Property GroupNumber As String
End Interface

Public Interface IOrdersIndependent
    Inherits IOrders
End Interface

''' <summary>The liquidity provider's quote a batch of orders was priced on.</summary>
<Serializable()> Public Structure quoteAttributes
    Public feedID As Integer
    Public feedName As String
    Public lpID As Integer
    Public lpName As String
    Public QuoteIdentifier As Guid
    Public Status As QuoteStatus
    Public validUntil As Date
    Public Tradeable As Boolean
    Public StatusText As String
    Public Hedge As ILPHedgeQuote
End Structure

Public Class ExecutionStatusEventArgs
    Inherits EventArgs
    Public Property Orders As IOrders
    Public Property UnknownResults As List(Of IOrderResult)
End Class

Public Class QuoteResponseEventArgs
    Inherits EventArgs
    Public Property Orders As IOrders
End Class

''' <summary>A quote request's new status, pushed by the server as JSON.</summary>
Public Class QuoteRequestStatusEventArgs
    Inherits EventArgs
    Public Property ClientOrdersID As Guid
    Public Property Status As QuoteStatus
    Public Property StatusText As String
End Class

Public Delegate Sub ExecutionStatusEventHandler(ByVal sender As Object, ByVal e As ExecutionStatusEventArgs)
Public Delegate Sub QuoteResponseEventHandler(ByVal sender As Object, ByVal e As QuoteResponseEventArgs)
Public Delegate Sub QuoteRequestStatusEventHandler(ByVal sender As Object, ByVal e As QuoteRequestStatusEventArgs)
