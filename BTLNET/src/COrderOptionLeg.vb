' Holds one option leg of a multileg order: option type, strike, expiry and cut time, delta,
' volatility, side, quantity, an optional requested price and the execution result. Each of these
' is serialized under a fixed member name for both serializers. All values are exposed through
' IOrderOptionLeg, but LegID and the execution result are read-only there. They can only be
' changed through the Friend members SetLegID and SetExecutionResult.
Option Strict On
Option Explicit On 

Imports System.Runtime.Serialization
Imports System.Web
Imports Newtonsoft.Json
Imports BridgeTraderInterfaces

'''<summary>A leg of a multileg order.</summary>
<JsonObject(MemberSerialization.OptIn), DataContract()> _
 Public Class COrderOptionLeg
   Implements IOrderOptionLeg

   ''' <summary>
   ''' Set by the owning order to the leg's list position plus one; 0, meaning not yet numbered, is
   ''' left out of data-contract output.
   ''' </summary>
   <DataMember(Name:="legID", EmitDefaultValue:=False)> _
   Private _legID As Integer
   ''' <summary>
   ''' Json.NET input must carry option_type, expire_date, buyind and qty; the Put and Buy defaults
   ''' only apply to legs created in code.
   ''' </summary>
   <JsonRequired(), JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="option_type")> _
   Private _optionType As BridgeTraderOptionType = BridgeTraderOptionType.Put
   <DataMember(Name:="strike", EmitDefaultValue:=False)> _
   Private _strike As Double
   <JsonRequired(), DataMember(Name:="expire_date")> _
   Private _expireDate As Date
   <DataMember(Name:="cutoff", EmitDefaultValue:=False)> _
   Private _expireCuttime As String
   <DataMember(Name:="delta", EmitDefaultValue:=False)> _
   Private _delta As Double
   <DataMember(Name:="vol", EmitDefaultValue:=False)> _
   Private _volatility As Double
     <JsonRequired(), JsonConverter(GetType(Converters.StringEnumConverter)), DataMember(Name:="buyind")> _
     Private _buyIndicator As BridgeTraderBuyIndicator = BridgeTraderBuyIndicator.Buy
     <JsonRequired(), DataMember(Name:="qty")> _
     Private _quantity As Integer
     ''' <summary>
     ''' Nothing means no requested price, which is distinct from a price of zero, and is omitted
     ''' from output.
     ''' </summary>
     <DataMember(Name:="requested_price", EmitDefaultValue:=False)> _
   Private _requestedPrice As Double?
   ''' <summary>
   ''' Stays Nothing until SetExecutionResult is called; the multileg order's ExecutionResult check
   ''' tests this value.
   ''' </summary>
   <DataMember(Name:="results", EmitDefaultValue:=False)> _
    Private _executionResult As COrderResult

#Region " IOrderOptionLeg Interface Implementation "

     ''' <summary>
     ''' Being Private, these implementations are reachable only through IOrderOptionLeg.
     ''' </summary>
     Private Property BuyIndicator As BridgeTraderBuyIndicator Implements IOrderOptionLeg.BuyIndicator
         Get
             Return _buyIndicator
         End Get
         Set(ByVal value As BridgeTraderBuyIndicator)
             _buyIndicator = value
         End Set
     End Property

     Private Property Delta As Double Implements IOrderOptionLeg.Delta
       Get
         Return _delta
       End Get
       Set(ByVal value As Double)
         _delta = value
       End Set
     End Property

     Private ReadOnly Property ExecutionResult As IOrderResult Implements IOrderOptionLeg.ExecutionResult
         Get
             Return _executionResult
         End Get
     End Property
     ''' <summary>
     ''' CType throws InvalidCastException for an IOrderResult that is not a COrderResult.
     ''' </summary>
     Friend Sub SetExecutionResult(ByRef value As IOrderResult)
         _executionResult = CType(value, COrderResult)
     End Sub

     Private Property ExpireDate As Date Implements IOrderOptionLeg.ExpireDate
         Get
             Return _expireDate
         End Get
         Set(ByVal value As Date)
             _expireDate = value
         End Set
     End Property

     Private Property ExpireCuttime As String Implements IOrderOptionLeg.ExpireCuttime
         Get
             Return _expireCuttime
         End Get
         Set(ByVal value As String)
             _expireCuttime = value
         End Set
     End Property

     ''' <summary>
     ''' Friend and write-only, so only code in this assembly can renumber the leg;
     ''' COrderOpenOptionMultileg does so when legs are added, removed or loaded.
     ''' </summary>
     Friend WriteOnly Property SetLegID As Integer
         Set(ByVal value As Integer)
             _legID = value
         End Set
     End Property

     ''' <summary>
     ''' 0 until an owning order numbers the leg, and from 1 upward after that.
     ''' </summary>
     Private ReadOnly Property LegID As Integer Implements IOrderOptionLeg.LegID
         Get
             Return _legID
         End Get
     End Property

   Private Property OptionType As BridgeTraderOptionType Implements IOrderOptionLeg.OptionType
      Get
         Return _optionType
      End Get
      Set(ByVal value As BridgeTraderOptionType)
         _optionType = value
      End Set
   End Property

   Private Property Quantity As Integer Implements IOrderOptionLeg.Quantity
      Get
         Return _quantity
      End Get
      Set(ByVal value As Integer)
         _quantity = value
      End Set
   End Property

   Private Property RequestedPrice As Double? Implements IOrderOptionLeg.RequestedPrice
      Get
         Return _requestedPrice
      End Get
      Set(ByVal value As Double?)
         _requestedPrice = value
      End Set
   End Property

   Private Property Strike As Double Implements IOrderOptionLeg.Strike
      Get
         Return _strike
      End Get
      Set(ByVal value As Double)
         _strike = value
      End Set
   End Property

   Private Property Volatility As Double Implements IOrderOptionLeg.Volatility
      Get
         Return _volatility
      End Get
      Set(ByVal value As Double)
         _volatility = value
      End Set
   End Property

#End Region

End Class
