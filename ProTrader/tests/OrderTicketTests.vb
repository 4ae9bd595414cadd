Imports System.Windows.Forms
Imports BridgeTraderInterfaces
Imports PTPresentation.ViewModels
Imports ProTrader.Base
Imports ProTrader.Forms
Imports ProgramMain = ProTrader.Main.Main

''' <summary>
''' The order ticket and the multiple-order summary, opened from the main window against the
''' stand-in server, whose push gives the link the configuration (the allowed position types).
''' </summary>
Public Class OrderTicketTests
    Inherits MainWindowTests

    Public Overrides Sub Dispose()
        For Each form As Form In Application.OpenForms.OfType(Of Form)().Where(Function(f) TypeOf f Is PTFormOrderResult OrElse TypeOf f Is PTFormOrderTicketView).ToList()
            form.Close()
        Next
        MyBase.Dispose()
    End Sub

    ''' <summary>Logs in (the password is the user's name and 1), opens the main window and waits for the pushed configuration.</summary>
    Private Shared Overloads Sub LogIn(Optional ByVal user As String = "trader")
        LogIn(user, user & "1")
        Dim link As IBridgeTrader = ProgramMain.ptApplication.bridgeTrader
        link.Timeout = 2000
        link.TimeoutReports = 100
        WaitUntil(Function() link.RemotingClient.Configuration().GetConfigurationString(CInt(link.UserID), "", "PRODUCT_SETTINGS", "ALLOW_POSITION_TYPES", "") <> "")
    End Sub

    ''' <summary>The ticket the main window's Order Ticket item opens, once its tabs are ready.</summary>
    Private Shared Function OpenTicket() As PTFormOrderTicketView
        Menu("Order Ticket")
        Dim ticket As PTFormOrderTicketView = Application.OpenForms.OfType(Of PTFormOrderTicketView)().Last()
        WaitUntil(Function() ticket.Ticket.CashTab.OrderTypesCollection IsNot Nothing)
        Return ticket
    End Function

    Private Shared Function Find(Of T As Control)(ByVal parent As Control, ByVal match As Func(Of T, Boolean)) As T
        For Each child As Control In parent.Controls
            If TypeOf child Is T AndAlso match(DirectCast(child, T)) Then Return DirectCast(child, T)
            Dim inner As T = Find(child, match)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    Private Shared Function Summary() As PTFormOrderResult
        Return Application.OpenForms.OfType(Of PTFormOrderResult)().Last()
    End Function

    Private Shared Function Cell(ByVal form As PTFormOrderResult, ByVal row As Integer, ByVal field As String) As String
        Return DirectCast(Find(Of ProTrader.Controls.PTGridDE)(form, Function(g) True).MainView, ProTrader.Controls.PTGridDEView).GetRowCellDisplayText(row, field)
    End Function

    Private Shared Sub Execute(ByVal form As PTFormOrderResult)
        Find(Of Button)(form, Function(b) b.Name = "btnPlaceOrder").PerformClick()
        WaitUntil(Function() Find(Of Button)(form, Function(b) b.Name = "ButtonOK").Enabled)
    End Sub

    Private Shared Function Status(ByVal ticket As PTFormOrderTicketView) As String
        Return ticket.Controls.OfType(Of Label)().Single(Function(l) l.Dock = DockStyle.Bottom).Text
    End Function

    ''' <summary>The account's open positions as the server's positions report has them now.</summary>
    Private Shared Function Positions(ByVal person As String) As List(Of IBTPosition)
        Dim account As IBTAccount = ProgramMain.ptApplication.bridgeTrader.Accounts.GetAccount(person)
        Dim updated As Boolean
        Dim handler As New AccountUpdateHandler(Sub(e) updated = True)
        AddHandler account.Update, handler
        account.Reload()
        WaitUntil(Function() updated)
        RemoveHandler account.Update, handler
        Return account.OpenPositions().Cast(Of IBTPosition)().ToList()
    End Function

    <Fact>
    Public Sub SpotTicket_OrderGoesToTheSummary_ItsPriceFollowsTheMarketUntilExecuted_TheServerOpensThePosition()
        LogIn()
        Dim ticket As PTFormOrderTicketView = OpenTicket()
        Dim spot As OrderTicketTabViewModel = ticket.Ticket.CashTab
        Assert.Equal("Order Ticket - EUR/USD", ticket.Text)
        Assert.Equal({"Market", "Stop", "Limit"}, spot.OrderTypesCollection.Select(Function(t) t.display))
        ' The person may trade up to 50 lots.
        Assert.Equal({"1", "2", "5", "10", "20", "50", "Custom..."}, spot.LotSizesCollection.Select(Function(l) l.display))

        spot.LotSize = 2
        Assert.Equal("200,000", spot.TotalQuantity)
        Assert.Equal("10.00", spot.BuyCommission)
        WaitUntil(Function() Not String.IsNullOrEmpty(spot.BidCostSummaryHeader))
        Assert.StartsWith("200,000: ", spot.BidCostSummaryHeader)
        ' The bid (what a sell gets) stands under Sell, the ask (what a buy pays) under Buy.
        Dim grid As TableLayoutPanel = Find(Of TableLayoutPanel)(ticket, Function(g) g.CellBorderStyle = TableLayoutPanelCellBorderStyle.Single)
        Dim cost As Func(Of Integer, Decimal) = Function(column) Decimal.Parse(grid.GetControlFromPosition(column, 1).Text.Split(" "c)(1))
        Assert.Equal({"Sell", "Buy"}, {grid.GetControlFromPosition(1, 0).Text, grid.GetControlFromPosition(2, 0).Text})
        Assert.True(cost(1) < cost(2))
        ' The margin estimate fails (EstimatedBalanceInfo: no current FX price, its currency keys are hidden strings).
        Assert.Equal("", If(spot.BidTotalCost, ""))

        ticket.Ticket.BuyButtonClick(TicketViewModel.Tabs.Spot)
        Dim result As PTFormOrderResult = Summary()
        Dim order As IOrderOpen = DirectCast(Assert.Single(result.ProcessingOrders.Cast(Of IOrder)()), IOrderOpen)
        Assert.Equal({"EURUSD", "2", "Market", "1001"}, {order.Symbol, CStr(order.Quantity), order.OrderType.ToString(), order.PersonNumber})
        Assert.Equal(BridgeTraderBuyIndicator.Buy, order.BuyIndicator)
        Assert.Equal({"Buy", "EUR/USD", "200,000"}, {Cell(result, 0, "col.buy.or.sell"), Cell(result, 0, "col.product"), Cell(result, 0, "col.qty.total")})
        Assert.Equal("The order is in the summary: execute it there", Status(ticket))
        Dim asked As Double? = order.RequestedPrice
        WaitUntil(Function() order.RequestedPrice <> asked)

        ' Execute sends the batch; the server's execution event gives the row its result.
        Execute(result)
        Assert.Equal({"Processed", "EUR/USD"}, {Cell(result, 0, "col.result"), Cell(result, 0, "col.product")})
        Assert.InRange(CDbl(Cell(result, 0, "col.filled")), 1.08, 1.09)
        Dim sent As Double? = order.RequestedPrice
        Threading.Thread.Sleep(2500)
        Application.DoEvents()
        Assert.Equal(sent, order.RequestedPrice)
        Assert.Contains(Positions("1001"), Function(p) p.Product = "EURUSD" AndAlso p.isBuy AndAlso p.Quantity = 2 AndAlso p.OrderNumber = CLng(Cell(result, 0, "col.order.number")))
    End Sub

    <Fact>
    Public Sub OptionTickets_ExpiriesAndStrikesFromThePriceSettings_MultiLegSummarySetsOneLotSizeUpToTheLimit()
        LogIn()
        Dim ticket As PTFormOrderTicketView = OpenTicket()
        ticket.Ticket.SelectedTab = TicketViewModel.Tabs.Options
        Dim opt As OrderTicketTabViewModel = ticket.Ticket.OptionsTab
        Assert.Equal({"1W", "1M", "3M", "6M", "1Y"}, opt.ExpiryCollection.Select(Function(e) e.display.Split(" "c)(0)))
        Assert.InRange(CDbl(opt.Legs(0).Strike), ticket.LastBid - 0.002, ticket.LastAsk + 0.002)
        opt.Legs(0).IsCall = False

        ' MelneVio prices the put from the feeds the account configuration names; the buy goes to the summary.
        ticket.Ticket.BuyButtonClick(TicketViewModel.Tabs.Options)
        Assert.Equal("The order is in the summary: execute it there", Status(ticket))
        Dim put As IOrderOpenOption = DirectCast(Assert.Single(Summary().ProcessingOrders.Cast(Of IOrder)()), IOrderOpenOption)
        Assert.Equal(BridgeTraderOptionType.Put, put.OptionType)
        Assert.Equal(CDbl(opt.Legs(0).Strike), put.Strike)
        Assert.Equal(opt.SelectedExpiry.valueObject, put.ExpireDate)
        Assert.InRange(CDbl(put.RequestedPrice), 0.001, 0.02)
        Summary().Close()

        ' Two legs, a call spread unless changed; selling the whole turns each leg round.
        ticket.Ticket.SelectedTab = TicketViewModel.Tabs.MultiLeg
        Dim legs As OrderTicketTabViewModel = ticket.Ticket.MultilegOptionsTab
        Assert.Equal(legs.Legs(0).Strike + 10 * legs.StrikeIncrement, legs.Legs(1).Strike)
        ticket.PlaceAnOrder(BridgeTraderBuyIndicator.Sell, True, PTOrder.orderMethods.unspecified)
        Dim result As PTFormOrderResult = Summary()
        Assert.Equal("Multiple Order Summary (2)", result.Text)
        Assert.Equal({"Sell", "Buy"}, {Cell(result, 0, "col.buy.or.sell"), Cell(result, 1, "col.buy.or.sell")})
        Assert.Equal({"Call", "Call"}, {Cell(result, 0, "col.option.type"), Cell(result, 1, "col.option.type")})

        Dim lots As ComboBox = Find(Of ComboBox)(result, Function(c) c.Name = "cboLots")
        lots.Text = "80"
        Assert.Equal("50", lots.Text)
        Assert.All(result.ProcessingOrders.Cast(Of IOrderOpen)(), Sub(o) Assert.Equal(50, o.Quantity))
        Assert.Equal("5,000,000", Cell(result, 1, "col.qty.total"))
    End Sub

    <Fact>
    Public Sub OpenPositions_CloseTicketClosesLotsOfIt_ReverseTicketClosesItAllAndOpensTheOtherSide()
        LogIn()
        Dim ticket As PTFormOrderTicketView = OpenTicket()
        Dim listed As Func(Of ComboBox) = Function() Find(Of ComboBox)(ticket, Function(c) c.Items.OfType(Of Models.PTListItem(Of IBTOpenPosition))().Any())
        WaitUntil(Function() listed() IsNot Nothing)
        Dim held As ComboBox = listed()

        held.SelectedItem = held.Items.OfType(Of Models.PTListItem(Of IBTOpenPosition))().Single(Function(p) p.valueObject.OrderNumber = 4001)
        Find(Of Button)(ticket, Function(b) b.Text = "Close").PerformClick()
        Dim closing As PTFormOrderTicketView = Application.OpenForms.OfType(Of PTFormOrderTicketView)().Last()
        WaitUntil(Function() closing.Ticket.CashTab.OrderTypesCollection IsNot Nothing)
        Dim spot As OrderTicketTabViewModel = closing.Ticket.CashTab
        Assert.Equal("Close Position - EUR/USD", closing.Text)
        ' No more lots than the buy of 3 holds; only selling closes it.
        Assert.Equal({"1", "2", "3"}, spot.LotSizesCollection.Select(Function(l) l.display))
        Assert.False(spot.IsContingentExpanderVisible)
        closing.Ticket.BuyButtonClick(TicketViewModel.Tabs.Spot)
        Assert.Equal("Only the side that closes the position can be traded", Status(closing))
        spot.LotSize = 1
        closing.Ticket.SellButtonClick(TicketViewModel.Tabs.Spot)
        Dim result As PTFormOrderResult = Summary()
        Assert.Equal({"Close order 4001", "Sell", "100,000"}, {Cell(result, 0, "col.request"), Cell(result, 0, "col.buy.or.sell"), Cell(result, 0, "col.qty.total")})
        Execute(result)
        result.Close()
        closing.Close()

        held.SelectedItem = held.Items.OfType(Of Models.PTListItem(Of IBTOpenPosition))().Single(Function(p) p.valueObject.OrderNumber = 4002)
        Find(Of Button)(ticket, Function(b) b.Text = "Reverse").PerformClick()
        Dim reversing As PTFormOrderTicketView = Application.OpenForms.OfType(Of PTFormOrderTicketView)().Last()
        WaitUntil(Function() reversing.Ticket.CashTab.OrderTypesCollection IsNot Nothing)
        Assert.Equal("1", reversing.Ticket.CashTab.LotSize.ToString())
        reversing.Ticket.BuyButtonClick(TicketViewModel.Tabs.Spot)
        result = Summary()
        Assert.Equal({"Close order 4002", "Buy"}, {Cell(result, 0, "col.request"), Cell(result, 1, "col.buy.or.sell")})
        Execute(result)
        result.Close()
        reversing.Close()

        Dim now As List(Of IBTPosition) = Positions("1001")
        Assert.Equal(2L, now.Single(Function(p) p.OrderNumber = 4001).Quantity)
        Assert.DoesNotContain(now, Function(p) p.OrderNumber = 4002)
        Assert.Contains(now, Function(p) p.Product = "USDJPY" AndAlso p.isBuy AndAlso p.Quantity = 1)
    End Sub

    <Fact>
    Public Sub Summary_ARefusedOrderShowsItsFailureText_ClosingTheMainWindowClosesTheScreens()
        LogIn()
        Dim ticket As PTFormOrderTicketView = OpenTicket()
        ticket.Ticket.CashTab.LotSize = 60
        ticket.PlaceAnOrder(BridgeTraderBuyIndicator.Buy, True, PTOrder.orderMethods.spot_ticket)

        Execute(Summary())

        Assert.Equal("Order failed: The quantity is out of range", Cell(Summary(), 0, "col.result"))
        ' Closing the main window closes the screens it opened, which no longer wait on its messages.
        Dim result As PTFormOrderResult = Summary()
        ProgramMain.mainForm.Close()
        Assert.True(ticket.IsDisposed AndAlso result.IsDisposed)
    End Sub

    <Fact>
    Public Sub AllowedPositionTypes_OfferTheirOrderTypesAndTimesInForce_CustomLotSizeBecomesTheDefault()
        ' The stand-in allows the demo account 1003 position types 5 and 7 only.
        LogIn("demo")
        Dim ticket As PTFormOrderTicketView = OpenTicket()
        Dim spot As OrderTicketTabViewModel = ticket.Ticket.CashTab
        ' 5 is a limit for the day (EOD), 7 a stop good to the end of the week (GTW); no market order.
        Assert.Equal({"Stop", "Limit"}, spot.OrderTypesCollection.Select(Function(t) t.display))
        Assert.Equal({"GTW"}, spot.OrderTypeExtCollection.Select(Function(t) t.display))
        spot.OrderTypeSelectedIndex = 1
        Assert.Equal({"EOD"}, spot.OrderTypeExtCollection.Select(Function(t) t.display))
        ' The limit price defaults ten increments under the ask: a buy limit stands below the market.
        Dim ask As Double = ticket.Manager(TicketViewModel.Tabs.Spot).GetDisplayedFillPrice(True)
        Assert.InRange(CDbl(spot.RequestedPrice), ask - 0.0015, ask - 0.0005)
        Assert.Equal({"Buy Limit", "Sell Limit"}, {spot.BuyButtonText, spot.SellButtonText})
        spot.RequestedPrice += 0.01D
        ticket.Ticket.BuyButtonClick(TicketViewModel.Tabs.Spot)
        Assert.Equal("The limit price is on the wrong side of the market", Status(ticket))

        spot.LotSizesSelectedIndex = spot.LotSizesCollection.Count - 1
        Dim dialog As PTLotSizeEditDialog = Application.OpenForms.OfType(Of PTLotSizeEditDialog)().Single()
        Find(Of NumericUpDown)(dialog, Function(n) True).Value = 7
        Find(Of Button)(dialog, Function(b) b.Text = "OK").PerformClick()
        WaitUntil(Function() spot.LotSize = 7)
        Assert.Equal(7L, ProgramMain.ptApplication.GetDefaultLotSize())
        Assert.Equal("7", spot.SelectedLotSizeItem.display)
        Assert.Equal("700,000", spot.TotalQuantity)
    End Sub

End Class

''' <summary>The rules the ticket's stop and limit prices and the summary's failure texts rest on.</summary>
Public Class OrderTicketRuleTests

    <Theory>
    <InlineData(BridgeTraderOrderType.Stop, True, 1.1001, 1.1, True)>
    <InlineData(BridgeTraderOrderType.Stop, True, 1.0999, 1.1, False)>
    <InlineData(BridgeTraderOrderType.Stop, False, 1.0999, 1.1, True)>
    <InlineData(BridgeTraderOrderType.Limit, False, 1.1, 1.1, False)>
    <InlineData(BridgeTraderOrderType.Limit, True, 1.0999, 0, False)>
    <InlineData(BridgeTraderOrderType.Market, True, 0, 0, True)>
    Public Sub StopAndLimitPrices_StandOnTheirSideOfTheMarket(ByVal orderType As BridgeTraderOrderType, ByVal isBuy As Boolean, ByVal price As Double, ByVal market As Double, ByVal valid As Boolean)
        Assert.Equal(valid, PTFormOrderTicketView.StopLimitPriceIsValid(orderType, isBuy, price, market))
    End Sub

    <Fact>
    Public Sub DefaultStopAndLimitPrices_TenIncrementsToTheSideTheyMayStand_RoundedToTheProduct()
        Assert.Equal(1.1011, PTFormOrderTicketView.DefaultStopLimitPrice(1.10013, 4, BridgeTraderOrderType.Stop, True), 6)
        Assert.Equal(1.0991, PTFormOrderTicketView.DefaultStopLimitPrice(1.10013, 4, BridgeTraderOrderType.Stop, False), 6)
        Assert.Equal(1.09913, PTFormOrderTicketView.DefaultStopLimitPrice(1.10013, 5, BridgeTraderOrderType.Limit, True), 6)
        Assert.Equal(150.6, PTFormOrderTicketView.DefaultStopLimitPrice(150.5, 2, BridgeTraderOrderType.Limit, False), 6)
        Assert.Equal(150.5, PTFormOrderTicketView.DefaultStopLimitPrice(150.5, 2, BridgeTraderOrderType.Market, False), 6)
    End Sub

    <Fact>
    Public Sub FailureCodes_HaveTheirText_UnknownOnesTheCode()
        Dim strings As New ProTrader.Strings.PTStrings("en")
        Assert.Equal("The order was refused (code 99)", PTOrder.ResultToString(99, strings))
    End Sub

End Class
