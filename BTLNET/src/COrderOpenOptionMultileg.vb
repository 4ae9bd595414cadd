' Holds a multileg option order: order-level settings that apply to every leg, plus an ordered
' list of option legs. Both the data-contract serializer and Json.NET serialize it under the same
' member names. Adding, removing or deserializing legs renumbers their leg IDs 1 through n in list
' order, while list indexes stay zero-based. Every member that reads or changes the leg list locks
' SyncRoot, except GetEnumerator. A single leg can be turned into a stand-alone single-option
' order, and the hedge result is attached afterwards through a Friend setter.
Option Strict On
Option Explicit On

Imports System.Runtime.Serialization
Imports System.Web
Imports Newtonsoft.Json
Imports System.Collections.Generic
Imports System.Collections
Imports IxroLor
Imports BridgeTraderInterfaces

'''<summary>The Multileg order class</summary>
<JsonObject(MemberSerialization.OptIn), DataContract()> _
Public Class COrderOpenOptionMultileg

    Inherits COrder
    Implements IOrderOpenOptionMultileg
    Implements IEnumerable


#Region " IOrderOpenOptionMultileg Interface Implementation "

    ''' <summary>
    ''' Written as the enum name through StringEnumConverter, and left out of data-contract output
    ''' while it holds the enum's zero value.
    ''' </summary>
    <DataMember(Name:="hedge_type", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> _
    Private _hdType As HedgeType
    <DataMember(Name:="clerk_override", EmitDefaultValue:=False)> _
    Private _clerkOverride As String
    ''' <summary>
    ''' Nothing means no override and is omitted from data-contract output; CreateOptionOrderFromLeg
    ''' copies it unchanged into single-leg orders.
    ''' </summary>
    <DataMember(Name:="commission_override", EmitDefaultValue:=False)> _
    Private _commissionOverride As Double? = Nothing
    ''' <summary>
    ''' Defaults to Limit, and because EmitDefaultValue is not turned off it is always written out.
    ''' </summary>
    <JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="order_type")> _
    Private _orderType As BridgeTraderOrderType = BridgeTraderOrderType.Limit
    ''' <summary>
    ''' JsonRequired makes Json.NET reject input where person_number is missing or null; the empty
    ''' default only applies to objects built in code.
    ''' </summary>
    <DataMember(Name:="person_number"), JsonRequired()> _
    Private _personNumber As String = ""
    <DataMember(Name:="requested_price", EmitDefaultValue:=False)> _
    Private _requestedPrice As Double? = Nothing
    ''' <summary>
    ''' As with person_number, Json.NET input must supply a non-null symbol.
    ''' </summary>
    <DataMember(Name:="symbol"), JsonRequired()> _
    Private _symbol As String = ""
    <DataMember(Name:="contract_size_override", EmitDefaultValue:=False)> _
    Private _contractSizeOverride As Double? = Nothing
    <JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="time_in_force", EmitDefaultValue:=False)> _
    Private _timeInForce As BridgeTraderTimeInForce
    ''' <summary>
    ''' List position is the zero-based index used by Item, RemoveLeg and CreateOptionOrderFromLeg,
    ''' while each leg's LegID is its position plus one.
    ''' </summary>
    <DataMember(Name:="legs")> _
    Private _options As List(Of COrderOptionLeg)
    <DataMember(Name:="strategy"), JsonConverter(GetType(Converters.StringEnumConverter))> _
    Private _strategy As OptionStrategies
    <DataMember(Name:="hedge_amount", EmitDefaultValue:=False)> _
    Private _hedgeAmount As Integer
    <DataMember(Name:="hedge_rate", EmitDefaultValue:=False)> _
    Private _hedgeRate As Double
    ''' <summary>
    ''' Nothing means no hedge side was given, and the field is then left out of data-contract
    ''' output.
    ''' </summary>
    <DataMember(Name:="hedge_buyind", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> _
    Private _hedgeBuyIndicator As BridgeTraderBuyIndicator? = Nothing
    <DataMember(Name:="hedge_result", EmitDefaultValue:=False)> _
    Private _hedgeResult As COrderResult
    ''' <summary>
    ''' Lock object for _options; it is not a data member, so every construction path must create it
    ''' through InitCollection.
    ''' </summary>
    Private SyncRoot As Object

    Sub New()
        InitCollection()
    End Sub

    Private Sub InitCollection()
        _options = New List(Of COrderOptionLeg)
        SyncRoot = New Object
    End Sub

    ''' <summary>
    ''' DataContractSerializer creates the object without running the constructor, so this runs
    ''' first to create the list and lock before legs are read in; without it _options and SyncRoot
    ''' would be Nothing.
    ''' </summary>
    <OnDeserializing()> Private Sub CtorFromDeserializing(ByVal s As StreamingContext)
        InitCollection()
    End Sub

    ''' <summary>
    ''' After loading, legs are renumbered in list order, so any legID values in the input are
    ''' overwritten; input IDs 5 and 9 become 1 and 2.
    ''' </summary>
    <OnDeserialized()> Private Sub CtorFromDeserialized(ByVal s As StreamingContext)
        OrderNumber()
    End Sub

    ''' <summary>
    ''' CType throws InvalidCastException if value is an IOrderResult that is not a COrderResult;
    ''' Nothing is stored as Nothing.
    ''' </summary>
    Friend Sub SetHedgeResult(ByRef value As IOrderResult)
        _hedgeResult = CType(value, COrderResult)
    End Sub

    ''' <summary>
    ''' The new ID is taken as Count+1 before the leg is appended, inside one lock, so with two legs
    ''' present the new leg gets ID 3 and no concurrent add can take the same number. A leg that is
    ''' not a COrderOptionLeg fails the cast before anything is added.
    ''' </summary>
    Private Sub AddLeg(ByVal leg As IOrderOptionLeg) Implements IOrderOpenOptionMultileg.AddLeg
        SyncLock SyncRoot
            CType(leg, COrderOptionLeg).SetLegID = _options.Count + 1
            _options.Add(CType(leg, COrderOptionLeg))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Appends a blank leg carrying COrderOptionLeg's defaults, Put and Buy.
    ''' </summary>
    Private Sub AddLeg() Implements IOrderOpenOptionMultileg.AddLeg
        AddLeg(New COrderOptionLeg())
    End Sub

    ''' <summary>
    ''' legIx is a zero-based list index, not a LegID; an out-of-range index throws from List.Item,
    ''' and Nothing is returned only when the stored entry itself is Nothing. Person, symbol,
    ''' commission, order type and time in force come from this order; option type, side, quantity,
    ''' price, strike and expiry come from the leg.
    ''' </summary>
    Public Function CreateOptionOrderFromLeg(ByVal legIx As Integer) As IOrder
        Dim order As IOrderOpenOption = Nothing
        SyncLock SyncRoot
            Dim leg As IOrderOptionLeg = _options.Item(legIx)
            If leg IsNot Nothing Then
                order = New COrderOpenOption()
                order.PersonNumber = PersonNumber
                order.Symbol = Symbol
                order.CommissionOverride = CommissionOverride
                order.OrderType = OrderType
                order.TimeInForce = TimeInForce
                order.OptionType = leg.OptionType
                order.BuyIndicator = leg.BuyIndicator
                order.Quantity = leg.Quantity
                order.RequestedPrice = leg.RequestedPrice
                order.Strike = leg.Strike
                order.ExpireDate = leg.ExpireDate
            End If
        End SyncLock
        Return order
    End Function

    ''' <summary>
    ''' Interface members declared Private here are reachable only through IOrderOpenOptionMultileg,
    ''' not through a COrderOpenOptionMultileg reference.
    ''' </summary>
    Private Property ClerkOverride As String Implements IOrderOpenOptionMultileg.ClerkOverride
        Get
            Return _clerkOverride
        End Get
        Set(ByVal value As String)
            _clerkOverride = value
        End Set
    End Property

    Private Property CommissionOverride As Double? Implements IOrderOpenOptionMultileg.CommissionOverride
        Get
            Return _commissionOverride
        End Get
        Set(ByVal value As Double?)
            _commissionOverride = value
        End Set
    End Property

    Private Property ContractSizeOverride As Double? Implements IOrderOpenOptionMultileg.ContractSizeOverride
        Get
            Return _contractSizeOverride
        End Get
        Set(value As Double?)
            _contractSizeOverride = value
        End Set
    End Property


    ''' <summary>
    ''' SyncLock can be re-entered by the thread that already holds it, so ExecutionResult can read
    ''' Count while holding SyncRoot.
    ''' </summary>
    Private ReadOnly Property Count As Integer Implements IOrderOpenOptionMultileg.Count
        Get
            SyncLock SyncRoot
                Return _options.Count
            End SyncLock
        End Get
    End Property

    Private Property HedgeType As HedgeType Implements IOrderOpenOptionMultileg.HedgeType
        Get
            Return _hdType
        End Get
        Set(value As HedgeType)
            _hdType = value
        End Set
    End Property

    ''' <summary>
    ''' Index is zero-based: Item(0) is the leg whose LegID is 1.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Index As Integer) As IOrderOptionLeg Implements IOrderOpenOptionMultileg.Item
        Get
            SyncLock SyncRoot
                Return _options.Item(Index)
            End SyncLock
        End Get
    End Property

    Private Property OrderType As BridgeTraderOrderType Implements IOrderOpenOptionMultileg.OrderType
        Get
            Return _orderType
        End Get
        Set(ByVal value As BridgeTraderOrderType)
            _orderType = value
        End Set
    End Property

    Private Property PersonNumber As String Implements IOrderOpenOptionMultileg.PersonNumber
        Get
            Return _personNumber
        End Get
        Set(ByVal value As String)
            _personNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Assigns LegID 1, 2, 3 and so on in list order, so IDs stay consecutive after a removal or
    ''' after deserialization.
    ''' </summary>
    Private Sub OrderNumber()
        SyncLock SyncRoot
            Dim i As Integer = 1
            For Each leg As COrderOptionLeg In _options
                leg.SetLegID = i
                i += 1
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Later legs shift down and are renumbered; removing index 0 from legs with IDs 1, 2 and 3
    ''' leaves the remaining two with IDs 1 and 2.
    ''' </summary>
    Private Sub RemoveLeg(ByVal Index As Integer) Implements IOrderOpenOptionMultileg.RemoveLeg
        SyncLock SyncRoot
            _options.RemoveAt(Index)
            OrderNumber()
        End SyncLock
    End Sub

    Private Property RequestedPrice As Double? Implements IOrderOpenOptionMultileg.RequestedPrice
        Get
            Return _requestedPrice
        End Get
        Set(ByVal value As Double?)
            _requestedPrice = value
        End Set
    End Property

    Private Property Strategy As OptionStrategies Implements IOrderOpenOptionMultileg.Strategy
        Get
            Return _strategy
        End Get
        Set(ByVal value As OptionStrategies)
            _strategy = value
        End Set
    End Property

    Private Property Symbol As String Implements IOrderOpenOptionMultileg.Symbol
        Get
            Return _symbol
        End Get
        Set(ByVal value As String)
            _symbol = value
        End Set
    End Property

    Private Property TimeInForce As BridgeTraderTimeInForce Implements IOrderOpenOptionMultileg.TimeInForce
        Get
            Return _timeInForce
        End Get
        Set(ByVal value As BridgeTraderTimeInForce)
            _timeInForce = value
        End Set
    End Property
#End Region

#Region " IEnumerable interface "

    ''' <summary>
    ''' Yields the legs in list order, which is also LegID order.
    ''' </summary>
    Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _options.GetEnumerator
    End Function

#End Region

    ''' <summary>
    ''' Returns True when at least one leg has an execution result, and False when none do or there
    ''' are no legs. With three legs cntTotal is 2 and indexes 0 to 2 are checked; with none it is
    ''' -1 and the loop never runs. The loop keeps going after the first result it finds.
    ''' </summary>
    Friend Function ExecutionResult() As Boolean
        Dim cntExecuted, cntTotal As Integer
        Dim Returns As Boolean = False

        ' Count is read once while SyncRoot is held, so no leg is added or removed while the loop runs.
        SyncLock SyncRoot
            cntTotal = Count - 1
            cntExecuted = 0

            While cntExecuted <= cntTotal
                ' Item locks SyncRoot again; this thread already holds it, so the nested lock
                ' succeeds at once.
                If Not Item(cntExecuted).ExecutionResult Is Nothing Then
                    Returns = True
                End If
                cntExecuted += 1
            End While
        End SyncLock
        Return Returns
    End Function

    Public Property HedgeAmount As Integer Implements IOrderOpenOptionMultileg.HedgeAmount
        Get
            Return _hedgeAmount
        End Get
        Set(ByVal value As Integer)
            _hedgeAmount = value
        End Set
    End Property

    Public Property HedgeRate As Double Implements IOrderOpenOptionMultileg.HedgeRate
        Get
            Return _hedgeRate
        End Get
        Set(ByVal value As Double)
            _hedgeRate = value
        End Set
    End Property

    ''' <summary>
    ''' Callers can only read it; it is filled through SetHedgeResult.
    ''' </summary>
    Public ReadOnly Property HedgeResult As IOrderResult Implements IOrderOpenOptionMultileg.HedgeResult
        Get
            Return _hedgeResult
        End Get
    End Property

    Public Property HedgeBuyIndicator As BridgeTraderBuyIndicator? Implements IOrderOpenOptionMultileg.HedgeBuyIndicator
        Get
            Return _hedgeBuyIndicator
        End Get
        Set(ByVal value As BridgeTraderBuyIndicator?)
            _hedgeBuyIndicator = value
        End Set
    End Property
End Class
