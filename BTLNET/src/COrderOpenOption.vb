' Extends the open-order request with option terms (call or put, strike, expiry date and cutoff,
' delta, volatility) and an optional hedge leg, serialized in the same opt-in way as its base.
' Values sit in attributed private fields exposed as private properties through IOrderOpenOption.
' HedgeBuyIndicator is the exception: it is public and outside that interface. The hedge result
' can only be read through the interface and is stored through tmpSetHedgeResult.
Imports Newtonsoft.Json
Imports BridgeTraderInterfaces
Imports IxroLor
Imports System.Runtime.Serialization

<JsonObjectAttribute(MemberSerialization.OptIn), DataContract()> Public Class COrderOpenOption
    Inherits COrderOpen
    Implements IOrderOpenOption

#Region "Properties"

    ''' <summary>
    ''' Defaults to Call and is required, so an option whose type is never set is sent as a call.
    ''' </summary>
    <DataMember(Name:="option_type"), JsonRequiredAttribute(), JsonConverter(GetType(Converters.StringEnumConverter))> Private m_optionType As BridgeTraderOptionType = BridgeTraderOptionType.Call
    Private Property OptionType() As BridgeTraderInterfaces.BridgeTraderOptionType Implements IOrderOpenOption.OptionType
        Get
            OptionType = m_optionType
        End Get
        Set(ByVal Value As BridgeTraderInterfaces.BridgeTraderOptionType)
            m_optionType = Value
        End Set
    End Property

    ''' <summary>
    ''' A strike of 0 is the Double default and is left out of the output. The same holds for delta,
    ''' vol, hedge_amount and hedge_rate below.
    ''' </summary>
    <DataMember(Name:="strike", EmitDefaultValue:=False)> Private m_strike As Double
    Private Property Strike() As Double Implements IOrderOpenOption.Strike
        Get
            Strike = m_strike
        End Get
        Set(ByVal Value As Double)
            m_strike = Value
        End Set
    End Property

    ''' <summary>
    ''' Required and without an omit flag, so an unset date is written as the default Date value.
    ''' </summary>
    <JsonRequiredAttribute(), DataMember(Name:="expire_date")> Private m_expireDate As Date
    Private Property ExpireDate() As DateTime Implements IOrderOpenOption.ExpireDate
        Get
            ExpireDate = m_expireDate
        End Get
        Set(ByVal Value As DateTime)
            m_expireDate = Value
        End Set
    End Property

    <DataMember(Name:="cutoff", EmitDefaultValue:=False)> Private m_expireCuttime As String
    Private Property ExpireCuttime() As String Implements IOrderOpenOption.ExpireCuttime
        Get
            ExpireCuttime = m_expireCuttime
        End Get
        Set(ByVal Value As String)
            m_expireCuttime = Value
        End Set
    End Property

    <DataMember(Name:="delta", EmitDefaultValue:=False)> Private m_delta As Double
    Private Property Delta() As Double Implements IOrderOpenOption.Delta
        Get
            Delta = m_delta
        End Get
        Set(ByVal Value As Double)
            m_delta = Value
        End Set
    End Property

    <DataMember(Name:="vol", EmitDefaultValue:=False)> Private m_volatility As Double
    Private Property Volatility() As Double Implements IOrderOpenOption.Volatility
        Get
            Volatility = m_volatility
        End Get
        Set(ByVal Value As Double)
            m_volatility = Value
        End Set
    End Property

    ''' <summary>
    ''' The enum's zero member counts as the default, so it is omitted from hedge_type.
    ''' </summary>
    <DataMember(Name:="hedge_type", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> Private m_hedgeType As HedgeType
    Private Property HedgeType() As IxroLor.HedgeType Implements IOrderOpenOption.HedgeType
        Get
            HedgeType = m_hedgeType
        End Get
        Set(ByVal Value As IxroLor.HedgeType)
            m_hedgeType = Value
        End Set
    End Property

    <DataMember(Name:="hedge_amount", EmitDefaultValue:=False)> Private m_hedgeAmount As Integer
    Private Property HedgeAmount() As Integer Implements IOrderOpenOption.HedgeAmount
        Get
            HedgeAmount = m_hedgeAmount
        End Get
        Set(ByVal Value As Integer)
            m_hedgeAmount = Value
        End Set
    End Property

    <DataMember(Name:="hedge_rate", EmitDefaultValue:=False)> Private m_hedgeRate As Double
    Private Property HedgeRate() As Double Implements IOrderOpenOption.HedgeRate
        Get
            HedgeRate = m_hedgeRate
        End Get
        Set(ByVal Value As Double)
            m_hedgeRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so an unset hedge side omits the key while any assigned side is written. This
    ''' property is public and not part of IOrderOpenOption.
    ''' </summary>
    <DataMember(Name:="hedge_buyind", EmitDefaultValue:=False), JsonConverter(GetType(Converters.StringEnumConverter))> Private m_hedgeBuyIndicator As System.Nullable(Of BridgeTraderBuyIndicator) = Nothing
    Public Property HedgeBuyIndicator() As Nullable(Of BridgeTraderInterfaces.BridgeTraderBuyIndicator)
        Get
            HedgeBuyIndicator = m_hedgeBuyIndicator
        End Get
        Set(ByVal Value As Nullable(Of BridgeTraderInterfaces.BridgeTraderBuyIndicator))
            m_hedgeBuyIndicator = Value
        End Set
    End Property

    ''' <summary>
    ''' Held as the concrete COrderResult. Apart from deserialization, only tmpSetHedgeResult
    ''' assigns it, so until then it stays Nothing and hedge_result is omitted.
    ''' </summary>
    <DataMember(Name:="hedge_result", EmitDefaultValue:=False)> Private m_hedgeResult As COrderResult
    Private ReadOnly Property HedgeResult() As IOrderResult Implements IOrderOpenOption.HedgeResult
        Get
            HedgeResult = m_hedgeResult
        End Get
    End Property

    ''' <summary>
    ''' Assigns the IOrderResult to the COrderResult field, so the object must actually be a
    ''' COrderResult or the implicit conversion fails. ByRef has no effect here because r is never
    ''' reassigned.
    ''' </summary>
    Friend Sub tmpSetHedgeResult(ByRef r As IOrderResult)
        m_hedgeResult = r
    End Sub

#End Region

End Class
