' Data classes for order requests sent to BridgeTrader, each exposing its settings only through a
' BridgeTraderInterfaces interface while its private fields carry the wire names used in
' serialization. Each class is marked OptIn for Json.NET and is a DataContract, so only DataMember
' fields are written, under the Name given there, alongside whatever COrders itself marks.
' COrdersGroupClose extends COrdersClose, so a group close carries the close fields plus
' group_number. COrdersGroupOpen and COrdersIndependent derive straight from COrders and have none
' of the close fields.
Imports Newtonsoft.Json
Imports BridgeTraderInterfaces

' Represents a close order that is passed to BridgeTrader
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)> _
<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class COrdersClose
    Inherits COrders
    Implements IOrdersClose


    ''' <summary>
    ''' EmitDefaultValue False leaves clerk_override out of the output while it is Nothing, so the
    ''' key appears only after a value is set through IOrdersClose.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="clerk_override", EmitDefaultValue:=False)> _
    Private mstrClerkOverride As String = Nothing
    ''' <summary>
    ''' Nullable so that no commission_override key is written until one is assigned; an assigned 0
    ''' is still written, because the default of Double? is Nothing, not 0.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="commission_override", EmitDefaultValue:=False)> _
    Private mdblCommissionOverride As Double? = Nothing
    ''' <summary>
    ''' StringEnumConverter writes the enum member's name instead of its number; with no
    ''' EmitDefaultValue False, order_type is always written, as PerOrder unless changed.
    ''' </summary>
    <Global.Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))> _
    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="order_type")> _
    Private mOrderType As BridgeTraderOrderType = BridgeTraderOrderType.PerOrder
    ''' <summary>
    ''' Unlike order_type, time_in_force is dropped when it holds the enum's zero value, which need
    ''' not be the Day initializer.
    ''' </summary>
    <Global.Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))> _
    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="time_in_force", EmitDefaultValue:=False)> _
    Private mTimeInForce As BridgeTraderTimeInForce = BridgeTraderTimeInForce.Day

    ''' <summary>
    ''' Private members that implement interface members can be reached only through an interface
    ''' reference, so callers must go through IOrdersClose to read or set these values.
    ''' </summary>
    Private Property ClerkOverride() As String Implements IOrdersClose.ClerkOverride
        Get
            Return mstrClerkOverride
        End Get
        Set(ByVal value As String)
            mstrClerkOverride = value
        End Set
    End Property

    Private Property CommissionOverride() As System.Nullable(Of Double) Implements IOrdersClose.CommissionOverride
        Get
            Return mdblCommissionOverride
        End Get
        Set(ByVal value As System.Nullable(Of Double))
            mdblCommissionOverride = value
        End Set
    End Property

    Private Property OrderType() As BridgeTraderOrderType Implements IOrdersClose.OrderType
        Get
            Return mOrderType
        End Get
        Set(ByVal value As BridgeTraderOrderType)
            mOrderType = value
        End Set
    End Property

    Private Property TimeInForce() As BridgeTraderTimeInForce Implements IOrdersClose.TimeInForce
        Get
            Return mTimeInForce
        End Get
        Set(ByVal value As BridgeTraderTimeInForce)
            mTimeInForce = value
        End Set
    End Property

End Class

' Represents a group close order that is passed to BridgeTrader
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)> _
<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class COrdersGroupClose
    Inherits COrdersClose
    Implements IOrdersGroupClose

    ''' <summary>
    ''' There is no EmitDefaultValue False here, so group_number is not dropped for being Nothing
    ''' the way the close overrides are.
    ''' </summary>
    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="group_number")> _
    Private mstrGroupNumber As String

    Private Property GroupNumber() As String Implements IOrdersGroupClose.GroupNumber
        Get
            Return mstrGroupNumber
        End Get
        Set(ByVal value As String)
            mstrGroupNumber = value
        End Set
    End Property
End Class


' Represents a group open order that is passed to BridgeTrader
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)> _
<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class COrdersGroupOpen
    Inherits COrders
    Implements IOrdersGroupOpen

    <Global.System.Runtime.Serialization.DataMemberAttribute(Name:="group_number")> _
    Private mstrGroupNumber As String

    Private Property GroupNumber() As String Implements IOrdersGroupOpen.GroupNumber
        Get
            Return mstrGroupNumber
        End Get
        Set(ByVal value As String)
            mstrGroupNumber = value
        End Set
    End Property
End Class

' Represents an independent order that is passed to BridgeTrader
<JsonObject(MemberSerialization:=MemberSerialization.OptIn)> _
<Global.System.Runtime.Serialization.DataContractAttribute()> _
Public Class COrdersIndependent
    Inherits COrders
    Implements IOrdersIndependent

End Class
