' Holds the outcome of an order request sent to the trade server, filled either by JSON or
' data-contract deserialization or by walking an XML response. LoadXMLNode finds the
' BTRegistryKeys element and passes each child element's name and text to LoadXMLInner, which
' stores recognised values in the private fields. Those fields carry the wire names and are read
' back through the IOrderResult properties. SetExceptionMessage and SetClientOrderID change a
' result after it has been loaded.
Imports BridgeTraderInterfaces
Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports Newtonsoft.Json.Converters

''' <summary>
''' With opt-in member serialization, Json.NET writes only the fields marked DataMember. Those
''' marked emitdefaultvalue False are left out of the output while they hold zero, Nothing or their
''' type's default. Success code, success text and process indicator are always written.
''' </summary>
<JsonObject(memberserialization:=MemberSerialization.OptIn)> <DataContract()> Public Class COrderResult
    Implements IOrderResult


    <DataMember(name:="exception", emitdefaultvalue:=False)> Private _exception As String = Nothing
    <DataMember(name:="activity_success")> Private _success As Integer
    <DataMember(name:="activity_success_text")> Private _successText As String
    <DataMember(name:="transaction_number", emitdefaultvalue:=False)> Private _transactionNumber As Integer
    ''' <summary>
    ''' Nullable, so a missing price stays distinct from a price of zero until SettledPrice turns it
    ''' into 0.
    ''' </summary>
    <DataMember(name:="settled_price", emitdefaultvalue:=False)> Private _settledPrice As Double?
    <DataMember(name:="processedind")> <JsonConverter(GetType(StringEnumConverter))> Private _processedInd As BridgeTraderProcessIndicator
    <DataMember(name:="valid_strike", emitdefaultvalue:=False)> Private _strike As Integer
    <DataMember(name:="requested_min", emitdefaultvalue:=False)> Private _reqMin As Double
    <DataMember(name:="requested_max", emitdefaultvalue:=False)> Private _reqMax As Double
    <DataMember(name:="group_transaction_number", emitdefaultvalue:=False)> Private _groupTransactionNumber As Integer
    <DataMember(name:="decimal_places", emitdefaultvalue:=False)> Private _decimalPlaces As Integer
    <DataMember(name:="open_group_order_number", emitdefaultvalue:=False)> Private _openGroupOrderNumber As Integer
    <DataMember(name:="person_number", emitdefaultvalue:=False)> Private _personNumber As Integer
    <DataMember(name:="currency_symbol", emitdefaultvalue:=False)> Private _currency As String
    <DataMember(name:="open_order_number", emitdefaultvalue:=False)> Private _openOrderNumber As Integer
    <DataMember(name:="client_order_id", emitdefaultvalue:=False)> Private _clientOrderId As String
    <DataMember(name:="multileg_id", emitDefaultValue:=False)> Private _multilegId As String
    ''' <summary>
    ''' Starts at NONE for results built with New or loaded from XML that has no buyind element.
    ''' </summary>
    <DataMember(name:="buyind", emitDefaultValue:=False)> <JsonConverter(GetType(StringEnumConverter))> Private _buyInd As BridgeTraderBuyIndicator = BridgeTraderBuyIndicator.NONE
    <DataMember(name:="lp_name", emitdefaultvalue:=False)> Private _lpName As String
    <DataMember(name:="pb_name", emitdefaultvalue:=False)> Private _pbName As String
    Sub New()
        InitMe()
    End Sub

    Private Sub InitMe()
        _exception = Nothing
    End Sub

    ''' <summary>
    ''' Deserializers fill fields without running New, so this hook repeats InitMe before any
    ''' incoming values are applied.
    ''' </summary>
    <OnDeserializing> Private Sub OnDeserializing(s As StreamingContext)
        InitMe()
    End Sub


    Private ReadOnly Property ClientOrderID As String Implements IOrderResult.ClientOrderID
        Get
            Return _clientOrderId
        End Get
    End Property

    ''' <summary>
    ''' Accepts either the BTRegistryKeys element itself or a node that has it as a direct child.
    ''' For example, Response containing BTRegistryKeys containing activity_success with text 1 sets
    ''' _success to 1, and Success becomes True. If no such element is found, the exception text
    ''' includes the node's outer XML, or "(null)" when s is Nothing.
    ''' </summary>
    Friend Sub LoadXMLNode(s As Xml.XmlNode)
        Dim node As Xml.XmlNode = s
        Dim outerXml As String = "(null)"
        If s IsNot Nothing Then
            ' A bare name in SelectSingleNode searches direct children only, so a deeper
            ' BTRegistryKeys is not found.
            If s.Name <> "BTRegistryKeys" Then node = s.SelectSingleNode("BTRegistryKeys")
            outerXml = s.OuterXml
        End If
        If node Is Nothing Then Throw New Exception("Invalid response " & outerXml & ".")
        For Each i As Xml.XmlNode In node
            LoadXMLInner(i.Name, i.InnerText)
        Next
    End Sub

    ''' <summary>
    ''' Matches element names exactly and case-sensitively. A name with no Case leaves every field
    ''' unchanged, so extra elements in a response are ignored.
    ''' </summary>
    Friend Sub LoadXMLInner(s As String, x As String)
        Select Case s
            Case "activity_success"
                _success = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub
            Case "activity_success_text"
                _successText = x
                Exit Sub
            Case "transaction_number"
                _transactionNumber = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub
            Case "settled_price"
                ' A Nothing value clears the price, while any text, even unparsable text, goes
                ' through ParseDouble.
                If x IsNot Nothing Then
                    _settledPrice = modBridgeTraderHelper.ParseDouble(x, 0)
                Else
                    _settledPrice = Nothing
                End If
                Exit Sub

            Case "processedind"
                ' Unlike the other numeric fields, this uses CInt directly, so text that is not
                ' numeric raises a cast exception instead of going through the helper. The
                ' resulting integer is stored as the enum value.
                _processedInd = CInt(x)
                Exit Sub

            Case "requested_min"
                _reqMin = modBridgeTraderHelper.ParseDouble(x, 0)
                Exit Sub

            Case "requested_max"
                _reqMax = modBridgeTraderHelper.ParseDouble(x, 0)
                Exit Sub

            Case "group_transaction_number"
                _groupTransactionNumber = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub


            Case "valid_strike"
                _strike = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub

            Case "decimal_places"
                _decimalPlaces = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub

            Case "open_group_order_number"
                _openGroupOrderNumber = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub

            Case "person_number"
                _personNumber = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub

            Case "currency_symbol"
                _currency = x
                Exit Sub
            Case "open_order_number"
                _openOrderNumber = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub
            Case "client_order_id"
                _clientOrderId = x
                Exit Sub
            Case "multileg_id"
                ' In VB, comparing with "" is also true for Nothing, so both empty and missing
                ' text store Nothing and the field is omitted when serialized.
                If x = "" Then
                    _multilegId = Nothing 'can be null
                Else
                    _multilegId = x
                End If
                Exit Sub
            Case "buyind"
                ' Numeric text is parsed and stored as the enum value. For example, text "1"
                ' stores whichever member has value 1.
                _buyInd = modBridgeTraderHelper.ParseInteger(x, 0)
                Exit Sub
            Case "lp_name"
                ' Empty text does not overwrite a name already loaded.
                If Not String.IsNullOrEmpty(x) Then _lpName = x
                Exit Sub
            Case "pb_name"
                If Not String.IsNullOrEmpty(x) Then _pbName = x
                Exit Sub
        End Select
    End Sub

    Private ReadOnly Property DecimalPlaces As Integer Implements IOrderResult.DecimalPlaces
        Get
            Return _decimalPlaces
        End Get
    End Property

    ''' <summary>
    ''' The integer field is converted implicitly to String. An unset number therefore reads "0",
    ''' never Nothing. The same holds for the other number-as-string properties below.
    ''' </summary>
    Private ReadOnly Property GroupOpenTransactionNumber As String Implements IOrderResult.GroupOpenTransactionNumber
        Get
            Return _openGroupOrderNumber
        End Get
    End Property

    Private ReadOnly Property GroupTransactionNumber As String Implements IOrderResult.GroupTransactionNumber
        Get
            Return _groupTransactionNumber
        End Get
    End Property

    Private ReadOnly Property ProcessIndicator As BridgeTraderProcessIndicator Implements IOrderResult.ProcessIndicator
        Get
            Return _processedInd
        End Get
    End Property

    Private ReadOnly Property RequestedMaximumValue As Double Implements IOrderResult.RequestedMaximumValue
        Get
            Return _reqMax
        End Get
    End Property

    Private ReadOnly Property RequestedMinimumValue As Double Implements IOrderResult.RequestedMinimumValue
        Get
            Return _reqMin
        End Get
    End Property

    Private ReadOnly Property SettledPrice As Double Implements IOrderResult.SettledPrice
        Get
            ' A price of Nothing is reported as 0.
            Return _settledPrice.GetValueOrDefault(0)
        End Get
    End Property

    Private ReadOnly Property Success As Boolean Implements IOrderResult.Success
        Get
            ' Only code 1 counts as success. Any other code, such as 0 or 2, gives False, and
            ' SuccessCode still returns the raw value.
            If _success = 1 Then Return True
            Return False
        End Get
    End Property

    Private ReadOnly Property SuccessCode As Integer Implements IOrderResult.SuccessCode
        Get
            Return _success
        End Get
    End Property

    Private ReadOnly Property TransactionNumber As String Implements IOrderResult.TransactionNumber
        Get
            Return _transactionNumber
        End Get
    End Property

    Private ReadOnly Property ValidStrikeCode As Integer Implements IOrderResult.ValidStrikeCode
        Get
            Return _strike
        End Get
    End Property


    Private ReadOnly Property Currency As String Implements IOrderResult.Currency
        Get
            Return _currency
        End Get
    End Property

    Private ReadOnly Property PersonNumber As String Implements IOrderResult.PersonNumber
        Get
            Return _personNumber
        End Get
    End Property

    Private ReadOnly Property OpenOrderNumber As String Implements IOrderResult.OpenOrderNumber
        Get
            Return _openOrderNumber
        End Get
    End Property


    ''' <summary>
    ''' Any success text already loaded from the server is kept. The generic text is used only when
    ''' none exists, so ActivitySuccessText is not Nothing after an exception is recorded.
    ''' </summary>
    Public Sub SetExceptionMessage(message As String)
        _exception = message
        If _successText Is Nothing Then _successText = "Trade server exception"
    End Sub

    ''' <summary>
    ''' Overwrites any client_order_id read from the response or deserialized.
    ''' </summary>
    Friend Sub SetClientOrderID(s As String)
        _clientOrderId = s
    End Sub

    ReadOnly Property BuyIndicator As BridgeTraderBuyIndicator Implements IOrderResult.BuyIndicator
        Get
            Return _buyInd
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the response had an empty or missing multileg_id.
    ''' </summary>
    ReadOnly Property MultilegID As String Implements IOrderResult.MultilegID
        Get
            Return _multilegId
        End Get
    End Property
    ReadOnly Property ActivitySuccessText As String Implements IOrderResult.ActivitySuccessText
        Get
            Return _successText
        End Get
    End Property

    ReadOnly Property ExceptionMessage As String Implements IOrderResult.ExceptionMessage
        Get
            Return _exception
        End Get
    End Property

    ''' <summary>
    ''' Holds the last non-empty lp_name seen, or Nothing if none was loaded.
    ''' </summary>
    ReadOnly Property LiquidityProvider As String Implements IOrderResult.LiquidityProvider
        Get
            Return _lpName
        End Get
    End Property

    ReadOnly Property PrimeBroker As String Implements IOrderResult.PrimeBroker
        Get
            Return _pbName
        End Get
    End Property

End Class
