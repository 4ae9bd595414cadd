Imports System.Collections.Specialized
Imports System.ComponentModel
Imports BridgeTraderInterfaces
Imports BTLNET
Imports IxroLor
Imports PTPresentation.ViewModels
Imports ProTrader.Base

Namespace Forms
''' <summary>
''' The order ticket for a product and an account (person). Its three tabs (spot, options, two-leg
''' options) each show a TicketViewModel tab, worked by its PTTicketTabManager: order type, time in
''' force, lots, requested price, contingent stop and limit, the Buy and Sell buttons with their
''' prices, and the cost summaries. Buy or Sell checks the order (ValidOrder), builds the batch
''' (PlaceAnOrder) and shows it in the multiple-order summary (PTFormOrderResult), where it is
''' executed. An Open ticket lists the account's open positions; Close and Reverse open a ticket
''' for the position chosen: a Close ticket closes lots of it, a Reverse ticket closes it all and
''' opens the other side. IsBuy is the side of the ticket's order (on Close and Reverse tickets,
''' the side that closes the position).
''' </summary>
Public Class PTFormOrderTicketView
    Inherits PTFormPrices

    ''' <summary>What the status line says (Empty: nothing).</summary>
    Public Enum StatusIds
        Empty
        NoProduct
        NoPerson
        WrongSide
        NoOrderType
        NoTimeInForce
        InvalidLotSize
        NoExpiry
        NoStrike
        NoPrice
        InvalidStopPrice
        InvalidLimitPrice
        InSummary
    End Enum

    ''' <summary>Price increments between the market (or the price given) and a default stop or limit price.</summary>
    Public Const StopLimitDefaultSteps As Integer = 10

    Private ReadOnly mTicket As New TicketViewModel()
    Private ReadOnly mManagers As New Dictionary(Of TicketViewModel.Tabs, PTTicketTabManager)
    Private ReadOnly mViews As New Dictionary(Of TicketViewModel.Tabs, TabView)
    Private ReadOnly mOperation As PTOrderOperationType
    Private ReadOnly mOpenPosition As IBTOpenPosition
    Private ReadOnly mInitialPerson As String
    Private mProduct As String
    Private mSyncing As Boolean

    ''' <summary>The side of the ticket's order: the button last used, or the side that closes the position.</summary>
    Public IsBuy As Boolean = True
    ''' <summary>The product's last spot bid and ask.</summary>
    Public LastBid As Double
    Public LastAsk As Double

    Private ReadOnly pnlTop As New TableLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 4, .Padding = New Padding(4)}
    Private ReadOnly lblProduct As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly cboProduct As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
    Private ReadOnly lblPerson As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly accountSelector As New Controls.PTAccountSelector With {.Width = 140, .Height = 21}
    Private ReadOnly lblMarket As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly lblPosition As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
    Private ReadOnly cboPosition As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 260}
    Private ReadOnly btnClosePosition As New Button With {.AutoSize = True}
    Private ReadOnly btnReversePosition As New Button With {.AutoSize = True}
    Private ReadOnly tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly lblStatus As New Label With {.Dock = DockStyle.Bottom, .Height = 20, .ForeColor = Color.DarkRed}

    ''' <summary>An Open ticket for the product and person.</summary>
    Public Sub New(ByVal product As String, ByVal person As String)
        MyClass.New(product, person, PTOrderOperationType.Open, Nothing)
    End Sub

    ''' <summary>A ticket for the operation; a Close or Reverse ticket works on openPosition.</summary>
    Public Sub New(ByVal product As String, ByVal person As String, ByVal operation As PTOrderOperationType, ByVal openPosition As IBTOpenPosition)
        MyBase.New(False, False, False)
        mProduct = product
        mInitialPerson = person
        mOperation = operation
        mOpenPosition = openPosition
        If operation <> PTOrderOperationType.Open Then IsBuy = Not openPosition.isBuy
        ClientSize = New Size(560, 680)
        StartPosition = FormStartPosition.CenterScreen

        pnlTop.Controls.Add(lblProduct, 0, 0)
        pnlTop.Controls.Add(cboProduct, 1, 0)
        pnlTop.Controls.Add(lblPerson, 2, 0)
        pnlTop.Controls.Add(accountSelector, 3, 0)
        pnlTop.Controls.Add(lblMarket, 1, 1)
        pnlTop.SetColumnSpan(lblMarket, 3)
        pnlTop.Controls.Add(lblPosition, 0, 2)
        pnlTop.Controls.Add(cboPosition, 1, 2)
        pnlTop.SetColumnSpan(cboPosition, 2)
        Dim buttons As New FlowLayoutPanel With {.AutoSize = True}
        buttons.Controls.AddRange(New Control() {btnClosePosition, btnReversePosition})
        pnlTop.Controls.Add(buttons, 3, 2)
        cboProduct.Enabled = operation = PTOrderOperationType.Open
        cboPosition.Enabled = operation = PTOrderOperationType.Open
        buttons.Visible = operation = PTOrderOperationType.Open

        For Each tab As TicketViewModel.Tabs In [Enum].GetValues(GetType(TicketViewModel.Tabs))
            ' A Close or Reverse ticket has the one tab of its position's kind.
            If operation <> PTOrderOperationType.Open AndAlso (tab = TicketViewModel.Tabs.MultiLeg OrElse
                (tab = TicketViewModel.Tabs.Options) <> openPosition.isOption) Then Continue For
            Dim view As New TabView(Me, tab, mTicket.Tab(tab))
            mViews(tab) = view
            Dim page As New TabPage With {.Tag = tab, .AutoScroll = True}
            page.Controls.Add(view)
            tabs.TabPages.Add(page)
        Next
        Controls.AddRange(New Control() {tabs, lblStatus, pnlTop})

        AddHandler cboProduct.SelectedIndexChanged, AddressOf cboProduct_SelectedIndexChanged
        AddHandler tabs.SelectedIndexChanged, Sub() If tabs.SelectedTab IsNot Nothing Then mTicket.SelectedTab = CType(tabs.SelectedTab.Tag, TicketViewModel.Tabs)
        AddHandler btnClosePosition.Click, Sub() OpenPositionTicket(PTOrderOperationType.Close)
        AddHandler btnReversePosition.Click, Sub() OpenPositionTicket(PTOrderOperationType.Reverse)
    End Sub

#Region "What the tab managers read"

    Public ReadOnly Property Product As String
        Get
            Return mProduct
        End Get
    End Property

    ''' <summary>The account the orders are for ("" while none is entered).</summary>
    Public ReadOnly Property PersonNumber As String
        Get
            Return AccountManager.SelectedValue
        End Get
    End Property

    Public ReadOnly Property AccountManager As Utilities.PTAccountSelectorManager
        Get
            Return accountSelector.AccountManager
        End Get
    End Property

    ''' <summary>The account of PersonNumber (Nothing while none is entered).</summary>
    Public ReadOnly Property Account As IBTAccount
        Get
            If PersonNumber = "" Then Return Nothing
            Return mApplication.bridgeTrader.Accounts.GetAccount(PersonNumber)
        End Get
    End Property

    Public ReadOnly Property OperationType As PTOrderOperationType
        Get
            Return mOperation
        End Get
    End Property

    ''' <summary>The position a Close or Reverse ticket works on (Nothing on an Open ticket).</summary>
    Public ReadOnly Property OpenPosition As IBTOpenPosition
        Get
            Return mOpenPosition
        End Get
    End Property

    Public ReadOnly Property Ticket As TicketViewModel
        Get
            Return mTicket
        End Get
    End Property

    Public ReadOnly Property Manager(ByVal tab As TicketViewModel.Tabs) As PTTicketTabManager
        Get
            Return mManagers(tab)
        End Get
    End Property

    Private mScrollExtentChanged As Boolean

    ''' <summary>Set when the tab's content changed its height: the tab lays itself out anew.</summary>
    Public Property IsTicketViewScrollExtentChanged As Boolean
        Get
            Return mScrollExtentChanged
        End Get
        Set(ByVal value As Boolean)
            mScrollExtentChanged = value
            If value AndAlso tabs.SelectedTab IsNot Nothing Then tabs.SelectedTab.PerformLayout()
        End Set
    End Property

#End Region

#Region "Load, language, close"

    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            Dim key As String = "title.order.ticket"
            If mOperation = PTOrderOperationType.Close Then key = "title.close.position"
            If mOperation = PTOrderOperationType.Reverse Then key = "title.reverse.position"
            Dim title As String = mStrings.GetValue(key)
            If Not String.IsNullOrEmpty(mProduct) Then title &= " - " & Models.Application.ApplicationModel.SymbolLongName(mProduct)
            Return title
        End Get
    End Property

    ''' <summary>
    ''' Fills the product list and the account, reads the product's prices, then readies each tab
    ''' (its manager's language and Initialize) and selects the first; a Close ticket offers no more
    ''' lots than the position holds, a Reverse ticket starts with the position's lots.
    ''' </summary>
    Protected Overrides Sub OnLoadCore()
        UpdateLanguage()
        mSyncing = True
        PTListItem(Of String).SetControl(cboProduct, mApplication.companySymbols, mApplication.companySymbols.FindIndex(Function(s) s.value = mProduct))
        With AccountManager
            .OfficeIsVisible = False
            .PersonIsTextBox = True
            .SelectedPerson = If(Base.PTUser.currentUser.isCustomer, Base.PTUser.currentUser.ID, mInitialPerson)
            .PersonIsEnabled = mOperation = PTOrderOperationType.Open AndAlso Not Base.PTUser.currentUser.isCustomer
        End With
        mSyncing = False
        If Not String.IsNullOrEmpty(mProduct) Then mApplication.AddSymbolToRaise(mProduct)
        UpdatePrice(Nothing, False, False)

        For Each tab As TicketViewModel.Tabs In mViews.Keys
            Dim manager As PTTicketTabManager
            Select Case tab
                Case TicketViewModel.Tabs.Spot : manager = New PTSpotTicketTabManager(mTicket, Me)
                Case TicketViewModel.Tabs.Options : manager = New PTOptionsTicketTabManager(mTicket, Me)
                Case Else : manager = New PTMultiLegTicketTabManager(mTicket, Me)
            End Select
            mManagers(tab) = manager
            manager.SetLanguage()
            manager.Initialize()
            If mOperation = PTOrderOperationType.Close Then manager.UpdateLotSizeDataForCloseOrder(mOpenPosition.Quantity)
            If mOperation = PTOrderOperationType.Reverse Then mTicket.Tab(tab).LotSize = mOpenPosition.Quantity
        Next
        AddHandler AccountManager.AccountPanelUpdated, AddressOf OnAccountPanelUpdated
        mTicket.SelectedTab = CType(tabs.TabPages(0).Tag, TicketViewModel.Tabs)
        SetCommission()
        LoadPositions()
        RefreshViews()
        ' The status line tells at once what keeps the order from being placed.
        ValidOrder(IsBuy, False)
    End Sub

    Public Overrides Sub UpdateLanguage()
        lblProduct.Text = mStrings.GetValue("lbl.product")
        lblPerson.Text = mStrings.GetValue("lbl.account")
        lblPosition.Text = mStrings.GetValue("lbl.open.position")
        btnClosePosition.Text = mStrings.GetValue("button.close.position")
        btnReversePosition.Text = mStrings.GetValue("button.reverse.position")
        For Each page As TabPage In tabs.TabPages
            page.Text = mStrings.GetValue("tab.ticket." & CType(page.Tag, TicketViewModel.Tabs).ToString().ToLowerInvariant())
        Next
        For Each view As TabView In mViews.Values
            view.UpdateLanguage()
        Next
        For Each manager As PTTicketTabManager In mManagers.Values
            manager.SetLanguage()
            manager.UpdateLanguage()
        Next
        ShowMarket()
        MyBase.UpdateLanguage()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        RemoveHandler AccountManager.AccountPanelUpdated, AddressOf OnAccountPanelUpdated
        If mPositionsAccount IsNot Nothing Then RemoveHandler mPositionsAccount.Update, AddressOf OnAccountUpdate
        mPositionsAccount = Nothing
        For Each manager As PTTicketTabManager In mManagers.Values
            manager.Close()
        Next
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub OnAccountPanelUpdated(ByVal sender As Object, ByVal e As EventArgs)
        SetCommission()
        LoadPositions()
        BuySellButtonEnabled()
    End Sub

    Private Sub cboProduct_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If mSyncing OrElse cboProduct.SelectedItem Is Nothing Then Exit Sub
        mProduct = DirectCast(cboProduct.SelectedItem, PTListItem(Of String)).value
        mApplication.AddSymbolToRaise(mProduct)
        UpdatePrice(Nothing, False, False)
        For Each manager As PTTicketTabManager In mManagers.Values
            manager.OnOrderTypeSelectionChanged(Me, EventArgs.Empty)
            manager.UpdateTotalQty()
        Next
        SetCommission()
        UpdatePrice(Nothing, False, True)
        Text = DefaultTitle
    End Sub

#End Region

#Region "Prices"

    Protected Overrides Function HasSymbolForUpdate(ByVal Symbol As ISymbol) As Boolean
        Return Symbol IsNot Nothing AndAlso String.Equals(Symbol.Symbol, mProduct, StringComparison.OrdinalIgnoreCase)
    End Function

    Protected Overrides Sub OnFormUpdatePriceCore(ByVal companyPrice As ICompanyPrices)
        UpdatePrice(companyPrice, False, True)
    End Sub

    ''' <summary>
    ''' Takes the product's bid and ask from the prices (Nothing: reads them now), then has each
    ''' tab (or only the selected one) show its quote and, with updateSummaries, its cost summary.
    ''' </summary>
    Public Sub UpdatePrice(ByVal companyPrices As ICompanyPrices, ByVal selectedTabOnly As Boolean, ByVal updateSummaries As Boolean)
        If String.IsNullOrEmpty(mProduct) Then Exit Sub
        Try
            If companyPrices Is Nothing Then companyPrices = mApplication.GetCurrentPrice(mProduct)
            Dim spot As PricesDataProvider.SpotPrice = PricesDataProvider.GetUpdatedSpotPrice(companyPrices)
            LastBid = spot.Bid
            LastAsk = spot.Ask
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "ticket prices of " & mProduct)
        End Try
        ShowMarket()
        For Each pair As KeyValuePair(Of TicketViewModel.Tabs, PTTicketTabManager) In mManagers
            If selectedTabOnly AndAlso pair.Key <> mTicket.SelectedTab Then Continue For
            DirectCast(pair.Value, PTSpotTicketTabManager).OnPriceUpdate(updateSummaries)
        Next
    End Sub

    Private Sub ShowMarket()
        If String.IsNullOrEmpty(mProduct) OrElse LastAsk <= 0 Then
            lblMarket.Text = ""
        Else
            lblMarket.Text = String.Format("{0} {1}   {2} {3}", mStrings.GetValue("col.bid"), Utilities.Format.FormatPrice(LastBid, mProduct, False),
                                           mStrings.GetValue("col.ask"), Utilities.Format.FormatPrice(LastAsk, mProduct, False))
        End If
    End Sub

    ''' <summary>Each tab's commission for its lots: the account's default commission per lot (per leg for options).</summary>
    Public Sub SetCommission()
        For Each pair As KeyValuePair(Of TicketViewModel.Tabs, PTTicketTabManager) In mManagers
            Dim model As OrderTicketTabViewModel = mTicket.Tab(pair.Key)
            Try
                Dim kind As BridgeTraderCommissionType = If(pair.Key = TicketViewModel.Tabs.Spot, BridgeTraderCommissionType.Spot, BridgeTraderCommissionType.Option)
                Dim perLot As Double = Account.DefaultCommission(kind)
                Dim commission As Double = perLot * model.LotSize * Math.Max(1, model.Legs.Count)
                pair.Value.UpdateCommission(commission, commission)
            Catch ex As Exception
                Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "commission of " & PersonNumber)
                model.BuyCommission = ""
                model.SellCommission = ""
            End Try
        Next
    End Sub

#End Region

#Region "Checking and placing orders"

    ''' <summary>The order's side: a Close asked for on a ticket that opens a position is the order that will close it.</summary>
    Private Function OrderSide(ByVal isBuy As Boolean, ByVal operation As PTOrderOperationType) As Boolean
        If operation = PTOrderOperationType.Close AndAlso mOperation <> PTOrderOperationType.Close Then Return Not isBuy
        Return isBuy
    End Function

    ''' <summary>
    ''' The default price of a stop or limit order from the price given: StopLimitDefaultSteps
    ''' increments on the side where the order may stand (a buy stop or sell limit above, a sell
    ''' stop or buy limit below), rounded to the product's decimals. Other order types keep the price.
    ''' </summary>
    Public Function GetStopLimitValue(ByVal price As Double, ByVal product As String, ByVal orderType As BridgeTraderOrderType, ByVal operation As PTOrderOperationType) As Double
        Return DefaultStopLimitPrice(price, Models.Application.ApplicationModel.GetSymbolDecimalPlaces(product), orderType, OrderSide(IsBuy, operation))
    End Function

    Public Shared Function DefaultStopLimitPrice(ByVal price As Double, ByVal decimalPlaces As Integer, ByVal orderType As BridgeTraderOrderType, ByVal orderIsBuy As Boolean) As Double
        Dim offset As Double = If(decimalPlaces >= 4, 0.0001, 0.01) * StopLimitDefaultSteps
        Dim above As Boolean = (orderType = BridgeTraderOrderType.stop) = orderIsBuy
        If orderType = BridgeTraderOrderType.stop OrElse orderType = BridgeTraderOrderType.limit Then price += If(above, offset, -offset)
        Return Math.Round(Math.Max(0, price), decimalPlaces)
    End Function

    ''' <summary>
    ''' True when a stop or limit price stands where it may against the market the order would fill
    ''' at: a buy stop or sell limit above it, a sell stop or buy limit below. Other types always pass.
    ''' </summary>
    Public Shared Function StopLimitPriceIsValid(ByVal orderType As BridgeTraderOrderType, ByVal orderIsBuy As Boolean, ByVal price As Double, ByVal market As Double) As Boolean
        If orderType <> BridgeTraderOrderType.stop AndAlso orderType <> BridgeTraderOrderType.limit Then Return True
        If price <= 0 OrElse market <= 0 Then Return False
        Dim above As Boolean = (orderType = BridgeTraderOrderType.stop) = orderIsBuy
        Return If(above, price > market, price < market)
    End Function

    ''' <summary>
    ''' Checks a stop or limit price of the tab that limitControl belongs to (see
    ''' StopLimitPriceIsValid; the market is that tab's fill price for the order's side). When it
    ''' fails the status line tells why unless silent, and focusControl puts the focus on the control.
    ''' </summary>
    Public Function ValidStopLimit(ByVal orderType As BridgeTraderOrderType, ByVal isBuy As Boolean, ByVal price As Double,
                                   ByVal limitControl As PTTicketTabManager.UpDownControlIds, ByVal operation As PTOrderOperationType,
                                   ByVal focusControl As Boolean, ByVal silent As Boolean) As Boolean
        Dim tab As TicketViewModel.Tabs = TicketViewModel.Tabs.Spot
        If limitControl >= PTTicketTabManager.UpDownControlIds.OptionsStrike Then tab = TicketViewModel.Tabs.Options
        Return ValidStopLimit(tab, orderType, isBuy, price, limitControl, operation, focusControl, silent)
    End Function

    Private Function ValidStopLimit(ByVal tab As TicketViewModel.Tabs, ByVal orderType As BridgeTraderOrderType, ByVal isBuy As Boolean, ByVal price As Double,
                                    ByVal limitControl As PTTicketTabManager.UpDownControlIds, ByVal operation As PTOrderOperationType,
                                    ByVal focusControl As Boolean, ByVal silent As Boolean) As Boolean
        Dim orderIsBuy As Boolean = OrderSide(isBuy, operation)
        If StopLimitPriceIsValid(orderType, orderIsBuy, price, mManagers(tab).GetDisplayedFillPrice(orderIsBuy)) Then Return True
        If Not silent Then UpdateStatus(If(orderType = BridgeTraderOrderType.stop, StatusIds.InvalidStopPrice, StatusIds.InvalidLimitPrice))
        If focusControl AndAlso mViews.ContainsKey(tab) Then mViews(tab).ControlOf(limitControl).Focus()
        Return False
    End Function

    ''' <summary>
    ''' True when the selected tab's order (the Buy side or the Sell side) can be placed: product,
    ''' account, a side that closes the position (Close and Reverse tickets), order type, time in
    ''' force, lots within the limit, expiry and strikes, a price to fill at, and stop, limit and
    ''' contingent prices where they may stand. Unless silent, the status line tells what fails.
    ''' </summary>
    Public Function ValidOrder(ByVal isBuy As Boolean, ByVal silent As Boolean) As Boolean
        Dim tab As TicketViewModel.Tabs = mTicket.SelectedTab
        If Not mViews.ContainsKey(tab) Then Return False
        Dim model As OrderTicketTabViewModel = mTicket.Tab(tab)
        Dim status As StatusIds = CheckOrder(tab, model, isBuy)
        If status <> StatusIds.Empty Then
            If Not silent Then UpdateStatus(status)
            Return False
        End If
        Dim orderType As BridgeTraderOrderType = model.SelectedOrderType.valueObject
        Dim isOption As Boolean = tab <> TicketViewModel.Tabs.Spot
        Dim limitId As PTTicketTabManager.UpDownControlIds = If(isOption, PTTicketTabManager.UpDownControlIds.OptionsLimit, PTTicketTabManager.UpDownControlIds.CashLimit)
        If Not ValidStopLimit(tab, orderType, isBuy, model.RequestedPrice, limitId, mOperation, Not silent, silent) Then Return False
        If model.IsContingentExpanderVisible AndAlso model.IsContingentExpanded Then
            If Not ValidStopLimit(tab, BridgeTraderOrderType.stop, isBuy, model.RequestedContingentStop, limitId + 1, PTOrderOperationType.Close, Not silent, silent) Then Return False
            If Not ValidStopLimit(tab, BridgeTraderOrderType.limit, isBuy, model.RequestedContingentLimit, limitId + 2, PTOrderOperationType.Close, Not silent, silent) Then Return False
        End If
        If Not silent Then UpdateStatus(StatusIds.Empty)
        Return True
    End Function

    Private Function CheckOrder(ByVal tab As TicketViewModel.Tabs, ByVal model As OrderTicketTabViewModel, ByVal isBuy As Boolean) As StatusIds
        If String.IsNullOrEmpty(mProduct) Then Return StatusIds.NoProduct
        If PersonNumber = "" Then Return StatusIds.NoPerson
        If Not SideAllowed(isBuy) Then Return StatusIds.WrongSide
        If model.SelectedOrderType Is Nothing Then Return StatusIds.NoOrderType
        Dim orderType As BridgeTraderOrderType = model.SelectedOrderType.valueObject
        If orderType <> BridgeTraderOrderType.market AndAlso model.SelectedOrderTypeExt Is Nothing Then Return StatusIds.NoTimeInForce
        If model.LotSize <= 0 OrElse (model.LotSizeMax > 0 AndAlso model.LotSize > model.LotSizeMax) Then Return StatusIds.InvalidLotSize
        If model.Legs.Count > 0 AndAlso model.SelectedExpiry Is Nothing Then Return StatusIds.NoExpiry
        If model.Legs.Any(Function(leg) leg.Strike <= 0) Then Return StatusIds.NoStrike
        If (orderType = BridgeTraderOrderType.market OrElse model.Legs.Count > 1) AndAlso mManagers(tab).GetDisplayedFillPrice(isBuy) <= 0 Then Return StatusIds.NoPrice
        Return StatusIds.Empty
    End Function

    ''' <summary>A Close or Reverse ticket only takes the side that closes its position.</summary>
    Private Function SideAllowed(ByVal isBuy As Boolean) As Boolean
        Return mOperation = PTOrderOperationType.Open OrElse isBuy <> mOpenPosition.isBuy
    End Function

    ''' <summary>The Buy or Sell button can be used (the order may still fail ValidOrder's price checks).</summary>
    Public Sub BuySellButtonEnabled()
        For Each view As TabView In mViews.Values
            Dim model As OrderTicketTabViewModel = view.Model
            Dim ready As Boolean = Not String.IsNullOrEmpty(mProduct) AndAlso PersonNumber <> "" AndAlso model.SelectedOrderType IsNot Nothing AndAlso
                                   model.LotSize > 0 AndAlso Not (mManagers.ContainsKey(view.Tab) AndAlso mManagers(view.Tab).IsOrderInProgress)
            view.btnBuy.Enabled = ready AndAlso SideAllowed(True)
            view.btnSell.Enabled = ready AndAlso SideAllowed(False)
        Next
    End Sub

    Public Sub ProcessOrderBuy(ByVal method As PTOrder.orderMethods)
        ProcessOrder(True, method)
    End Sub

    Public Sub ProcessOrderSell(ByVal method As PTOrder.orderMethods)
        ProcessOrder(False, method)
    End Sub

    Private Sub ProcessOrder(ByVal isBuy As Boolean, ByVal method As PTOrder.orderMethods)
        If mOperation = PTOrderOperationType.Open Then Me.IsBuy = isBuy
        If Not ValidOrder(isBuy, False) Then Exit Sub
        PlaceAnOrder(If(isBuy, BridgeTraderBuyIndicator.Buy, BridgeTraderBuyIndicator.Sell), True, method)
    End Sub

    Private Shared Function TabOf(ByVal method As PTOrder.orderMethods) As TicketViewModel.Tabs
        Select Case method
            Case PTOrder.orderMethods.spot_ticket : Return TicketViewModel.Tabs.Spot
            Case PTOrder.orderMethods.option_ticket : Return TicketViewModel.Tabs.Options
            Case Else : Return TicketViewModel.Tabs.MultiLeg
        End Select
    End Function

    ''' <summary>
    ''' The orders of the tab the method names, on the side given: on a Close ticket a close of the
    ''' lots chosen, on a Reverse ticket a close of the whole position and the open order, else the
    ''' open order (two option legs on the multi-leg tab, a Sell turning each leg's side round).
    ''' With showSummary they go to a multiple-order summary to be executed; with more than one open
    ''' order there, it sets one lot size for them all.
    ''' </summary>
    Public Function PlaceAnOrder(ByVal buyIndicator As BridgeTraderBuyIndicator, ByVal showSummary As Boolean, ByVal method As PTOrder.orderMethods) As IOrders
        Dim tab As TicketViewModel.Tabs = TabOf(method)
        Dim model As OrderTicketTabViewModel = mTicket.Tab(tab)
        Dim isBuy As Boolean = buyIndicator = BridgeTraderBuyIndicator.Buy
        Dim orderType As BridgeTraderOrderType = model.SelectedOrderType.valueObject
        Dim timeInForce As BridgeTraderTimeInForce = If(model.SelectedOrderTypeExt Is Nothing, BridgeTraderTimeInForce.market, model.SelectedOrderTypeExt.valueObject)
        Dim stopOrLimit As Boolean = orderType = BridgeTraderOrderType.stop OrElse orderType = BridgeTraderOrderType.limit
        Dim manager As PTTicketTabManager = mManagers(tab)
        Dim orders As IOrders = New COrders()

        If mOperation <> PTOrderOperationType.Open Then
            Dim close As IOrderClose = New COrderClose()
            close.ClientOrderID = Guid.NewGuid().ToString()
            close.OpenTransactionNumber = CStr(mOpenPosition.OrderNumber)
            If mOperation = PTOrderOperationType.Close Then close.Quantity = CInt(model.LotSize)
            close.OrderType = orderType
            close.TimeInForce = timeInForce
            close.RequestedPrice = If(stopOrLimit, CDbl(model.RequestedPrice), manager.GetDisplayedFillPrice(isBuy))
            orders.Add(close)
        End If

        If mOperation <> PTOrderOperationType.Close Then
            Dim legs As Integer = Math.Max(1, model.Legs.Count)
            For i As Integer = 0 To legs - 1
                Dim open As IOrderOpen
                Dim side As Boolean = isBuy
                Dim price As Double = manager.GetDisplayedFillPrice(isBuy)
                If model.Legs.Count = 0 Then
                    open = New COrderOpenSpot()
                Else
                    Dim leg As OrderTicketTabViewModel.OptionLeg = model.Legs(i)
                    side = If(isBuy, leg.IsBuy, Not leg.IsBuy)
                    Dim opt As IOrderOpenOption = New COrderOpenOption()
                    opt.Strike = CDbl(leg.Strike)
                    opt.ExpireDate = model.SelectedExpiry.valueObject
                    opt.OptionType = If(leg.IsCall, BridgeTraderOptionType.Call, BridgeTraderOptionType.Put)
                    If legs > 1 Then price = DirectCast(manager, PTOptionsTicketTabManager).LegPrice(i, side)
                    open = opt
                End If
                open.ClientOrderID = Guid.NewGuid().ToString()
                open.PersonNumber = PersonNumber
                open.Symbol = mProduct
                open.Quantity = CInt(model.LotSize)
                open.BuyIndicator = If(side, BridgeTraderBuyIndicator.Buy, BridgeTraderBuyIndicator.Sell)
                open.OrderType = orderType
                open.TimeInForce = timeInForce
                open.RequestedPrice = If(stopOrLimit AndAlso legs = 1, CDbl(model.RequestedPrice), price)
                If model.IsContingentExpanderVisible AndAlso model.IsContingentExpanded Then
                    SetContingent(open.ContingentStop, model.RequestedContingentStop, model.SelectedContingentStopExt)
                    SetContingent(open.ContingentLimit, model.RequestedContingentLimit, model.SelectedContingentLimitExt)
                End If
                orders.Add(open)
            Next
        End If

        If showSummary Then
            Dim openOrders As Integer = orders.Cast(Of IOrder)().Count(Function(o) TypeOf o Is IOrderOpen)
            Dim summary As New PTFormOrderResult(False, False, orders, openOrders > 1, method)
            If Main.Main.mainForm IsNot Nothing Then summary.Show(Main.Main.mainForm) Else summary.Show()
            UpdateStatus(StatusIds.InSummary)
        End If
        Return orders
    End Function

    Private Shared Sub SetContingent(ByVal leg As IOrderContingent, ByVal price As Decimal, ByVal timeInForce As PTListItem(Of BridgeTraderTimeInForce))
        If timeInForce Is Nothing Then Exit Sub
        leg.RequestedPrice = CDbl(price)
        leg.TimeInForce = timeInForce.valueObject
    End Sub

    Public Sub UpdateStatus(ByVal status As StatusIds)
        lblStatus.Text = If(status = StatusIds.Empty, "", mStrings.GetValue("status.ticket." & status.ToString().ToLowerInvariant()))
    End Sub

#End Region

#Region "Open positions"

    ''' <summary>
    ''' Lists the account's open positions, read on a pool thread, and again each time the account
    ''' tells of an update (the first read has the account load its positions from the server).
    ''' </summary>
    Private Sub LoadPositions()
        If mOperation <> PTOrderOperationType.Open Then
            cboPosition.Items.Clear()
            cboPosition.Items.Add(PositionText(mOpenPosition))
            cboPosition.SelectedIndex = 0
            Exit Sub
        End If
        If mPositionsAccount IsNot Nothing Then RemoveHandler mPositionsAccount.Update, AddressOf OnAccountUpdate
        mPositionsAccount = Nothing
        cboPosition.Items.Clear()
        If PersonNumber = "" Then Exit Sub
        Try
            mPositionsAccount = Account
            AddHandler mPositionsAccount.Update, AddressOf OnAccountUpdate
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "account " & PersonNumber)
            Exit Sub
        End Try
        OnAccountUpdate(Nothing)
    End Sub

    Private mPositionsAccount As IBTAccount

    Private Sub OnAccountUpdate(ByVal e As accountUpdateEventArgs)
        Dim account As IBTAccount = mPositionsAccount
        If account Is Nothing Then Exit Sub
        Threading.ThreadPool.QueueUserWorkItem(
            Sub(state)
                Dim positions As New List(Of IBTOpenPosition)
                Try
                    For Each position As IBTPosition In account.OpenPositions()
                        If TypeOf position Is IBTOpenPosition AndAlso position.isFilled AndAlso position.Quantity > 0 Then positions.Add(DirectCast(position, IBTOpenPosition))
                    Next
                Catch ex As Exception
                    Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "open positions of " & account.AccountNumber)
                End Try
                If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New Action(Sub() ShowPositions(account, positions)))
            End Sub)
    End Sub

    Private Sub ShowPositions(ByVal account As IBTAccount, ByVal positions As List(Of IBTOpenPosition))
        If account IsNot mPositionsAccount Then Exit Sub
        cboPosition.Items.Clear()
        For Each position As IBTOpenPosition In positions
            cboPosition.Items.Add(New PTListItem(Of IBTOpenPosition)(position, PositionText(position)))
        Next
        If cboPosition.Items.Count > 0 Then cboPosition.SelectedIndex = 0
    End Sub

    Private Function PositionText(ByVal position As IBTOpenPosition) As String
        Dim text As String = String.Format("{0}  {1}  {2} {3}", position.OrderNumber, Models.Application.ApplicationModel.SymbolLongName(position.Product),
                                           mStrings.GetValue(If(position.isBuy, "lbl.buy", "lbl.sell")), position.Quantity)
        If position.isOption Then text &= String.Format("  {0} {1}", position.Strike, mStrings.GetValue(If(position.isCall, "lbl.call", "lbl.put")))
        Return text & "  @ " & position.Filled
    End Function

    ''' <summary>Opens a Close or Reverse ticket for the open position chosen.</summary>
    Private Sub OpenPositionTicket(ByVal operation As PTOrderOperationType)
        Dim item As PTListItem(Of IBTOpenPosition) = TryCast(cboPosition.SelectedItem, PTListItem(Of IBTOpenPosition))
        If item Is Nothing Then Exit Sub
        Dim position As IBTOpenPosition = item.valueObject
        Main.Main.mainForm.OpenScreen(New PTFormOrderTicketView(position.Product, position.AccountNumber, operation, position), GetType(Global.ProTrader.Workspace.PTWorkspaceWinOrderTicket))
    End Sub

#End Region

#Region "Showing the view models"

    ''' <summary>Shows every tab's view model in its controls (on the window's thread).</summary>
    Friend Sub RefreshViews()
        If IsDisposed Then Exit Sub
        If InvokeRequired Then
            If IsHandleCreated Then BeginInvoke(New Action(AddressOf RefreshViews))
            Exit Sub
        End If
        For Each view As TabView In mViews.Values
            view.RefreshControls()
        Next
        BuySellButtonEnabled()
    End Sub

    ''' <summary>
    ''' One tab's controls over its view model: the expiry and legs (option tabs), order type, time in
    ''' force, lots, quantity, requested price, contingent stop and limit, the Buy and Sell buttons
    ''' and the cost summary. A change of the model refreshes the controls; a change made in a
    ''' control goes to the model.
    ''' </summary>
    Friend Class TabView
        Inherits TableLayoutPanel

        Friend ReadOnly Tab As TicketViewModel.Tabs
        Friend ReadOnly Model As OrderTicketTabViewModel
        Private ReadOnly mOwner As PTFormOrderTicketView
        Private mSyncing As Boolean
        Private ReadOnly mCaptions As New List(Of KeyValuePair(Of Label, String))
        Private ReadOnly mSummary As New Dictionary(Of String, Label)

        Friend ReadOnly cboExpiry As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        Friend ReadOnly cboLegSide As New List(Of ComboBox)
        Friend ReadOnly cboLegType As New List(Of ComboBox)
        Friend ReadOnly updLegStrike As New List(Of NumericUpDown)
        Friend ReadOnly cboOrderType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
        Friend ReadOnly cboTimeInForce As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
        Friend ReadOnly cboLots As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 120}
        Friend ReadOnly lblTotalQuantity As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
        Friend ReadOnly updPrice As New NumericUpDown With {.Width = 120, .ThousandsSeparator = True}
        Friend ReadOnly chkContingent As New CheckBox With {.AutoSize = True}
        Friend ReadOnly updStop As New NumericUpDown With {.Width = 120}
        Friend ReadOnly cboStopTimeInForce As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
        Friend ReadOnly updLimit As New NumericUpDown With {.Width = 120}
        Friend ReadOnly cboLimitTimeInForce As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
        Friend ReadOnly btnBuy As New Button With {.Size = New Size(150, 58), .BackColor = Color.LightSteelBlue}
        Friend ReadOnly btnSell As New Button With {.Size = New Size(150, 58), .BackColor = Color.MistyRose}
        Private ReadOnly mToolTip As New ToolTip()
        Private ReadOnly mContingentRows As New List(Of Control)

        Private Shared ReadOnly SummaryRows As String() = {"CostSummaryHeader", "Cost", "CommissionsAndFees", "TotalCost", "AdditionalMarginRequired",
                                                             "ResultingCashBalance", "ResultingMarginRequired", "ResultingMarginUtilization"}

        Friend Sub New(ByVal owner As PTFormOrderTicketView, ByVal tab As TicketViewModel.Tabs, ByVal model As OrderTicketTabViewModel)
            mOwner = owner
            Me.Tab = tab
            Me.Model = model
            AutoSize = True
            Dock = DockStyle.Top
            ColumnCount = 3
            Padding = New Padding(6)

            If model.Legs.Count > 0 Then AddRow("lbl.expiry", cboExpiry)
            For i As Integer = 0 To model.Legs.Count - 1
                Dim side As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 60, .Visible = model.Legs.Count > 1}
                Dim type As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 60}
                Dim strike As New NumericUpDown With {.Width = 100}
                cboLegSide.Add(side) : cboLegType.Add(type) : updLegStrike.Add(strike)
                Dim leg As New FlowLayoutPanel With {.AutoSize = True, .Margin = New Padding(0)}
                leg.Controls.AddRange(New Control() {side, type, strike})
                AddRow("lbl.strike", leg)
                Dim index As Integer = i
                AddHandler side.SelectedIndexChanged, Sub() If Not mSyncing Then model.Legs(index).IsBuy = side.SelectedIndex = 0
                AddHandler type.SelectedIndexChanged, Sub() If Not mSyncing Then model.Legs(index).IsCall = type.SelectedIndex = 0
                AddHandler strike.ValueChanged, Sub() If Not mSyncing Then model.Legs(index).Strike = strike.Value
            Next
            AddRow("lbl.order.type", cboOrderType, cboTimeInForce)
            ' On the multi-leg tab the lots are set in the multiple-order summary, for all legs at once.
            If tab <> TicketViewModel.Tabs.MultiLeg Then AddRow("lbl.lots.titlecase", cboLots)
            AddRow("lbl.quantity", lblTotalQuantity)
            AddRow("lbl.requested.price", updPrice)
            AddRow(Nothing, chkContingent)
            mContingentRows.Add(AddRow("lbl.order.stop", updStop, cboStopTimeInForce))
            mContingentRows.Add(AddRow("lbl.order.limit", updLimit, cboLimitTimeInForce))
            Dim buttons As New FlowLayoutPanel With {.AutoSize = True}
            buttons.Controls.AddRange(New Control() {btnSell, btnBuy})
            Controls.Add(buttons, 0, RowCount)
            SetColumnSpan(buttons, 3)
            RowCount += 1
            AddSummary()

            AddHandler cboOrderType.SelectedIndexChanged, Sub() If Not mSyncing Then model.OrderTypeSelectedIndex = cboOrderType.SelectedIndex
            AddHandler cboTimeInForce.SelectedIndexChanged, Sub() If Not mSyncing Then model.OrderTypeExtSelectedIndex = cboTimeInForce.SelectedIndex
            AddHandler cboLots.SelectedIndexChanged, Sub() If Not mSyncing Then model.LotSizesSelectedIndex = cboLots.SelectedIndex
            AddHandler cboLots.Validated, AddressOf LotsTyped
            AddHandler cboLots.KeyDown, Sub(sender, e) If e.KeyCode = Keys.Enter Then LotsTyped(sender, e)
            AddHandler updPrice.ValueChanged, Sub() If Not mSyncing Then model.RequestedPrice = updPrice.Value
            AddHandler chkContingent.CheckedChanged, Sub() If Not mSyncing Then model.IsContingentExpanded = chkContingent.Checked
            AddHandler updStop.ValueChanged, Sub() If Not mSyncing Then model.RequestedContingentStop = updStop.Value
            AddHandler updLimit.ValueChanged, Sub() If Not mSyncing Then model.RequestedContingentLimit = updLimit.Value
            AddHandler cboStopTimeInForce.SelectedIndexChanged, Sub() If Not mSyncing Then model.ContingentStopExtSelectedIndex = cboStopTimeInForce.SelectedIndex
            AddHandler cboLimitTimeInForce.SelectedIndexChanged, Sub() If Not mSyncing Then model.ContingentLimitExtSelectedIndex = cboLimitTimeInForce.SelectedIndex
            AddHandler cboExpiry.SelectedIndexChanged, Sub() If Not mSyncing Then model.ExpirySelectedIndex = cboExpiry.SelectedIndex
            AddHandler btnBuy.Click, Sub() owner.mTicket.BuyButtonClick(tab)
            AddHandler btnSell.Click, Sub() owner.mTicket.SellButtonClick(tab)
            AddHandler model.PropertyChanged, Sub(sender, e)
                                                  ' The commission goes with the lots.
                                                  If e.PropertyName = NameOf(OrderTicketTabViewModel.LotSize) Then owner.SetCommission()
                                                  owner.RefreshViews()
                                              End Sub
            AddHandler model.LotSizesCollection.CollectionChanged, Sub() owner.RefreshViews()
        End Sub

        ''' <summary>A row: its caption (a string key) and controls; returns the row's first control.</summary>
        Private Function AddRow(ByVal captionKey As String, ByVal ParamArray controls As Control()) As Control
            Dim row As Integer = RowCount
            If captionKey IsNot Nothing Then
                Dim caption As New Label With {.AutoSize = True, .Anchor = AnchorStyles.Left}
                mCaptions.Add(New KeyValuePair(Of Label, String)(caption, captionKey))
                Me.Controls.Add(caption, 0, row)
            End If
            For i As Integer = 0 To controls.Length - 1
                Me.Controls.Add(controls(i), i + 1, row)
            Next
            RowCount += 1
            Return controls(0)
        End Function

        Private Sub AddSummary()
            ' The Sell button's (Bid) column, then the Buy button's (Ask), as the buttons stand.
            Dim grid As New TableLayoutPanel With {.AutoSize = True, .ColumnCount = 3, .CellBorderStyle = TableLayoutPanelCellBorderStyle.Single}
            For Each column As KeyValuePair(Of Integer, String) In {New KeyValuePair(Of Integer, String)(1, "lbl.sell"), New KeyValuePair(Of Integer, String)(2, "lbl.buy")}
                Dim heading As New Label With {.AutoSize = True, .Font = New Font(Font, FontStyle.Bold)}
                mCaptions.Add(New KeyValuePair(Of Label, String)(heading, column.Value))
                grid.Controls.Add(heading, column.Key, 0)
            Next
            For i As Integer = 0 To SummaryRows.Length - 1
                Dim caption As New Label With {.AutoSize = True}
                mCaptions.Add(New KeyValuePair(Of Label, String)(caption, "lbl.summary." & SummaryRows(i).ToLowerInvariant()))
                grid.Controls.Add(caption, 0, i + 1)
                For Each side As String In {"Ask", "Bid"}
                    Dim value As New Label With {.AutoSize = True, .MinimumSize = New Size(120, 0), .TextAlign = ContentAlignment.MiddleRight}
                    mSummary(side & SummaryRows(i)) = value
                    grid.Controls.Add(value, If(side = "Bid", 1, 2), i + 1)
                Next
            Next
            Controls.Add(grid, 0, RowCount)
            SetColumnSpan(grid, 3)
            RowCount += 1
        End Sub

        ''' <summary>Typed lots (not an entry of the list) become the tab's lot size.</summary>
        Private Sub LotsTyped(ByVal sender As Object, ByVal e As EventArgs)
            Dim lots As Long
            If mSyncing OrElse cboLots.SelectedIndex >= 0 OrElse Not Long.TryParse(cboLots.Text, lots) Then Exit Sub
            Model.LotSize = lots
        End Sub

        Friend Sub UpdateLanguage()
            For Each caption As KeyValuePair(Of Label, String) In mCaptions
                caption.Key.Text = mOwner.mStrings.GetValue(caption.Value)
            Next
            chkContingent.Text = mOwner.mStrings.GetValue("lbl.contingent.orders")
            mSyncing = True
            For i As Integer = 0 To cboLegSide.Count - 1
                FillTexts(cboLegSide(i), "lbl.buy", "lbl.sell")
                FillTexts(cboLegType(i), "lbl.call", "lbl.put")
            Next
            mSyncing = False
            RefreshControls()
        End Sub

        Private Sub FillTexts(ByVal combo As ComboBox, ByVal first As String, ByVal second As String)
            Dim index As Integer = combo.SelectedIndex
            combo.Items.Clear()
            combo.Items.Add(mOwner.mStrings.GetValue(first))
            combo.Items.Add(mOwner.mStrings.GetValue(second))
            combo.SelectedIndex = index
        End Sub

        ''' <summary>The control a manager's up-down control id stands for.</summary>
        Friend Function ControlOf(ByVal id As PTTicketTabManager.UpDownControlIds) As Control
            Select Case id
                Case PTTicketTabManager.UpDownControlIds.CashContStop, PTTicketTabManager.UpDownControlIds.OptionsContStop : Return updStop
                Case PTTicketTabManager.UpDownControlIds.CashContLimit, PTTicketTabManager.UpDownControlIds.OptionsContLimit : Return updLimit
                Case PTTicketTabManager.UpDownControlIds.OptionsStrike : Return If(updLegStrike.Count > 0, updLegStrike(0), updPrice)
                Case Else : Return updPrice
            End Select
        End Function

        ''' <summary>Shows the model in the controls (the controls' own events are ignored meanwhile).</summary>
        Friend Sub RefreshControls()
            mSyncing = True
            Try
                FillCombo(cboOrderType, Model.OrderTypesCollection, Model.OrderTypeSelectedIndex)
                FillCombo(cboTimeInForce, Model.OrderTypeExtCollection, Model.OrderTypeExtSelectedIndex)
                cboTimeInForce.Enabled = Model.IsOrderTypeExtComboBoxEnabled
                mToolTip.SetToolTip(cboTimeInForce, Model.OrderTypeExtToolTipText)
                FillCombo(cboLots, Model.LotSizesCollection, Model.LotSizesSelectedIndex)
                If Model.LotSizesSelectedIndex < 0 AndAlso Not cboLots.Focused Then cboLots.Text = If(Model.LotSize > 0, Model.LotSize.ToString(), "")
                SetText(lblTotalQuantity, Model.TotalQuantity)
                SetUpDown(updPrice, Model.RequestedPriceMinimum, Model.RequestedPriceMaximum, Model.RequestedPriceIncrement, Model.RequestedPriceDecimalPlaces, Model.RequestedPrice)
                updPrice.Enabled = Model.IsRequestedPriceControlEnabled
                chkContingent.Visible = Model.IsContingentExpanderVisible
                chkContingent.Checked = Model.IsContingentExpanded
                For Each row As Control In mContingentRows
                    Dim visible As Boolean = Model.IsContingentExpanderVisible AndAlso Model.IsContingentExpanded
                    row.Visible = visible
                    GetControlFromPosition(0, GetRow(row)).Visible = visible
                    GetControlFromPosition(2, GetRow(row)).Visible = visible
                Next
                SetUpDown(updStop, Model.RequestedContingentStopMinimum, Model.RequestedContingentStopMaximum, Model.RequestedContingentStopIncrement,
                          Model.RequestedContingentStopDecimalPlaces, Model.RequestedContingentStop)
                SetUpDown(updLimit, Model.RequestedContingentLimitMinimum, Model.RequestedContingentLimitMaximum, Model.RequestedContingentLimitIncrement,
                          Model.RequestedContingentLimitDecimalPlaces, Model.RequestedContingentLimit)
                FillCombo(cboStopTimeInForce, Model.ContingentStopExtCollection, Model.ContingentStopExtSelectedIndex)
                FillCombo(cboLimitTimeInForce, Model.ContingentLimitExtCollection, Model.ContingentLimitExtSelectedIndex)
                SetText(btnBuy, ButtonText(Model.BuyButtonText, Model.BuyPrice, Model.BuyCommission))
                SetText(btnSell, ButtonText(Model.SellButtonText, Model.SellPrice, Model.SellCommission))
                For Each pair As KeyValuePair(Of String, Label) In mSummary
                    SetText(pair.Value, CStr(CallByName(Model, pair.Key, CallType.Get)))
                Next
                FillCombo(cboExpiry, Model.ExpiryCollection, Model.ExpirySelectedIndex)
                For i As Integer = 0 To Model.Legs.Count - 1
                    Dim leg As OrderTicketTabViewModel.OptionLeg = Model.Legs(i)
                    If cboLegSide(i).Items.Count > 0 Then cboLegSide(i).SelectedIndex = If(leg.IsBuy, 0, 1)
                    If cboLegType(i).Items.Count > 0 Then cboLegType(i).SelectedIndex = If(leg.IsCall, 0, 1)
                    Dim increment As Decimal = If(Model.StrikeIncrement > 0, Model.StrikeIncrement, 0.0001D)
                    SetUpDown(updLegStrike(i), 0, 2000000000D, increment, Math.Max(Model.StrikeDecimalPlaces, 4), leg.Strike)
                Next
            Finally
                mSyncing = False
            End Try
        End Sub

        Private Shared Function ButtonText(ByVal caption As String, ByVal price As String, ByVal commission As String) As String
            Dim text As String = caption & vbCrLf & price
            If Not String.IsNullOrEmpty(commission) Then text &= vbCrLf & "(" & commission & ")"
            Return text
        End Function

        Private Shared Sub SetText(ByVal control As Control, ByVal text As String)
            If control.Text <> If(text, "") Then control.Text = If(text, "")
        End Sub

        ''' <summary>Fills the combo with the list's items unless it holds them already, then selects the index.</summary>
        Private Shared Sub FillCombo(ByVal combo As ComboBox, ByVal items As IList, ByVal index As Integer)
            Dim same As Boolean = items IsNot Nothing AndAlso combo.Items.Count = items.Count
            If same Then
                For i As Integer = 0 To items.Count - 1
                    If combo.Items(i) IsNot items(i) Then same = False : Exit For
                Next
            End If
            If Not same Then
                combo.BeginUpdate()
                combo.Items.Clear()
                If items IsNot Nothing Then
                    For Each item As Object In items
                        If item IsNot Nothing Then combo.Items.Add(item)
                    Next
                End If
                combo.EndUpdate()
            End If
            Dim wanted As Integer = If(index < combo.Items.Count, index, -1)
            If combo.SelectedIndex <> wanted Then combo.SelectedIndex = wanted
        End Sub

        ''' <summary>The up-down's range, step and decimals, then its value (kept within the range).</summary>
        Private Shared Sub SetUpDown(ByVal box As NumericUpDown, ByVal minimum As Decimal, ByVal maximum As Decimal, ByVal increment As Decimal,
                                     ByVal decimalPlaces As Integer, ByVal value As Decimal)
            If maximum <= minimum Then maximum = 2000000000D
            If box.Maximum <> maximum Then box.Maximum = maximum
            If box.Minimum <> minimum Then box.Minimum = minimum
            If increment > 0 AndAlso box.Increment <> increment Then box.Increment = increment
            Dim places As Integer = Math.Max(0, Math.Min(10, decimalPlaces))
            If box.DecimalPlaces <> places Then box.DecimalPlaces = places
            Dim shown As Decimal = Math.Max(minimum, Math.Min(maximum, value))
            If box.Value <> shown Then box.Value = shown
        End Sub
    End Class

#End Region

End Class
End Namespace
