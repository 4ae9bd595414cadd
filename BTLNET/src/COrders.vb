' Holds a batch of trading orders for serialization and matches execution results from the trade
' server back onto those orders. Orders are added through the IOrders interface and serialized
' together with quote attributes and a batch GUID. Later, DeserializeResults parses a resultset
' XML, builds one result per result node through CreateIOrderResulFromXML, and attaches each
' result to the first order that matches it. Results that match no order are kept in the unknown
' results list, which ResetResults clears together with every order's execution result before a
' new round.
Imports System.Xml
Imports System.Runtime.Serialization
Imports BridgeTraderInterfaces
Imports IxroLor
Imports Newtonsoft.Json

<JsonObject(MemberSerialization:=MemberSerialization.OptIn), DataContract()> _
Public Class COrders
    Implements IOrders, IEnumerable

    ''' <summary>
    ''' Every item must be a COrder, because Serialize and ResetResults iterate the list typed as
    ''' COrder and would throw InvalidCastException on any other IOrder.
    ''' </summary>
    <DataMember(Name:="orders")> Private _Msgs As List(Of IOrder)
    ''' <summary>
    ''' Stays Nothing until the first unmatched result arrives, so readers of UnknownResults must
    ''' handle Nothing as well as an empty list.
    ''' </summary>
    <DataMember(Name:="unknown_exceptions", EmitDefaultValue:=False)> Private _unknownResults As List(Of IOrderResult)
    ''' <summary>
    ''' Identifies the whole batch; a new GUID is generated on construction and before
    ''' deserialization, and can be replaced with ResetClientOrdersId.
    ''' </summary>
    <DataMember(Name:="clientordersid", EmitDefaultValue:=False)> Private _ClientOrdersID As System.Guid
    <DataMember(Name:="quoteattributes", EmitDefaultValue:=False)> Private _QuoteAttributes As quoteAttributes
    <DataMember(Name:="perfstart", EmitDefaultValue:=False)> Public PerformanceStart As DateTime
    <DataMember(Name:="perflabel", EmitDefaultValue:=False)> Public PerformanceLabel As String

    ''' <summary>
    ''' Compared by exact text in CreateIOrderResulFromXML to mark a result's status as "noresult",
    ''' so changing this text changes that detection.
    ''' </summary>
    Private ReadOnly _noResultsMessage As String = "No result data returned."

    ''' <summary>
    ''' Builds a short label for timing logs: with one order it names the concrete order type, with
    ''' several it names the derived collection type plus the count, and in any other case it
    ''' returns an empty string.
    ''' </summary>
    Public ReadOnly Property PerformanceVariable As String
        Get
            Dim s As String = ""

            If _Msgs.Count = 0 Then
                s &= "no orders"
            ElseIf _Msgs.Count = 1 Then
                If TypeOf Me._Msgs(0) Is COrderOpenSpot Then
                    s &= "spot " & DirectCast(Me._Msgs(0), IOrderOpenSpot).OrderType.ToString
                ElseIf TypeOf Me._Msgs(0) Is COrderOpenOption Then
                    Dim o As IOrderOpenOption = CType(Me._Msgs(0), IOrderOpenOption)
                    s &= "option open " & o.OrderType.ToString
                ElseIf TypeOf Me._Msgs(0) Is COrderClose Then
                    Dim o As IOrderClose = CType(Me._Msgs(0), IOrderClose)
                    s &= "option close " & o.OrderType.ToString
                ElseIf TypeOf Me._Msgs(0) Is COrderCancel Then
                    s &= "spot cancel"
                End If
            ElseIf TypeOf Me Is COrdersIndependent Then
                s &= "indep options " & _Msgs.Count
            ElseIf TypeOf Me Is COrdersGroupOpen Then
                s &= "open options/spot " & _Msgs.Count
            ElseIf TypeOf Me Is COrdersGroupClose Then
                s &= "close options " & _Msgs.Count
            ElseIf TypeOf Me Is COrdersClose Then
                s &= "close " & _Msgs.Count
            End If

            Return s
        End Get
    End Property

    Public Sub New()
        Call InitVariables()
    End Sub

    ''' <summary>
    ''' Shared by the constructor and the deserialization callback, so both start from an empty
    ''' order list, no unknown results and a fresh batch GUID.
    ''' </summary>
    Private Sub InitVariables()
        _unknownResults = Nothing
        _Msgs = New List(Of IOrder)
        Call SetQuoteAttributes(0, "", 0, "", Guid.Empty, QuoteStatus.Unknown, #1/1/1900#, False, "", Nothing)
        _ClientOrdersID = System.Guid.NewGuid
        _QuoteAttributes = Nothing
    End Sub

    ''' <summary>
    ''' Serializers that build objects without running the constructor still reach InitVariables
    ''' through this callback, so _Msgs exists before the "orders" member is filled.
    ''' </summary>
    <OnDeserializing()> _
    Private Sub InitVariables(ByVal s As StreamingContext)
        Call InitVariables()
    End Sub

    Private Sub Add(ByVal Order As IOrder) Implements IOrders.Add
        _Msgs.Add(Order)
    End Sub

    Private ReadOnly Property Count As Integer Implements IOrders.Count
        Get
            Return _Msgs.Count
        End Get
    End Property

    Public ReadOnly Property Item(ByVal Index As Integer) As IOrder Implements IOrders.Item
        Get
            Return _Msgs.Item(Index)
        End Get
    End Property

    ''' <summary>
    ''' Each child order is serialized first and that output is discarded; the batch itself is then
    ''' serialized with the known order types so the polymorphic list round-trips.
    ''' </summary>
    Public Function Serialize(ByVal useXML As Boolean) As String
        For Each Order As COrder In _Msgs
            Call Order.Serialize(useXML)
        Next

        Return modBridgeTraderHelper.SerializeWithKnownTypes(Me, GetType(COrders), modBridgeTraderHelper.GetOrderTypes(), useXML)
    End Function

    ''' <summary>
    ''' Returns a new deserialized object and leaves this instance unchanged.
    ''' </summary>
    Public Function Deserialize(ByVal str As String) As Object
        Return CType(modBridgeTraderHelper.DeserializeDataContract(str, GetType(COrders), modBridgeTraderHelper.GetOrderTypes()), IOrders)
    End Function

    Public Sub AddToUnknownResults(ByRef orderResult As BridgeTraderInterfaces.IOrderResult)
        If _unknownResults Is Nothing Then _unknownResults = New List(Of IOrderResult)
        _unknownResults.Add(orderResult)
    End Sub

    ''' <summary>
    ''' When forHedge is True, results are attached as hedge results rather than execution results.
    ''' A passed-in orderException is copied into every result's exception message.
    ''' </summary>
    Public Sub DeserializeResults(ByVal strResultXML As String, _
                                  ByVal orderException As System.Exception, _
                                  ByVal forHedge As Boolean) _
    Implements IOrders.DeserializeResults

        Dim doc As New XmlDocument
        Dim lst As XmlNodeList = Nothing
        Dim X As Integer
        Dim J As Integer
        Dim Y As Integer
        Dim node As XmlNode
        Dim orderResult As IOrderResult
        Dim wasFound As Boolean
        Dim ord As IOrder
        Dim leg As IOrderOptionLeg
        Dim legResult As IOrderResult
        Dim innerEx As Exception

        ' Parse failures are not rethrown; they become an "Invalid result data." exception that
        ' wraps either the caller's exception or the parse error, so the loop below still produces
        ' a result.
        Try
            If Not String.IsNullOrEmpty(strResultXML) Then
                doc.XmlResolver = Nothing
                doc.LoadXml(strResultXML)
                lst = doc.SelectNodes("resultset/result")
                If lst Is Nothing OrElse lst.Count = 0 Then
                    orderException = New System.Exception("No results found.", orderException)
                End If
            ElseIf orderException Is Nothing Then
                orderException = New System.Exception(_noResultsMessage, orderException)
            End If
        Catch ex As Exception
            innerEx = ex
            If orderException IsNot Nothing Then
                innerEx = orderException
            End If
            orderException = New System.Exception("Invalid result data.", innerEx)
        End Try

        ' At least one pass always runs, so an empty or invalid response still yields a single
        ' result that carries the error message. For example, an empty string with no exception
        ' gives one result marked "noresult".
        X = 1
        If lst IsNot Nothing AndAlso lst.Count > 0 Then
            X = lst.Count
        End If

        For J = 0 To X - 1
            node = Nothing
            ' With no parsed nodes, node stays Nothing and the result is built from orderException
            ' alone.
            If lst IsNot Nothing AndAlso J < lst.Count Then
                node = lst(J)
            End If

            ' orderException is passed ByRef, so an exception created inside
            ' CreateIOrderResulFromXML is kept for the remaining results of this call.
            orderResult = Me.CreateIOrderResulFromXML(node, orderException)

            wasFound = False

            For Each ord In Me._Msgs
                ' Matching depends on the collection type. Close batches match close orders on the
                ' open transaction number and cancel orders on the transaction number. Group opens
                ' match on person number. All other batches match on client order ID.
                If Not forHedge Then
                    If TypeOf Me Is IOrdersClose Then
                        If TypeOf ord Is IOrderClose Then
                            If DirectCast(ord, IOrderClose).OpenTransactionNumber = orderResult.OpenOrderNumber Then
                                wasFound = True
                            End If
                        ElseIf TypeOf ord Is IOrderCancel Then
                            If DirectCast(ord, IOrderCancel).OpenTransactionNumber = orderResult.TransactionNumber Then
                                wasFound = True
                            End If
                        End If
                    ElseIf TypeOf Me Is IOrdersGroupOpen Then
                        ' Every order in a group open batch must implement IOrderOpen, or this
                        ' cast throws.
                        If DirectCast(ord, IOrderOpen).PersonNumber = orderResult.PersonNumber Then
                            wasFound = True
                        End If
                    ElseIf String.IsNullOrEmpty(orderResult.ClientOrderID) Then
                        If ord.ExecutionResult Is Nothing Then
                            wasFound = True
                        ElseIf TypeOf ord Is IOrderOpenOptionMultileg AndAlso _
                          DirectCast(ord, COrderOpenOptionMultileg).HasLegWithoutResult() Then
                            wasFound = True
                        End If
                    ElseIf ord.ClientOrderID = orderResult.ClientOrderID Then
                        wasFound = True
                    End If
                Else
                    ' In hedge mode the result goes to the first hedged single-leg or multileg
                    ' option order whose hedge result is still empty.
                    If TypeOf ord Is IOrderOpenOption AndAlso _
                      DirectCast(ord, IOrderOpenOption).HedgeType <> HedgeType.None Then
                        If DirectCast(ord, IOrderOpenOption).HedgeResult Is Nothing Then
                            wasFound = True
                        End If
                    ElseIf TypeOf ord Is IOrderOpenOptionMultileg AndAlso _
                      DirectCast(ord, IOrderOpenOptionMultileg).HedgeType <> HedgeType.None Then
                        If DirectCast(ord, IOrderOpenOptionMultileg).HedgeResult Is Nothing Then
                            wasFound = True
                        End If
                    End If
                End If

                If wasFound Then
                    If Not forHedge Then
                        DirectCast(ord, COrder).SetExecutionResult(orderResult)
                        If TypeOf ord Is IOrderOpenOptionMultileg Then
                            ' A second result object is built from the same node so the leg
                            ' receives its own copy, while the order's result is marked as a
                            ' pending multileg result.
                            legResult = Me.CreateIOrderResulFromXML(node, orderException)
                            DirectCast(ord.ExecutionResult, COrderResult).LoadXMLInner("legresult", Nothing)
                            DirectCast(ord.ExecutionResult, COrderResult).LoadXMLInner("multileg", "Yes")
                            DirectCast(ord.ExecutionResult, COrderResult).LoadXMLInner("legstatus", "pending")
                            ' Only the first leg that has no execution result receives the copy,
                            ' so successive results fill the legs in order.
                            For Y = 0 To DirectCast(ord, IOrderOpenOptionMultileg).Count - 1
                                leg = DirectCast(ord, IOrderOpenOptionMultileg)(Y)
                                If leg.ExecutionResult Is Nothing Then
                                    DirectCast(leg, COrderOptionLeg).SetExecutionResult(legResult)
                                    Exit For
                                End If
                            Next
                        End If
                    ElseIf TypeOf ord Is IOrderOpenOption Then
                        DirectCast(ord, COrderOpenOption).tmpSetHedgeResult(orderResult)
                    ElseIf TypeOf ord Is IOrderOpenOptionMultileg Then
                        DirectCast(ord, COrderOpenOptionMultileg).SetHedgeResult(orderResult)
                    End If
                    ' Each result is attached to at most one order; the first match wins.
                    Exit For
                End If
            Next

            ' For example, if the response holds three result nodes with client order IDs and only
            ' two of those IDs exist in _Msgs, the third result lands in the unknown results list.
            If Not wasFound Then
                Call AddToUnknownResults(orderResult)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Always returns a new result object. Load errors and the batch exception are written into its
    ''' exception message instead of being thrown.
    ''' </summary>
    Private Function CreateIOrderResulFromXML(ByRef node As XmlNode, ByRef orderException As Exception) As IOrderResult
        Dim result As IOrderResult = New COrderResult
        Dim e As Exception = Nothing

        If Not node Is Nothing Then
            Try
                DirectCast(result, COrderResult).LoadXMLNode(node)
            Catch ex As Exception
                e = ex
            End Try
        Else
            ' A missing node with no exception is reported as a non-existent order, and because
            ' this parameter is ByRef the caller's variable receives that exception too.
            If orderException Is Nothing Then
                orderException = New Exception("Order does not exist.")
            End If
        End If

        ' The batch exception message is set first and any load error is set after it.
        If Not e Is Nothing Or Not orderException Is Nothing Then
            If Not orderException Is Nothing Then
                Call DirectCast(result, COrderResult).SetExceptionMessage(orderException.Message)
            End If

            If Not e Is Nothing Then
                Call DirectCast(result, COrderResult).SetExceptionMessage("Invalid result: " & e.Message)
            End If
        End If

        If Not orderException Is Nothing AndAlso orderException.Message = _noResultsMessage Then
            DirectCast(result, COrderResult).LoadXMLInner("status", "noresult")
        ElseIf result.OpenOrderNumber = result.TransactionNumber Then
            DirectCast(result, COrderResult).LoadXMLInner("opening", "Yes")
        End If

        Return result

    End Function

    Private Function IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return _Msgs.GetEnumerator
    End Function

    Private ReadOnly Property UnknownResults() As List(Of IOrderResult) _
    Implements IOrders.UnknownResults
        Get
            Return Me._unknownResults
        End Get
    End Property

    Private ReadOnly Property ClientOrdersID() As Guid _
    Implements IOrders.ClientOrdersID
        Get
            Return _ClientOrdersID
        End Get
    End Property

    Private ReadOnly Property IOrders_QuoteAttributes As quoteAttributes Implements IOrders.QuoteAttributes
        Get
            Return Me._QuoteAttributes
        End Get
    End Property

    ''' <summary>
    ''' Hedge is declared ByRef but is only read, and the reference is stored as given.
    ''' </summary>
    Public Sub SetQuoteAttributes(ByVal feedID As Integer, _
                                  ByVal feedName As String, _
                                  ByVal lpID As Integer, _
                                  ByVal lpName As String, _
                                  ByVal QuoteIdentifier As System.Guid, _
                                  ByVal Status As QuoteStatus, _
                                  ByVal validUntil As Date, _
                                  ByVal tradeable As Boolean, _
                                  ByVal StatusText As String, ByRef Hedge As ILPHedgeQuote)

        Me._QuoteAttributes.feedID = feedID
        Me._QuoteAttributes.feedName = feedName
        Me._QuoteAttributes.lpID = lpID
        Me._QuoteAttributes.lpName = lpName
        Me._QuoteAttributes.QuoteIdentifier = QuoteIdentifier
        Me._QuoteAttributes.Status = Status
        Me._QuoteAttributes.validUntil = validUntil
        Me._QuoteAttributes.Tradeable = tradeable
        Me._QuoteAttributes.StatusText = StatusText
        Me._QuoteAttributes.Hedge = Hedge
    End Sub

    Private Sub RemoveAt(ByVal index As Integer) Implements IOrders.RemoveAt
        Me._Msgs.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Clears both the unknown results and each order's execution result, so a later
    ''' DeserializeResults call matches against empty orders again.
    ''' </summary>
    Private Sub ResetResults() Implements IOrders.ResetResults
        Me._unknownResults = Nothing
        For Each ord As COrder In _Msgs
            ord.ClearExecutionResult()
        Next
    End Sub

    Public Sub ResetClientOrdersId()
        Me._ClientOrdersID = System.Guid.NewGuid
    End Sub

End Class
