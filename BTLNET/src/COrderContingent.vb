' One contingent leg: a requested price plus an optional time in force.
' COrder.PrepareForSerialization removes an open order's contingent leg whose time in force is
' still the enum default, so such a leg never reaches the output.
Imports BridgeTraderInterfaces

Imports Newtonsoft.Json
Imports System.Runtime.Serialization

<DataContract()> <JsonObject(MemberSerialization.OptIn)> Public Class COrderContingent
    Implements BridgeTraderInterfaces.IOrderContingent

    ''' <summary>
    ''' JsonRequired on a nullable type means Newtonsoft needs the key present with a non-null value
    ''' when reading.
    ''' </summary>
    <DataMember(Name:="requested_price"), JsonRequired> Private _requestedPrice As Double? = Nothing
    Private Property RequestedPrice As Double? Implements IOrderContingent.RequestedPrice
        Get
            Return _requestedPrice
        End Get

        Set(value As Double?)
            _requestedPrice = value
        End Set
    End Property

    <DataMember(Name:="time_in_force", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> Private _timeInForce As BridgeTraderTimeInForce = Nothing
    Private Property TimeInForce As BridgeTraderTimeInForce Implements IOrderContingent.TimeInForce
        Get
            Return _timeInForce
        End Get
        Set(value As BridgeTraderTimeInForce)
            _timeInForce = value
        End Set
    End Property
End Class
