' Close request for an open order, layering optional overrides, quantity, price and tolerance,
' order type and time in force on top of COrder. Nullable members start as Nothing and are left
' out of the output while unset, so only the values a caller fills in are sent. Enum members are
' written by name through StringEnumConverter.
Imports BridgeTraderInterfaces
Imports Newtonsoft.Json
Imports System.Runtime.Serialization

<DataContract()> <JsonObject(MemberSerialization.OptIn)> Public Class COrderClose
    Inherits COrder
    Implements BridgeTraderInterfaces.IOrderClose


    ''' <summary>
    ''' Omitted from the output while Nothing.
    ''' </summary>
    <DataMember(Name:="clerk_override", EmitDefaultValue:=False)> Private _clerkOverride As String = Nothing
    Private Property ClerkOverride As String Implements IOrderClose.ClerkOverride
        Get
            Return _clerkOverride
        End Get
        Set(value As String)
            _clerkOverride = value
        End Set
    End Property

    <DataMember(Name:="commission_override", EmitDefaultValue:=False)> Private _commissionOverride As Double? = Nothing
    Private Property CommissionOverride As Double? Implements IOrderClose.CommissionOverride
        Get
            Return _commissionOverride
        End Get
        Set(value As Double?)
            _commissionOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Required in JSON; InitializeFields sets it to an empty string rather than Nothing.
    ''' </summary>
    <DataMember(Name:="open_transaction_number"), JsonRequired> Private _openTransactionNumber As String
    Private Property OpenTransactionNumber As String Implements IOrderClose.OpenTransactionNumber
        Get
            Return _openTransactionNumber
        End Get
        Set(value As String)
            _openTransactionNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to Stop_Close and, with no EmitDefaultValue:=False, is written even when left at
    ''' that default.
    ''' </summary>
    <DataMember(Name:="order_type"), JsonConverter(GetType(Converters.StringEnumConverter))> Private _orderType As BridgeTraderOrderType = BridgeTraderOrderType.Stop_Close
    Private Property OrderType As BridgeTraderOrderType Implements IOrderClose.OrderType
        Get
            Return _orderType
        End Get
        Set(value As BridgeTraderOrderType)
            _orderType = value
        End Set
    End Property


    ''' <summary>
    ''' Nullable so an unset quantity is omitted instead of being sent as zero.
    ''' </summary>
    <DataMember(Name:="qty", EmitDefaultValue:=False)> Private _quantity As Integer? = Nothing ' Order qty in 1000s i.e. 2000 = 2M
    Private Property Quantity As Integer? Implements IOrderClose.Quantity
        Get
            Return _quantity
        End Get
        Set(value As Integer?)
            _quantity = value
        End Set
    End Property

    <DataMember(Name:="requested_price", EmitDefaultValue:=False)> Private _requestedPrice As Double? = Nothing
    Private Property RequestedPrice As Double? Implements IOrderClose.RequestedPrice
        Get
            Return _requestedPrice
        End Get
        Set(value As Double?)
            _requestedPrice = value
        End Set
    End Property

    <DataMember(Name:="requested_price_tolerance", EmitDefaultValue:=False)> Private _requestedPriceTolerance As Double? = Nothing
    Private Property RequestedPriceTolerance As Double? Implements IOrderClose.RequestedPriceTolerance
        Get
            Return _requestedPriceTolerance
        End Get
        Set(value As Double?)
            _requestedPriceTolerance = value
        End Set
    End Property


    ''' <summary>
    ''' Nothing here means the enum's default member, which EmitDefaultValue:=False leaves out of
    ''' the output.
    ''' </summary>
    <DataMember(Name:="time_in_force", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> Private _timeInForce As BridgeTraderTimeInForce = Nothing
    Private Property TimeInForce As BridgeTraderTimeInForce Implements IOrderClose.TimeInForce
        Get
            Return _timeInForce
        End Get
        Set(value As BridgeTraderTimeInForce)
            _timeInForce = value
        End Set
    End Property

    Public Sub New()
        InitializeFields()
    End Sub

    ''' <summary>
    ''' Field initializers do not run during DataContract deserialization, so this restores the
    ''' empty transaction number both at construction and before members are read. COrder runs its
    ''' own private callback for its lock object.
    ''' </summary>
    Private Sub InitializeFields()
        _openTransactionNumber = ""
    End Sub

    <OnDeserializing()> Private Sub OnDeserializingMethod(context As StreamingContext)
        InitializeFields()
    End Sub


End Class
