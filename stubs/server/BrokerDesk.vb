' Stands in for the broker's back end, which cannot be had: its order desk, which executes the
' client's orders against the positions, and its liquidity providers' quotes.

''' <summary>One order as the desk understood it, from a remoting batch or from the HTTP order request.</summary>
Public Class BrokerOrder
    ''' <summary>open, close or cancel.</summary>
    Public Kind As String = "open"
    Public Person As String
    Public Symbol As String
    Public Buy As Boolean = True
    Public Quantity As Double?
    Public PositionType As Integer = BridgeTraderPositionType.MarketDay
    Public Price As Double?
    Public IsOption As Boolean
    Public Put As Boolean
    Public Strike As Double?
    Public Expiry As Date?
    ''' <summary>A close's position or a cancel's order.</summary>
    Public Number As String
    Public ClientOrderID As String
    ''' <summary>The failure code the order is refused with before it is tried, else 0.</summary>
    Public Refusal As Integer
    Public LegID As String
    Public Group As String
    Public StopPrice As Double?
    Public LimitPrice As Double?
    Public Commission As Double?
    ''' <summary>The liquidity provider whose quote fills the order.</summary>
    Public LP As XElement

    Public Function Copy() As BrokerOrder
        Return DirectCast(MemberwiseClone(), BrokerOrder)
    End Function
End Class

''' <summary>An order the desk refuses, with its failure code.</summary>
Public Class BrokerRefusal
    Inherits Exception
    Public ReadOnly Code As Integer
    Public Sub New(ByVal code As Integer)
        MyBase.New(BrokerDesk.CodeText(code))
        Me.Code = code
    End Sub
End Class

''' <summary>
''' The order desk. An open order fills at the market (a buy at the ask, a sell at the bid), at
''' its liquidity provider's quote, or, for options, at the premium asked; a limit or stop order
''' waits until the market reaches its price. A close takes all or part of a filled position at
''' the market and books the profit to the account's balance; a cancel withdraws a waiting order
''' or a position's stop or limit. Each order is refused on its own with a failure code: a person
''' the session may not trade for, an unknown product, a quantity out of range, a missing price,
''' an unknown order, a quote no longer valid or an order type the desk does not take.
''' </summary>
Public Class BrokerDesk
    Public Const Executed As Integer = 1
    Public Const NotAllowed As Integer = 51
    Public Const UnknownProduct As Integer = 52
    Public Const QuantityOutOfRange As Integer = 53
    Public Const PriceMissing As Integer = 54
    Public Const NoSuchOrder As Integer = 55
    Public Const QuoteNotValid As Integer = 56
    Public Const NotAccepted As Integer = 57

    Private Class LPQuote
        Public Session As BrokerSession
        Public Request As Guid
        Public LP As XElement
        Public Prices As New List(Of Double?)
        Public ValidUntil As Date
        Public Cancelled As Boolean
    End Class

    Private ReadOnly _data As BrokerData
    Private ReadOnly _quotes As New Dictionary(Of Guid, LPQuote)

    ''' <summary>The rows an execution made or changed (copies), raised outside the data's lock.</summary>
    Public Event Deals(ByVal rows As List(Of XElement))

    Public Sub New(ByVal data As BrokerData)
        _data = data
    End Sub

    Public Shared Function CodeText(ByVal code As Integer) As String
        Select Case code
            Case Executed : Return "Executed"
            Case NotAllowed : Return "Not allowed for this person"
            Case UnknownProduct : Return "Unknown product"
            Case QuantityOutOfRange : Return "Quantity out of range"
            Case PriceMissing : Return "Price missing"
            Case NoSuchOrder : Return "No such open order"
            Case QuoteNotValid : Return "Quote no longer valid"
            Case Else : Return "Order type not accepted"
        End Select
    End Function

#Region "Requests"
    ''' <summary>The orders of a remoting batch; a multi-leg option gives one order per leg.</summary>
    Public Shared Function FromBatch(ByVal orders As IOrders) As List(Of BrokerOrder)
        Dim list As New List(Of BrokerOrder)
        For i As Integer = 0 To orders.Count - 1
            Dim order As IOrder = orders(i)
            Dim o As New BrokerOrder With {.ClientOrderID = order.ClientOrderID}
            If TypeOf orders Is IOrdersGroupOpen Then o.Group = DirectCast(orders, IOrdersGroupOpen).GroupNumber
            If TypeOf order Is IOrderOpenOptionMultileg Then
                Dim multi As IOrderOpenOptionMultileg = DirectCast(order, IOrderOpenOptionMultileg)
                For j As Integer = 0 To multi.Count - 1
                    Dim leg As IOrderOptionLeg = multi(j)
                    list.Add(New BrokerOrder With {.ClientOrderID = order.ClientOrderID, .LegID = CStr(leg.LegID), .Person = multi.PersonNumber, .Symbol = multi.Symbol,
                                                   .PositionType = PositionType(multi.OrderType, multi.TimeInForce), .Buy = leg.BuyIndicator = BridgeTraderBuyIndicator.Buy,
                                                   .Quantity = leg.Quantity, .Price = leg.RequestedPrice, .IsOption = True, .Put = leg.OptionType = BridgeTraderOptionType.Put,
                                                   .Strike = leg.Strike, .Expiry = leg.ExpireDate, .Commission = multi.CommissionOverride})
                Next
                Continue For
            ElseIf TypeOf order Is IOrderOpen Then
                Dim open As IOrderOpen = DirectCast(order, IOrderOpen)
                o.Person = open.PersonNumber : o.Symbol = open.Symbol : o.Buy = open.BuyIndicator = BridgeTraderBuyIndicator.Buy
                o.Quantity = open.Quantity : o.PositionType = PositionType(open.OrderType, open.TimeInForce) : o.Price = open.RequestedPrice
                o.Commission = open.CommissionOverride
                If open.ContingentStop IsNot Nothing AndAlso open.ContingentStop.TimeInForce <> 0 Then o.StopPrice = open.ContingentStop.RequestedPrice
                If open.ContingentLimit IsNot Nothing AndAlso open.ContingentLimit.TimeInForce <> 0 Then o.LimitPrice = open.ContingentLimit.RequestedPrice
                If TypeOf order Is IOrderOpenOption Then
                    Dim opt As IOrderOpenOption = DirectCast(order, IOrderOpenOption)
                    o.IsOption = True : o.Put = opt.OptionType = BridgeTraderOptionType.Put : o.Strike = opt.Strike : o.Expiry = opt.ExpireDate
                End If
            ElseIf TypeOf order Is IOrderClose Then
                Dim close As IOrderClose = DirectCast(order, IOrderClose)
                o.Kind = "close" : o.Number = close.OpenTransactionNumber : o.Price = close.RequestedPrice : o.Commission = close.CommissionOverride
                If close.Quantity.HasValue Then o.Quantity = close.Quantity.Value
            ElseIf TypeOf order Is IOrderCancel Then
                o.Kind = "cancel" : o.Number = DirectCast(order, IOrderCancel).OpenTransactionNumber
            Else
                o.PositionType = 0
            End If
            list.Add(o)
        Next
        Return list
    End Function

    ''' <summary>The position type code of an order type and time in force; 0 for a pair that has none.</summary>
    Private Shared Function PositionType(ByVal orderType As BridgeTraderOrderType, ByVal timeInForce As BridgeTraderTimeInForce) As Integer
        Try
            Return CInt(modBridgeTraderHelper.gpt(orderType, timeInForce))
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The orders of the client's HTTP order request and its session id. The request is "[" and the
    ''' session id, then "Key":value pairs, unencoded: an open order (Symbol, with group Members
    ''' "person,quantity"), a close batch ({"OpenTransactionNumber":…} items and Members to cancel),
    ''' a single close, or a cancel ("OrderType":"Cancel"). A value that does not parse stays unset.
    ''' </summary>
    Public Shared Function FromRequest(ByVal text As String, ByRef sessionId As String) As List(Of BrokerOrder)
        Dim start As Integer = text.IndexOf("["c)
        Dim comma As Integer = text.IndexOf(","c, start + 1)
        sessionId = text.Substring(start + 1, If(comma < 0, text.Length, comma) - start - 1)
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(text, """(\w+)"":(""([^""\r\n]*)|[^"",}\r\n]*)")
            Dim value As String = If(m.Groups(3).Success, m.Groups(3).Value, m.Groups(2).Value)
            If m.Groups(1).Value <> "Member" Then value = value.Split(","c, "}"c)(0)
            pairs.Add(New KeyValuePair(Of String, String)(m.Groups(1).Value, value.Trim(","c)))
        Next
        Dim first As New Dictionary(Of String, String)
        For Each pair In pairs
            If Not first.ContainsKey(pair.Key) Then first(pair.Key) = pair.Value
        Next
        Dim orders As New List(Of BrokerOrder)
        Dim positionType As Integer = 0
        If first.ContainsKey("OrderType") Then Integer.TryParse(first("OrderType"), positionType)
        If first.ContainsKey("Symbol") Then
            Dim o As New BrokerOrder With {.Symbol = first("Symbol"), .Person = Value(first, "PersonNumber"), .PositionType = positionType,
                                           .Buy = Value(first, "BuySell") = CStr(CInt(BridgeTraderBuyIndicator.Buy)), .Quantity = Numeric(first, "Quantity"),
                                           .Price = Numeric(first, "RequestedPrice"), .StopPrice = Numeric(first, "StopPrice"), .LimitPrice = Numeric(first, "LimitPrice"),
                                           .Commission = Numeric(first, "Commission"), .IsOption = first.ContainsKey("OptionType"),
                                           .Put = Value(first, "OptionType") = CStr(CInt(BridgeTraderOptionType.Put)), .Strike = Numeric(first, "Strike"),
                                           .Group = Value(first, "GroupOrderNumber")}
            Dim expiry As Date
            If Date.TryParse(Value(first, "ExpireDate"), BrokerData.English, DateTimeStyles.None, expiry) Then o.Expiry = expiry
            Dim members = pairs.Where(Function(p) p.Key = "Member").ToList()
            If members.Count = 0 Then orders.Add(o)
            For Each member In members
                Dim parts As String() = member.Value.Split(","c)
                Dim memberOrder As BrokerOrder = o.Copy()
                memberOrder.Person = parts(0)
                memberOrder.Quantity = If(parts.Length > 1, Numeric(parts(1)), Nothing)
                orders.Add(memberOrder)
            Next
        ElseIf Value(first, "OrderType") = "Cancel" Then
            orders.Add(New BrokerOrder With {.Kind = "cancel", .Number = Value(first, "OpenTransactionNumber")})
        ElseIf text.Contains("{""OpenTransactionNumber""") OrElse first.ContainsKey("GroupNumber") Then
            For Each pair In pairs
                If pair.Key = "OpenTransactionNumber" Then
                    orders.Add(New BrokerOrder With {.Kind = "close", .Number = pair.Value})
                ElseIf pair.Key = "Quantity" AndAlso orders.Count > 0 Then
                    orders(orders.Count - 1).Quantity = Numeric(pair.Value)
                ElseIf pair.Key = "Member" Then
                    orders.Add(New BrokerOrder With {.Kind = "cancel", .Number = pair.Value})
                End If
            Next
        ElseIf first.ContainsKey("OpenTransactionNumber") Then
            orders.Add(New BrokerOrder With {.Kind = "close", .Number = first("OpenTransactionNumber"), .Quantity = Numeric(first, "Quantity"),
                                             .Price = Numeric(first, "RequestedPrice"), .Commission = Numeric(first, "CommissionOverride")})
        Else
            orders.Add(New BrokerOrder With {.PositionType = 0})
        End If
        Return orders
    End Function

    Private Shared Function Value(ByVal pairs As Dictionary(Of String, String), ByVal key As String) As String
        Dim v As String = Nothing
        Return If(pairs.TryGetValue(key, v), v, "")
    End Function

    Private Shared Function Numeric(ByVal pairs As Dictionary(Of String, String), ByVal key As String) As Double?
        Return Numeric(Value(pairs, key))
    End Function

    Private Shared Function Numeric(ByVal text As String) As Double?
        Dim d As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
        Return Nothing
    End Function
#End Region

#Region "Execution"
    ''' <summary>Executes a remoting batch (on its quote when it carries one) and gives its result set.</summary>
    Public Function ExecuteBatch(ByVal s As BrokerSession, ByVal orders As IOrders) As XElement
        Dim list As List(Of BrokerOrder) = FromBatch(orders)
        Dim attributes As quoteAttributes = orders.QuoteAttributes
        If attributes.lpID > 0 Then
            SyncLock _data
                Dim q As LPQuote = Nothing
                Dim valid As Boolean = _quotes.TryGetValue(attributes.QuoteIdentifier, q) AndAlso q.Session Is s AndAlso Not q.Cancelled AndAlso Date.UtcNow <= q.ValidUntil
                If valid Then _quotes.Remove(attributes.QuoteIdentifier)
                For i As Integer = 0 To list.Count - 1
                    If valid AndAlso i < q.Prices.Count AndAlso q.Prices(i).HasValue Then
                        list(i).LP = q.LP
                        list(i).Price = q.Prices(i)
                    Else
                        list(i).Refusal = QuoteNotValid
                    End If
                Next
            End SyncLock
        End If
        Return Execute(s, list)
    End Function

    ''' <summary>Executes the orders in turn; each gets its result. Then raises Deals with the rows made or changed.</summary>
    Public Function Execute(ByVal s As BrokerSession, ByVal orders As List(Of BrokerOrder)) As XElement
        Dim deals As New List(Of XElement)
        Dim results As New XElement("resultset")
        SyncLock _data
            FillReachedOrders()
            For Each o As BrokerOrder In orders
                Dim row As XElement = Nothing
                Dim code As Integer = Executed
                Try
                    If o.Refusal <> 0 Then Throw New BrokerRefusal(o.Refusal)
                    Select Case o.Kind
                        Case "close" : row = Close(s, o)
                        Case "cancel" : row = Cancel(s, o)
                        Case Else : row = Open(s, o)
                    End Select
                    deals.Add(New XElement(row))
                Catch ex As BrokerRefusal
                    code = ex.Code
                    row = Nothing
                End Try
                results.Add(<result><%= Result(o, code, row) %></result>)
            Next
        End SyncLock
        If deals.Count > 0 Then RaiseEvent Deals(deals)
        Return results
    End Function

    Private Function Result(ByVal o As BrokerOrder, ByVal code As Integer, ByVal row As XElement) As XElement
        Dim sym As ISymbol = _data.Symbol(If(row Is Nothing, o.Symbol, row.<Product>.Value))
        Dim number As String = If(o.Kind = "cancel", o.Number, row?.<OrderNumber>.Value)
        Dim filled As Double = If(row Is Nothing OrElse o.Kind = "cancel", 0, BrokerData.Number(row, "Filled"))
        Dim priceChanged As Boolean = filled <> 0 AndAlso o.Price.HasValue AndAlso filled <> o.Price.Value
        Return <BTRegistryKeys>
                   <activity_success><%= code %></activity_success>
                   <activity_success_text><%= CodeText(code) %></activity_success_text>
                   <transaction_number><%= number %></transaction_number>
                   <open_order_number><%= If(o.Kind = "open", number, o.Number) %></open_order_number>
                   <settled_price><%= filled %></settled_price>
                   <processedind><%= CInt(If(priceChanged, BridgeTraderProcessIndicator.PriceChange, BridgeTraderProcessIndicator.None)) %></processedind>
                   <person_number><%= If(row Is Nothing, o.Person, row.<AccountNumber>.Value) %></person_number>
                   <currency_symbol><%= If(sym Is Nothing, "", sym.SymbolLongName) %></currency_symbol>
                   <decimal_places><%= If(sym Is Nothing, 0, sym.DecimalPlaces) %></decimal_places>
                   <buyind><%= CInt(If(If(row Is Nothing, o.Buy, row.<buyInd>.Value = "B"), BridgeTraderBuyIndicator.Buy, BridgeTraderBuyIndicator.Sell)) %></buyind>
                   <client_order_id><%= o.ClientOrderID %></client_order_id>
                   <multileg_id><%= o.LegID %></multileg_id>
                   <lp_name><%= o.LP?.<lpName>.Value %></lp_name>
               </BTRegistryKeys>
    End Function

    Private Function NextNumber() As String
        Dim n As Integer = CInt(_data.Positions.@next_number)
        _data.Positions.SetAttributeValue("next_number", n + 1)
        Return CStr(n)
    End Function

    Private Function MarketPrice(ByVal sym As ISymbol, ByVal buy As Boolean) As Double
        Dim q As Double() = _data.Quote(sym)
        Return If(buy, q(1), q(0))
    End Function

    Private Shared Function IsLimit(ByVal positionType As Integer) As Boolean
        Return positionType = BridgeTraderPositionType.LimitIoc OrElse positionType = BridgeTraderPositionType.LimitOpg OrElse positionType = BridgeTraderPositionType.LimitGtc
    End Function

    Private Shared Function IsStop(ByVal positionType As Integer) As Boolean
        Return positionType = BridgeTraderPositionType.StopIoc OrElse positionType = BridgeTraderPositionType.StopOpg OrElse positionType = BridgeTraderPositionType.StopGtc
    End Function

    Private Sub Book(ByVal p As XElement, ByVal amount As Double)
        p.SetAttributeValue("balance", Math.Round(CDbl(p.@balance) + amount, 2))
    End Sub

    Private Function Open(ByVal s As BrokerSession, ByVal o As BrokerOrder) As XElement
        Dim p As XElement = If(String.IsNullOrEmpty(o.Person), s.Person, _data.Person(o.Person))
        If p Is Nothing OrElse BrokerData.PersonType(p) <> 1 OrElse Not _data.CanSee(s.Person, p.@number) Then Throw New BrokerRefusal(NotAllowed)
        o.Person = p.@number
        Dim sym As ISymbol = _data.Symbol(o.Symbol)
        If sym Is Nothing Then Throw New BrokerRefusal(UnknownProduct)
        Dim most As Double = BrokerData.Number(p.<user_info>.<account>.First(), "max_order_quantity")
        If Not o.Quantity.HasValue OrElse o.Quantity.Value < 1 OrElse (most > 0 AndAlso o.Quantity.Value > most) Then Throw New BrokerRefusal(QuantityOutOfRange)
        Dim pending As Boolean = IsLimit(o.PositionType) OrElse IsStop(o.PositionType)
        If Not pending AndAlso o.PositionType <> BridgeTraderPositionType.MarketDay AndAlso o.PositionType <> BridgeTraderPositionType.MarketOnClose Then Throw New BrokerRefusal(NotAccepted)
        Dim price As Double
        If o.IsOption Then
            If Not (o.Price.GetValueOrDefault() > 0 AndAlso o.Strike.GetValueOrDefault() > 0 AndAlso o.Expiry.HasValue) Then Throw New BrokerRefusal(PriceMissing)
            price = o.Price.Value
            pending = False
        ElseIf o.LP IsNot Nothing Then
            price = o.Price.Value
            pending = False
        ElseIf pending Then
            If o.Price.GetValueOrDefault() <= 0 Then Throw New BrokerRefusal(PriceMissing)
            price = o.Price.Value
        Else
            price = MarketPrice(sym, o.Buy)
        End If

        Dim size As Double = CDbl(_data.Site.<trading>.@contract_size)
        Dim quantity As Double = o.Quantity.Value
        Dim fees As Double = quantity * If(o.Commission, BrokerData.Number(p, If(o.IsOption, "commission_option", "commission_spot")))
        Dim premium As Double = If(o.IsOption, If(o.Buy, -1, 1) * price * quantity * size, 0)
        Dim number As String = NextNumber()
        Dim row As XElement =
            <row>
                <AccountNumber><%= p.@number %></AccountNumber><Product><%= sym.Symbol %></Product>
                <OrderNumber><%= number %></OrderNumber><PositionNumber><%= number %></PositionNumber>
                <Quantity><%= quantity %></Quantity><Filled><%= If(pending, 0, price) %></Filled>
                <ContractSize><%= size %></ContractSize><txn_type><%= If(o.IsOption, 1, 0) %></txn_type>
                <trade_type><%= o.PositionType - 1 %></trade_type><openind>1</openind><buyInd><%= If(o.Buy, "B", "S") %></buyInd>
                <processedind><%= If(pending, 0, 2) %></processedind><value_currency><%= sym.CCY2 %></value_currency>
                <orderDateStr><%= BrokerData.DateText(Date.UtcNow) %></orderDateStr>
                <Fees><%= fees %></Fees><Cost><%= premium - fees %></Cost><opening_value_raw><%= premium %></opening_value_raw>
                <%= If(pending, <reqPriceStr><%= price %></reqPriceStr>, Nothing) %>
                <%= If(o.IsOption, {<Strike><%= o.Strike %></Strike>, <putInd><%= If(o.Put, "P", "C") %></putInd>, <expireDateStr><%= BrokerData.DateText(o.Expiry.GetValueOrDefault()) %></expireDateStr>}, Nothing) %>
                <%= If(String.IsNullOrEmpty(o.Group), Nothing, <GroupOrderNumber><%= o.Group %></GroupOrderNumber>) %>
                <%= If(o.LP Is Nothing, Nothing, <LP><%= o.LP.<lpName>.Value %></LP>) %>
            </row>
        If o.StopPrice.HasValue Then row.Add(<stpOrderNumber><%= NextNumber() %></stpOrderNumber>, <stpRequestedPrice><%= o.StopPrice %></stpRequestedPrice>, <stopPosType><%= CInt(BridgeTraderPositionType.StopGtc) %></stopPosType>)
        If o.LimitPrice.HasValue Then row.Add(<lmtOrderNumber><%= NextNumber() %></lmtOrderNumber>, <lmtRequestedPrice><%= o.LimitPrice %></lmtRequestedPrice>, <lmtPosType><%= CInt(BridgeTraderPositionType.LimitGtc) %></lmtPosType>)
        If Not pending Then Book(p, _data.InBase(premium, sym.CCY2, p) - fees)
        _data.Positions.Add(row)
        Return row
    End Function

    Private Function Close(ByVal s As BrokerSession, ByVal o As BrokerOrder) As XElement
        Dim open As XElement = _data.Positions.<row>.FirstOrDefault(Function(r) r.<OrderNumber>.Value = o.Number AndAlso r.<openind>.Value = "1" AndAlso r.<processedind>.Value = "2" AndAlso BrokerData.Number(r, "Quantity") > 0)
        If open Is Nothing OrElse Not _data.CanSee(s.Person, open.<AccountNumber>.Value) Then Throw New BrokerRefusal(NoSuchOrder)
        Dim held As Double = BrokerData.Number(open, "Quantity")
        Dim quantity As Double = If(o.Quantity, held)
        If quantity < 1 OrElse quantity > held Then Throw New BrokerRefusal(QuantityOutOfRange)
        Dim sym As ISymbol = _data.Symbol(open.<Product>.Value)
        Dim isLong As Boolean = open.<buyInd>.Value = "B"
        Dim price As Double
        If open.<txn_type>.Value = "1" OrElse o.LP IsNot Nothing Then
            If o.Price.GetValueOrDefault() <= 0 Then Throw New BrokerRefusal(PriceMissing)
            price = o.Price.Value
        Else
            price = MarketPrice(sym, Not isLong)
        End If
        Dim p As XElement = _data.Person(open.<AccountNumber>.Value)
        Dim size As Double = BrokerData.Number(open, "ContractSize")
        Dim fees As Double = quantity * If(o.Commission, BrokerData.Number(p, If(open.<txn_type>.Value = "1", "commission_option", "commission_spot")))
        Dim profit As Double = (price - BrokerData.Number(open, "Filled")) * quantity * size * If(isLong, 1, -1)

        open.SetElementValue("Quantity", held - quantity)
        Dim row As New XElement(open)
        For Each name As String In {"stpOrderNumber", "stpRequestedPrice", "stopPosType", "lmtOrderNumber", "lmtRequestedPrice", "lmtPosType", "GroupOrderNumber"}
            row.SetElementValue(name, Nothing)
        Next
        row.SetElementValue("OrderNumber", NextNumber())
        row.SetElementValue("openind", 2)
        row.SetElementValue("Quantity", quantity)
        row.SetElementValue("OpenFilled", open.<Filled>.Value)
        row.SetElementValue("Filled", price)
        row.SetElementValue("buyInd", If(isLong, "S", "B"))
        row.SetElementValue("orderDateStr", BrokerData.DateText(Date.UtcNow))
        row.SetElementValue("Fees", fees)
        row.SetElementValue("Cost", -fees)
        Book(p, _data.InBase(profit, sym.CCY2, p) - fees)
        _data.Positions.Add(row)
        Return row
    End Function

    Private Function Cancel(ByVal s As BrokerSession, ByVal o As BrokerOrder) As XElement
        Dim waiting As XElement = _data.Positions.<row>.FirstOrDefault(Function(r) r.<OrderNumber>.Value = o.Number AndAlso r.<processedind>.Value = "0")
        If waiting IsNot Nothing AndAlso _data.CanSee(s.Person, waiting.<AccountNumber>.Value) Then
            waiting.SetElementValue("processedind", 3)
            waiting.SetElementValue("cancelled_on", BrokerData.DateText(Date.UtcNow))
            Return waiting
        End If
        For Each prefix As String In {"stp", "lmt"}
            Dim kind As String = If(prefix = "stp", "stopPosType", "lmtPosType")
            Dim parent As XElement = _data.Positions.<row>.FirstOrDefault(Function(r) r.Element(prefix & "OrderNumber")?.Value = o.Number AndAlso BrokerData.Number(r, "Quantity") > 0)
            If parent IsNot Nothing AndAlso _data.CanSee(s.Person, parent.<AccountNumber>.Value) Then
                For Each name As String In {prefix & "OrderNumber", prefix & "RequestedPrice", kind}
                    parent.SetElementValue(name, Nothing)
                Next
                Return parent
            End If
        Next
        Throw New BrokerRefusal(NoSuchOrder)
    End Function

    ''' <summary>Fills the waiting limit and stop orders whose price the market has reached, at that price.</summary>
    Public Sub FillReachedOrders()
        SyncLock _data
            For Each row As XElement In _data.Positions.<row>.Where(Function(r) r.<processedind>.Value = "0").ToList()
                Dim level As Double = BrokerData.Number(row, "reqPriceStr")
                Dim isBuy As Boolean = row.<buyInd>.Value = "B"
                Dim market As Double = MarketPrice(_data.Symbol(row.<Product>.Value), isBuy)
                Dim positionType As Integer = CInt(row.<trade_type>.Value) + 1
                Dim reached As Boolean = If(IsLimit(positionType), If(isBuy, market <= level, market >= level), If(isBuy, market >= level, market <= level))
                If Not reached Then Continue For
                row.SetElementValue("processedind", 2)
                row.SetElementValue("Filled", level)
                Dim p As XElement = _data.Person(row.<AccountNumber>.Value)
                Book(p, -BrokerData.Number(row, "Fees"))
            Next
        End SyncLock
    End Sub
#End Region

#Region "Quotes"
    ''' <summary>
    ''' Quotes the batch's spot orders at a liquidity provider (the one the settings' lpID names, else
    ''' the first active and ready): the market plus its markup on the side of each order. Each order
    ''' gets its quoted price and the batch the quote's attributes; the quote stays valid for the
    ''' site's quote seconds and fills once.
    ''' </summary>
    Public Sub Quote(ByVal s As BrokerSession, ByVal orders As IOrders, ByVal settings As Hashtable)
        SyncLock _data
            Dim wanted As Object = If(settings Is Nothing, Nothing, settings("lpID"))
            Dim lp As XElement = _data.Site.<liquidity_providers>.<lp>.FirstOrDefault(Function(l) If(wanted Is Nothing, l.<active>.Value = "1" AndAlso l.<serviceReady>.Value = "1", l.<lpID>.Value = CStr(wanted)))
            If lp Is Nothing Then Throw New InvalidOperationException("No liquidity provider can quote")
            Dim q As New LPQuote With {.Session = s, .Request = orders.ClientOrdersID, .LP = lp, .ValidUntil = Date.UtcNow.AddSeconds(CDbl(_data.Site.<trading>.@quote_seconds))}
            For i As Integer = 0 To orders.Count - 1
                Dim open As IOrderOpen = TryCast(orders(i), IOrderOpen)
                Dim sym As ISymbol = If(open Is Nothing OrElse TypeOf open Is IOrderOpenOption, Nothing, _data.Symbol(open.Symbol))
                If sym Is Nothing Then
                    q.Prices.Add(Nothing)
                    Continue For
                End If
                Dim market As Double() = _data.Quote(sym)
                Dim markup As Double = CDbl(lp.@markup)
                Dim buy As Boolean = open.BuyIndicator = BridgeTraderBuyIndicator.Buy
                open.RequestedPrice = Math.Round(If(buy, market(1) + markup, market(0) - markup), sym.DecimalPlaces)
                q.Prices.Add(open.RequestedPrice)
            Next
            Dim id As Guid = Guid.NewGuid()
            DirectCast(orders, COrders).SetQuoteAttributes(0, "", CInt(lp.<lpID>.Value), lp.<lpName>.Value, id, QuoteStatus.Unknown, q.ValidUntil, True, "", Nothing)
            _quotes(id) = q
        End SyncLock
    End Sub

    ''' <summary>Withdraws the session's quotes of the request; False when it has none.</summary>
    Public Function CancelQuote(ByVal s As BrokerSession, ByVal request As Guid) As Boolean
        SyncLock _data
            Dim found As Boolean = False
            For Each q As LPQuote In _quotes.Values.Where(Function(x) x.Session Is s AndAlso x.Request = request)
                q.Cancelled = True
                found = True
            Next
            Return found
        End SyncLock
    End Function
#End Region

End Class
