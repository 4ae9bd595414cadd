''' <summary>The bridge trader's account, position, order and quote jobs against the stand-in server.</summary>
<Collection("StandIn")>
Public Class ServerAccountTests

    Private Shared Function Spot(ByVal person As String, ByVal symbol As String, ByVal quantity As Integer, Optional ByVal side As BridgeTraderBuyIndicator = BridgeTraderBuyIndicator.Buy) As IOrderOpen
        Dim order As IOrderOpen = New COrderOpenSpot()
        order.PersonNumber = person : order.Symbol = symbol : order.Quantity = quantity : order.BuyIndicator = side
        order.OrderType = BridgeTraderOrderType.Market : order.TimeInForce = BridgeTraderTimeInForce.market
        Return order
    End Function

    Private Shared Function Batch(ByVal orders As IOrders, ByVal ParamArray items As IOrder()) As IOrders
        For Each item As IOrder In items
            orders.Add(item)
        Next
        Return orders
    End Function

    <Fact>
    Public Sub Account_PositionsSummariesAndBalances_ComeFromTheServersReports()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")

        Dim account As IBTAccount = StandInServer.Loaded(bt, "1001")

        Assert.Equal({4001L, 4002L}, account.OpenPositions().Cast(Of IBTPosition)().Select(Function(p) p.OrderNumber).OrderBy(Function(n) n))
        Assert.Equal(3L, account.OpenPositionByPositionNumber(4001).Quantity)
        Assert.True(bt.Accounts.GetOpenPosition("4002").isSell)
        Assert.Equal(3, Assert.Single(account.SpotSummary("EURUSD")).QuantityBuy)
        Dim closed As IBTPosition = DirectCast(Assert.Single(account.ClosedCancelledPositions(#7/3/2024#, BridgeTraderReportCoverages.TODAY)), IBTPosition)
        Assert.Equal(4004L, closed.OrderNumber)
        Assert.Equal(1.079, closed.OpenFilled)

        Dim balance As IBTAccountBalanceInfo = account.BalanceInfo("1001")
        Assert.Equal(100000, balance.EndBalance)
        Assert.Equal(5000, balance.CreditLine)
    End Sub

    Private Shared Function Close(ByVal orderNumber As Long, Optional ByVal quantity As Integer? = Nothing) As IOrderClose
        Dim order As IOrderClose = New COrderClose()
        order.OpenTransactionNumber = CStr(orderNumber) : order.Quantity = quantity
        order.OrderType = BridgeTraderOrderType.Market : order.TimeInForce = BridgeTraderTimeInForce.market
        Return order
    End Function

    Private Shared Function Position(ByVal account As IBTAccount, ByVal product As String) As IBTPosition
        Return account.OpenPositions().Cast(Of IBTPosition)().SingleOrDefault(Function(p) p.Product = product)
    End Function

    <Fact>
    Public Sub OrdersOverRemoting_ExecuteGivesEachItsResult_DealFlowAndMarginUpdatesReachTheSubscriber()
        Dim bt As IBridgeTrader = StandInServer.Login("client", "client1")
        Dim office As IBridgeTrader = StandInServer.Login("office", "office1")
        Dim deals As New List(Of String), margins As New List(Of Integer)
        AddHandler office.RemotingClient.DealCreated, Sub(deal) deals.Add(deal)
        AddHandler office.RemotingClient.PersonMarginUpdate, Sub(person) margins.Add(person)
        office.RemotingClient.SubscribeDealFlow(New Hashtable)
        Assert.True(office.RemotingClient.DealFlowSubscribed)
        Dim statuses As New List(Of ExecutionStatusEventArgs)
        AddHandler bt.ExecutionStatus, Sub(sender, e) statuses.Add(e)

        Dim open As IOrder = bt.Execute(Batch(New COrders(), Spot("1002", "USDCHF", 2, BridgeTraderBuyIndicator.Sell)))(0)

        Assert.True(open.ExecutionResult.Success)
        Assert.Equal("USD/CHF", open.ExecutionResult.Currency)
        WaitFor(Function() statuses.Count = 1 AndAlso deals.Count = 1 AndAlso margins.Contains(1002))
        Assert.Contains("<AccountNumber>1002</AccountNumber>", deals(0))
        Dim opened As IBTPosition = Position(StandInServer.Loaded(bt, "1002"), "USDCHF")
        Assert.Equal(CLng(open.ExecutionResult.TransactionNumber), opened.OrderNumber)
        Dim closed As IOrders = bt.Execute(Batch(New COrders(), Close(opened.OrderNumber, 1), Close(opened.OrderNumber, 3)))
        Assert.Equal(53, closed(1).ExecutionResult.SuccessCode)
        Assert.Equal(1L, Position(StandInServer.Loaded(bt, "1002"), "USDCHF").Quantity)
        bt.ExecuteAsync(Batch(New COrders(), Close(opened.OrderNumber)))
        Assert.Null(Position(StandInServer.Loaded(bt, "1002"), "USDCHF"))
    End Sub

    <Fact>
    Public Sub OrdersOverHttp_EachGetsItsResult_RefusedOnesTheirFailureCode()
        Dim dealer As IBridgeTrader = StandInServer.Login("dealer", "dealer1")
        Dim good As IOrderOpen = Spot("1003", "GBPUSD", 1)
        Dim unknown As IOrderOpen = Spot("1003", "XPTUSD", 1)

        DirectCast(dealer, IBTConnector).ExecuteOrders(Batch(New COrdersIndependent(), good, unknown))

        Assert.True(good.ExecutionResult.Success)
        Assert.Equal("Executed", good.ExecutionResult.ActivitySuccessText)
        Assert.True(good.ExecutionResult.SettledPrice > 1)
        Assert.Equal(good.ExecutionResult.TransactionNumber, good.ExecutionResult.OpenOrderNumber)
        Assert.Equal(52, unknown.ExecutionResult.SuccessCode)
        Assert.False(unknown.ExecutionResult.Success)
        Dim account As IBTAccount = StandInServer.Loaded(dealer, "1003")
        Assert.Equal(CLng(good.ExecutionResult.TransactionNumber), Position(account, "GBPUSD").OrderNumber)

        Dim closing As IOrderClose = Close(CLng(good.ExecutionResult.TransactionNumber))
        Dim missing As IOrderClose = Close(999999)
        Dim batchClose As IOrdersClose = DirectCast(Batch(New COrdersClose(), closing, missing), IOrdersClose)
        batchClose.OrderType = BridgeTraderOrderType.Market : batchClose.TimeInForce = BridgeTraderTimeInForce.market
        DirectCast(dealer, IBTConnector).ExecuteOrders(batchClose)

        Assert.True(closing.ExecutionResult.Success)
        Assert.Equal(55, missing.ExecutionResult.SuccessCode)
        Assert.Null(Position(StandInServer.Loaded(dealer, "1003"), "GBPUSD"))
    End Sub

    <Fact>
    Public Sub OpenOrderEstimate_ChargesTheCommissionOverrideBesideTheConfiguredCommission()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")
        bt.ConfigureFxBRemote()
        WaitFor(Function() bt.RemotingClient.Configuration().GetConfigurationString(1001, "EURUSD", "COMMISSION", "DEFAULT_PER_QTY", "") = "5")
        Dim order As IOrderOpen = Spot("1001", "EURUSD", 2)
        order.CommissionOverride = 0.5
        Dim estimate As New CBTOpenPosition()

        estimate.ImportOpenOrder(order, bt, Date.UtcNow, 1, "USD", 100000, 0)

        ' Commission method 1 charges an opening order the configured 5 a lot on top of the override.
        Assert.Equal(11.0, estimate.Fees)
    End Sub

    <Fact>
    Public Sub Quotes_AreAnsweredWithPrices_ACancelledQuoteWithItsStatus()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")
        Dim quoted As QuoteResponseEventArgs = Nothing, status As QuoteRequestStatusEventArgs = Nothing
        AddHandler bt.QuoteResponse, Sub(sender, e) quoted = e
        AddHandler bt.QuoteRequestStatus, Sub(sender, e) status = e
        Dim orders As IOrders = Batch(New COrders(), Spot("1001", "EURUSD", 1))

        bt.QuoteRequest(orders)
        WaitFor(Function() quoted IsNot Nothing)
        Assert.InRange(CDbl(DirectCast(quoted.Orders(0), IOrderOpen).RequestedPrice), 1.08, 1.09)
        bt.QuoteCancel(orders.ClientOrdersID)
        WaitFor(Function() status IsNot Nothing)

        Assert.Equal(orders.ClientOrdersID, status.ClientOrdersID)
        Assert.Equal("Cancelled", status.StatusText)
    End Sub
End Class