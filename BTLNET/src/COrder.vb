' Base order that Newtonsoft and DataContract serialization both map through explicit member
' names, carrying the client order ID, extra key/value data, an optional manual date and the
' execution result. Serialize first calls PrepareForSerialization, which prunes empty extra data
' and unset contingent legs on this instance so they are left out of the JSON. Deserialize builds
' a fresh COrder from the helper's list of order types and leaves this instance untouched. The
' lock object _id is not serialized, so it is recreated both in the constructor and before
' deserialization.
Imports BridgeTraderInterfaces

Imports Newtonsoft.Json
Imports System.Runtime.Serialization

<DataContract()> <JsonObject(MemberSerialization.OptIn)> Public Class COrder
    Implements BridgeTraderInterfaces.IOrder

    <DataMember(Name:="results", EmitDefaultValue:=False)> Private _results As COrderResult
    Private ReadOnly Property ExecutionResult As IOrderResult Implements IOrder.ExecutionResult
        Get
            Return _results
        End Get
    End Property

    ''' <summary>
    ''' Lock object for ClientOrderID; it must be non-null before either accessor runs.
    ''' </summary>
    Private _id As Object
    <DataMember(Name:="client_order_id", EmitDefaultValue:=False)> Private _clientOrderID As String
    Private Property ClientOrderID As String Implements IOrder.ClientOrderID
        Get
            SyncLock _id
                Return _clientOrderID
            End SyncLock
        End Get
        Set(value As String)
            SyncLock _id
                _clientOrderID = value
            End SyncLock
        End Set
    End Property

    <DataMember(Name:="extradata", EmitDefaultValue:=False)> Private _extraData As Dictionary(Of String, String) = Nothing
    <JsonIgnore()> Public ReadOnly Property ExtraData As Dictionary(Of String, String) Implements IOrder.ExtraData
        Get
            ' Created on first read so callers can add entries without a null check.
            If _extraData Is Nothing Then
                _extraData = New Dictionary(Of String, String)
            End If
            Return _extraData
        End Get
    End Property

    <DataMember(Name:="manual_date", EmitDefaultValue:=False)> Private _manualDate As Date?
    Public Property ManualDate As Date?
        Get
            Return _manualDate
        End Get
        Set(value As Date?)
            _manualDate = value
        End Set
    End Property

    Public Sub New()
        InitializeFields()
    End Sub

    Private Sub InitializeFields()
        _id = New Object
    End Sub

    ''' <summary>
    ''' DataContract deserialization does not run constructors, so without this callback _id would
    ''' be Nothing and SyncLock would throw.
    ''' </summary>
    <OnDeserializing()> Private Sub OnDeserializingMethod(context As StreamingContext)
        InitializeFields()
    End Sub

    Friend Sub SetExecutionResult(ByRef result As IOrderResult)
        ' Only COrderResult instances are accepted; any other IOrderResult implementation fails
        ' the cast.
        _results = CType(result, COrderResult)
    End Sub

    Friend Sub ClearExecutionResult()
        _results = Nothing
    End Sub

    Friend Sub PrepareForSerialization()
        Dim openOrder As IOrderOpen

        If _extraData IsNot Nothing AndAlso _extraData.Count = 0 Then
            _extraData = Nothing
        End If

        If TypeOf Me Is IOrderOpen Then
            openOrder = CType(Me, IOrderOpen)
            ' Comparing an enum to Nothing tests for its default value, so a leg whose time in
            ' force was never set is dropped.
            If openOrder.ContingentLimit.TimeInForce = Nothing Then
                openOrder.ContingentLimit = Nothing
            End If
            If openOrder.ContingentStop.TimeInForce = Nothing Then
                openOrder.ContingentStop = Nothing
            End If
        End If
    End Sub

    Friend Function Serialize(formatted As Boolean) As String
        PrepareForSerialization()
        Return modBridgeTraderHelper.SerializeWithKnownTypes(Me, GetType(COrder), modBridgeTraderHelper.GetOrderTypes(), formatted)
    End Function

    Friend Function Deserialize(json As String) As Object
        Return CType(modBridgeTraderHelper.DeserializeDataContract(json, GetType(COrder), modBridgeTraderHelper.GetOrderTypes()), COrder)
    End Function
End Class
