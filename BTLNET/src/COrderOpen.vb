' Holds a request to open an order and maps each value to a JSON and data-contract key such as
' buyind, qty or symbol. Every value sits in a private field carrying the serialization
' attributes, and the matching properties are private and reachable only through IOrderOpen.
' Callers fill the order through the interface, while a serializer reads and writes the fields
' directly. Because the class opts in, only members marked DataMember are written, and
' EmitDefaultValue False drops a key whose field still holds its type's default. The two
' contingent legs are created lazily on first read.
Imports Newtonsoft.Json
Imports BridgeTraderInterfaces
Imports IxroLor
Imports System.Runtime.Serialization

<JsonObjectAttribute(MemberSerialization.OptIn), DataContract()> Public Class COrderOpen
    Inherits COrder
    Implements IOrderOpen

#Region "Properties"

    ''' <summary>
    ''' Defaults to Buy, so an order whose side is never set goes out as a buy. The converter writes
    ''' the enum name rather than its number, and JsonRequired makes deserialization fail when
    ''' buyind is absent.
    ''' </summary>
    <JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="buyind"), JsonRequiredAttribute()> Private m_buyIndicator As BridgeTraderBuyIndicator = BridgeTraderBuyIndicator.Buy
    Private Property BuyIndicator() As BridgeTraderInterfaces.BridgeTraderBuyIndicator Implements IOrderOpen.BuyIndicator
        Get
            BuyIndicator = m_buyIndicator
        End Get
        Set(ByVal Value As BridgeTraderInterfaces.BridgeTraderBuyIndicator)
            m_buyIndicator = Value
        End Set
    End Property


    ''' <summary>
    ''' Left Nothing unless set, and while it is Nothing the clerk_override key is omitted.
    ''' </summary>
    <DataMember(Name:="clerk_override", EmitDefaultValue:=False)> Private m_clerkOverride As String
    Private Property ClerkOverride() As String Implements IOrderOpen.ClerkOverride
        Get
            ClerkOverride = m_clerkOverride
        End Get
        Set(ByVal Value As String)
            m_clerkOverride = Value
        End Set
    End Property


    ''' <summary>
    ''' Nullable so that no override differs from an override of zero. Nothing omits the key, but
    ''' since the default of a nullable is Nothing, a set value of 0 is still written.
    ''' </summary>
    <DataMember(Name:="commission_override", EmitDefaultValue:=False)> Private m_commissionOverride As Nullable(Of Double) = Nothing
    Private Property CommissionOverride() As Nullable(Of Double) Implements IOrderOpen.CommissionOverride
        Get
            CommissionOverride = m_commissionOverride
        End Get
        Set(ByVal Value As Nullable(Of Double))
            m_commissionOverride = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored as the concrete COrderContingent. The setter accepts any IOrderContingent, so an
    ''' object of another implementing type fails the implicit conversion at run time.
    ''' </summary>
    <DataMember(Name:="cont_lim", EmitDefaultValue:=False)> Private m_contingentLimit As COrderContingent
    Private Property ContingentLimit() As IOrderContingent Implements IOrderOpen.ContingentLimit
        Get
            ' Any read creates an empty leg, which is then no longer Nothing, so cont_lim gets
            ' serialized even if nothing on it was filled in.
            If m_contingentLimit Is Nothing Then m_contingentLimit = New COrderContingent
            ContingentLimit = m_contingentLimit
        End Get
        Set(ByVal Value As IOrderContingent)
            m_contingentLimit = Value
        End Set
    End Property


    <DataMember(Name:="cont_stp", EmitDefaultValue:=False)> Private m_contingentStop As COrderContingent
    Private Property ContingentStop() As IOrderContingent Implements IOrderOpen.ContingentStop
        Get
            ' Same lazy creation as the limit leg: a mere read makes cont_stp appear in the
            ' output.
            If m_contingentStop Is Nothing Then m_contingentStop = New COrderContingent
            ContingentStop = m_contingentStop
        End Get
        Set(ByVal Value As IOrderContingent)
            m_contingentStop = Value
        End Set
    End Property

    ''' <summary>
    ''' Has no omit flag, so order_type is always written, as Market when never set.
    ''' </summary>
    <JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="order_type")> Private m_orderType As BridgeTraderOrderType = BridgeTraderOrderType.Market
    Private Property OrderType() As BridgeTraderInterfaces.BridgeTraderOrderType Implements IOrderOpen.OrderType
        Get
            OrderType = m_orderType
        End Get
        Set(ByVal Value As BridgeTraderInterfaces.BridgeTraderOrderType)
            m_orderType = Value
        End Set
    End Property


    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so the required key is still written when
    ''' unset.
    ''' </summary>
    <JsonRequiredAttribute(), DataMember(Name:="person_number")> Private m_personNumber As String = ""
    Private Property PersonNumber() As String Implements IOrderOpen.PersonNumber
        Get
            PersonNumber = m_personNumber
        End Get
        Set(ByVal Value As String)
            m_personNumber = Value
        End Set
    End Property


    ''' <summary>
    ''' Required and always written, so an unset quantity goes out as 0.
    ''' </summary>
    <JsonRequiredAttribute(), DataMember(Name:="qty")> Private m_quantity As Int32
    Private Property Quantity() As Integer Implements IOrderOpen.Quantity
        Get
            Quantity = m_quantity
        End Get
        Set(ByVal Value As Integer)
            m_quantity = Value
        End Set
    End Property


    <DataMember(Name:="requested_price", EmitDefaultValue:=False)> Private m_requestedPrice As Nullable(Of Double) = Nothing
    Private Property RequestedPrice() As Nullable(Of Double) Implements IOrderOpen.RequestedPrice
        Get
            RequestedPrice = m_requestedPrice
        End Get
        Set(ByVal Value As Nullable(Of Double))
            m_requestedPrice = Value
        End Set
    End Property

    <DataMember(Name:="requested_price_tolerance", EmitDefaultValue:=False)> Private m_requestedPriceTolerance As Nullable(Of Double) = Nothing
    Private Property RequestedPriceTolerance() As Nullable(Of Double) Implements IOrderOpen.RequestedPriceTolerance
        Get
            RequestedPriceTolerance = m_requestedPriceTolerance
        End Get
        Set(ByVal Value As Nullable(Of Double))
            m_requestedPriceTolerance = Value
        End Set
    End Property

    <JsonRequiredAttribute(), DataMember(Name:="symbol")> Private m_symbol As String = ""
    Private Property Symbol() As String Implements IOrderOpen.Symbol
        Get
            Symbol = m_symbol
        End Get
        Set(ByVal Value As String)
            m_symbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here yields the enum's zero member, and since defaults are not emitted, that member
    ''' never appears as time_in_force in the output.
    ''' </summary>
    <JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="time_in_force", EmitDefaultValue:=False)> Private m_timeInForce As BridgeTraderTimeInForce = Nothing
    Private Property TimeInForce() As BridgeTraderInterfaces.BridgeTraderTimeInForce Implements IOrderOpen.TimeInForce
        Get
            TimeInForce = m_timeInForce
        End Get
        Set(ByVal Value As BridgeTraderInterfaces.BridgeTraderTimeInForce)
            m_timeInForce = Value
        End Set
    End Property

    <DataMember(Name:="contract_size_override", EmitDefaultValue:=False)> Private m_contractSizeOverride As Nullable(Of Double) = Nothing
    Private Property ContractSizeOverride() As Nullable(Of Double) Implements IOrderOpen.ContractSizeOverride
        Get
            ContractSizeOverride = m_contractSizeOverride
        End Get
        Set(ByVal Value As Nullable(Of Double))
            m_contractSizeOverride = Value
        End Set
    End Property

#End Region

End Class
