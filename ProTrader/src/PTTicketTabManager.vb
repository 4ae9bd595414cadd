Option Strict Off

Imports System.Drawing.Color
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports BridgeTraderInterfaces
Imports IxroLor
Imports EvtaTro.ProTrader.Model.Interfaces
Imports PTPresentation.ViewModels
Imports ProTrader.Base
Imports ProTrader.Models
Imports ProTrader.Models.Application
Imports ProTrader.Utilities.Format
Imports ProTrader.Forms

''' <summary>
''' Abstract base class for Spot, Options, and Multi-Leg Options Order Ticket Tabs.
''' </summary>
Public MustInherit Class PTTicketTabManager

#Region "Constants"
    ''' <summary>
    ''' Up to twelve decimals, no trailing zeros. For example, 1234.5 shows as "1,234.5".
    ''' </summary>
    Protected Const CostSummaryPriceFormatString As String = "{0:#,0.############}"

    ''' <summary>
    ''' Always two decimals. For example, 1234.5 shows as "1,234.50".
    ''' </summary>
    Protected Const CostPriceFormatString As String = "{0:#,0.00}"
#End Region

#Region "Attributes"
    ''' <summary>
    ''' The maximum number of successive margin update attempts.
    ''' </summary>
    Private Const marginUpdateMaxAttempts As Integer = 5
    ''' <summary>
    ''' The <see cref="TicketViewModel"/> that represent the viewmodel of the entire ticket.
    ''' </summary>
    Protected tktViewModel As TicketViewModel
    Protected ReadOnly mTab As TicketViewModel.Tabs
    Private ReadOnly mTabOrderMethod As PTOrder.orderMethods = PTOrder.orderMethods.unspecified
    Private ReadOnly mTabOrderLimitType As UpDownControlIds
    Protected baseViewModel As OrderTicketTabViewModel
    Protected formOrderTicketView As PTFormOrderTicketView
    Protected mSellText As String = "Sell"
    Protected mBuyText As String = "Buy"
    Private mEODText As String = "EOD"
    Private mGTCText As String = "GTC"
    Private mGTWText As String = "GTW"
    Private mMarketText As String = "MARKET"
    ''' <summary>
    ''' 2,000,000,000 stays below Integer.MaxValue, which is 2,147,483,647.
    ''' </summary>
    Protected mMAX_VALUE As Integer = 2000000000
#End Region

#Region "Properties"
    ''' <summary>
    ''' True is an order is in progress.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property IsOrderInProgress() As Boolean = False

    ''' <summary>
    ''' The localized strings of the application.
    ''' </summary>
    Protected ReadOnly Property mStrings As Strings.PTStrings
        Get
            ' This is read on each use, so strings change as soon as the application language
            ' changes.
            Return Main.Main.Strings
        End Get
    End Property

    ''' <summary>
    ''' The account implementing the order for this tab.
    ''' </summary>
    ''' <remarks></remarks>
    Protected mOrderAccount As IBTAccount

    ''' <summary>
    ''' True if <see cref="UpdateCostSummary"/> has been called and is unable to
    ''' update the bid and ask summary panes due to the presence of an order in
    ''' progress. The bid and ask summary panes will be updated when the
    ''' <see cref="PTFormOrderTicketView.OrderTicketView.orderMonitor_OrderUpdateEvent"/> occurs
    ''' when a child order is rejected.
    ''' </summary>
    ''' <remarks></remarks>
    Private isMarginUpdatePending As Boolean = False

    ''' <summary>
    ''' The object that updates the margin values in the bid and ask summary panes.
    ''' </summary>
    ''' <remarks></remarks>
    Private marginBackgroundWorker As New BackgroundWorker

    ''' <summary>
    ''' True if an update to the calculated margin values is requested and the
    ''' background worker is already running.
    ''' </summary>
    ''' <remarks></remarks>
    Private isMarginUpdateInProgress As Boolean = False

    ''' <summary>
    ''' The number of attempts that were made to calculate margin and failed.
    ''' This value resets one successful calculation.
    ''' </summary>
    ''' <remarks></remarks>
    Private marginUpdateAttempts As Integer = -1

    ''' <summary>
    ''' True in <see cref="UpdateCostSummary"/> will call <see cref="AsyncUpdateMargin"/>
    ''' regardless of the current bid and ask prices; false if <see cref="AsyncUpdateMargin"/>
    ''' is only called when the ask price is not decreasing, and the bid price is not rising.
    ''' </summary>
    ''' <remarks></remarks>
    Public CostSummaryMarginUpdateOnPriceUpdate As Boolean = False
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Base constructor for the spot, options, and multi-leg tab implementations.
    ''' </summary>
    ''' <param name="alltabsViewModel">The ticket view model.</param>
    ''' <param name="tab">The tab represented by this class instance.</param>
    ''' <param name="formOrderTicketHost">The tab's host form instance.</param>
    ''' <remarks></remarks>
    Protected Sub New(ByRef alltabsViewModel As TicketViewModel, _
                      ByVal tab As TicketViewModel.Tabs, _
                      ByRef formOrderTicketHost As PTFormOrderTicketView)
        ' Every handler attached here is held by the view models. Close must remove each one
        ' with the same event and delegate.
        MyBase.New()
        Me.tktViewModel = alltabsViewModel
        Me.mTab = tab
        Me.formOrderTicketView = formOrderTicketHost
        Select Case tab
            Case TicketViewModel.Tabs.Spot
                baseViewModel = alltabsViewModel.CashTab
                mTabOrderLimitType = UpDownControlIds.CashLimit
                mTabOrderMethod = PTOrder.orderMethods.spot_ticket
                AddHandler tktViewModel.CashBuyButtonClick, AddressOf OnBuyButtonClick
                AddHandler tktViewModel.CashSellButtonClick, AddressOf OnSellButtonClick
            Case TicketViewModel.Tabs.Options
                baseViewModel = alltabsViewModel.OptionsTab
                mTabOrderLimitType = UpDownControlIds.OptionsLimit
                mTabOrderMethod = PTOrder.orderMethods.option_ticket
                AddHandler tktViewModel.OptionsBuyButtonClick, AddressOf OnBuyButtonClick
                AddHandler tktViewModel.OptionsSellButtonClick, AddressOf OnSellButtonClick
            Case TicketViewModel.Tabs.MultiLeg
                ' Multi-leg sets neither the order method nor the limit control id. They stay
                ' at unspecified and at the first enum member, CashLimit.
                baseViewModel = alltabsViewModel.MultilegOptionsTab
                AddHandler tktViewModel.MultilegBuyButtonClick, AddressOf OnBuyButtonClick
                AddHandler tktViewModel.MultilegSellButtonClick, AddressOf OnSellButtonClick
        End Select

        'add event handlers
        AddHandler baseViewModel.LotSizeSelectionChanged, AddressOf OnLotSizeSelectionChanged
        AddHandler baseViewModel.OrderTypeSelectionChanged, AddressOf OnOrderTypeSelectionChanged
        AddHandler baseViewModel.RequestedPriceChanged, AddressOf OnUpDownLimitValueChanged
        AddHandler baseViewModel.OrderTypeExtSelectionChanged, AddressOf OnOrderTypeExtSelectionChanged
        AddHandler baseViewModel.ContingentExpanderExpanded, AddressOf OnContingentExpanderExpanded
        AddHandler baseViewModel.ContingentExpanderCollapsed, AddressOf OnContingentExpanderCollapsed
        AddHandler tktViewModel.CashOptionsTabSelectionChanged, AddressOf OnTabSelectionChanged

        ' setup the background worker for async margin calcs
        AddHandler marginBackgroundWorker.DoWork, AddressOf MarginUpdateBackgroundWorker_DoWork
        AddHandler marginBackgroundWorker.RunWorkerCompleted, AddressOf MarginUpdateBackgroundWorker_RunWorkerCompleted
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Removes event handlers associated with view and viewmodel's controls.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub Close()
        Select Case mTab
            Case TicketViewModel.Tabs.Spot
                RemoveHandler tktViewModel.CashBuyButtonClick, AddressOf OnBuyButtonClick
                RemoveHandler tktViewModel.CashSellButtonClick, AddressOf OnSellButtonClick
            Case TicketViewModel.Tabs.Options
                RemoveHandler tktViewModel.OptionsBuyButtonClick, AddressOf OnBuyButtonClick
                RemoveHandler tktViewModel.OptionsSellButtonClick, AddressOf OnSellButtonClick
            Case TicketViewModel.Tabs.MultiLeg
                RemoveHandler tktViewModel.MultilegBuyButtonClick, AddressOf OnBuyButtonClick
                RemoveHandler tktViewModel.MultilegSellButtonClick, AddressOf OnSellButtonClick
        End Select

        'remove event handlers
        RemoveHandler baseViewModel.LotSizeSelectionChanged, AddressOf OnLotSizeSelectionChanged
        RemoveHandler baseViewModel.OrderTypeSelectionChanged, AddressOf OnOrderTypeSelectionChanged
        RemoveHandler baseViewModel.RequestedPriceChanged, AddressOf OnUpDownLimitValueChanged
        RemoveHandler baseViewModel.OrderTypeExtSelectionChanged, AddressOf OnOrderTypeExtSelectionChanged
        RemoveHandler baseViewModel.ContingentExpanderExpanded, AddressOf OnContingentExpanderExpanded
        RemoveHandler baseViewModel.ContingentExpanderCollapsed, AddressOf OnContingentExpanderCollapsed
        RemoveHandler tktViewModel.CashOptionsTabSelectionChanged, AddressOf OnTabSelectionChanged
    End Sub

    Public Sub Initialize()
        InitializeCore()
        ' This handler is attached only after InitializeCore, so an account change cannot run
        ' against a half-built tab.
        AddHandler formOrderTicketView.AccountManager.AccountPanelUpdated, AddressOf OnAccountPanelUpdated
    End Sub

    ''' <summary>
    ''' Initializes various model parameters such as order type collection, default lot size, and 
    ''' visibility of the contingent expander.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InitializeCore()
        ' This runs first so mOrderAccount matches the ticket's PersonNumber before any cost
        ' or margin work.
        UpdateOrderAccount()

        ' Initialize Order Type Collection
        Dim orderTypesList As New ObservableCollection(Of PTListItem(Of BridgeTraderOrderType))
        With orderTypesList
            Dim alloweOrderTypes As String = Main.Main.ptApplication.bridgeTrader.RemotingClient.Configuration.GetConfigurationString( _
                Main.Main.ptApplication.bridgeTrader.UserID, "", "PRODUCT_SETTINGS", _
                "ALLOW_POSITION_TYPES", "")

            ' ALLOW_POSITION_TYPES is matched by substring. Each order type is offered when
            ' any of its codes appears, and the same codes pick the time-in-force entries in
            ' FillExtCombos.
            If alloweOrderTypes.Contains("1") Then
                .Add(New PTListItem(Of BridgeTraderOrderType)(BridgeTraderOrderType.market, _
                                                              mStrings.GetValue("lbl.order.market")))
            End If
            ' Stop is offered for codes 3, 2 or 7, which FillExtCombos maps to EOD, GTC and
            ' GTW.
            If New String() {CStr(3), CStr(2), CStr(7)}.Any(Function(s) alloweOrderTypes.Contains(s)) Then

                .Add(New PTListItem(Of BridgeTraderOrderType)(BridgeTraderOrderType.stop, _
                                                              mStrings.GetValue("lbl.order.stop")))
            End If
            ' Limit is offered for codes 5, 4 or 8, which FillExtCombos maps to EOD, GTC and
            ' GTW.
            If New String() {CStr(5), CStr(4), CStr(8)}.Any(Function(s) alloweOrderTypes.Contains(s)) Then

                .Add(New PTListItem(Of BridgeTraderOrderType)(BridgeTraderOrderType.limit, _
                                                              mStrings.GetValue("lbl.order.limit")))
            End If

            Dim POS_TYPE_EXCERCISE = New String() {CStr(10), CStr(11), CStr(9), CStr(12)}
            ' Exercise appears only on a Close ticket. `And` evaluates both sides, with no
            ' short-circuit.
            If formOrderTicketView.OperationType = PTOrderOperationType.Close And _
                 POS_TYPE_EXCERCISE.Any(Function(s) alloweOrderTypes.Contains(s)) Then

                .Add(New PTListItem(Of BridgeTraderOrderType)(BridgeTraderOrderType.exercise, _
                                                              mStrings.GetValue("lbl.order.excercise")))
            End If
        End With

        ' Initialize Order Type Collection
        baseViewModel.OrderTypesCollection = orderTypesList
        ' An empty list leaves nothing selected. Handlers that read SelectedOrderType have to
        ' cope with Nothing.
        If orderTypesList.Count > 0 Then
            ' Mimics initing Spot and Options tab settings
            baseViewModel.OrderTypeSelectedIndex = 0

        End If

        ' Initialize Lot Size combo.
        UpdateLotSizeList()

        ' Initialize Total Quantity.
        UpdateTotalQty()

        ' setup price controls
        baseViewModel.RequestedPriceMaximum = mMAX_VALUE
        ' Zero is the minimum only until SetLimitIncrementCore raises it to the price
        ' increment.
        baseViewModel.RequestedPriceMinimum = 0
        baseViewModel.RequestedContingentStopMaximum = mMAX_VALUE
        baseViewModel.RequestedContingentStopMinimum = 0
        baseViewModel.RequestedContingentLimitMaximum = mMAX_VALUE
        baseViewModel.RequestedContingentLimitMinimum = 0

        baseViewModel.IsOrderTypeExtComboBoxEnabled = False
        baseViewModel.IsRequestedPriceControlEnabled = False

        'Set the buy-sell button text
        UpdateBuySellButtonText()

        ' AndAlso binds tighter than Or. The expander is hidden for every Close, and for a
        ' Reverse only when the open position has isClose set.
        If formOrderTicketView.OperationType = PTOrderOperationType.Close Or _
            formOrderTicketView.OperationType = PTOrderOperationType.Reverse AndAlso _
            formOrderTicketView.OpenPosition.isClose Then
            baseViewModel.IsContingentExpanderVisible = False
        Else
            baseViewModel.IsContingentExpanderVisible = True
        End If

    End Sub

    ''' <summary>
    ''' Intializes the defaults to dispaly in the contingent-stop and -limit requested price controls.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub InitializeContingentData()
        ' Nothing is done without a selected order type or a product, which leaves the
        ' contingent fields as they are.
        If baseViewModel.SelectedOrderType Is Nothing Then Return
        Dim prod As String = formOrderTicketView.Product
        If String.IsNullOrEmpty(prod) Then Return
        Dim orderType = baseViewModel.SelectedOrderType.valueObject
        Dim stopLimitPrice As Double
        ' Stop and limit orders base the contingent defaults on the typed price. Other types
        ' use the price shown on the active button.
        If orderType = BridgeTraderOrderType.stop OrElse orderType = BridgeTraderOrderType.limit Then
            stopLimitPrice = baseViewModel.RequestedPrice
        Else
            stopLimitPrice = GetDisplayedFillPrice()
        End If
        Dim prec = ApplicationModel.GetSymbolDecimalPlaces(prod)
        SetLimitIncrement(prec, UpDownControlType.ContStop)
        SetLimitIncrement(prec, UpDownControlType.ContLimit)
        ' Both contingent defaults are computed as Close operations, whatever the ticket's own
        ' operation is.
        Dim minPrice As Double = formOrderTicketView.GetStopLimitValue(stopLimitPrice, prod, _
                                                                       BridgeTraderOrderType.stop, PTOrderOperationType.Close)
        baseViewModel.RequestedContingentStop = minPrice
        minPrice = formOrderTicketView.GetStopLimitValue(stopLimitPrice, prod, _
                                                         BridgeTraderOrderType.limit, PTOrderOperationType.Close)
        baseViewModel.RequestedContingentLimit = minPrice
        ' Set combo box selected index; automatically fills the ext collection
        FillExtCombos(BridgeTraderOrderType.stop, ExtComboBoxes.ContingentStop)
        FillExtCombos(BridgeTraderOrderType.limit, ExtComboBoxes.ContingentLimit)
    End Sub

    ''' <summary>
    ''' Posts the input orderType's bid and ask prices in the function return's bidPrice
    ''' and askPrice variables.
    ''' </summary>
    ''' <param name="orderType"></param>
    ''' <param name="bidPrice"></param>
    ''' <param name="askPrice"></param>
    ''' <remarks></remarks>
    Protected Sub GetCurrentPrice(ByVal orderType As BridgeTraderOrderType, ByRef bidPrice As Double, ByRef askPrice As Double)
        ' Order types other than market, stop and limit leave both ByRef values untouched.
        ' Callers that pre-set them to zero then get zero costs.
        Select Case orderType
            Case BridgeTraderOrderType.market
                bidPrice = formOrderTicketView.LastBid
                askPrice = formOrderTicketView.LastAsk

            Case BridgeTraderOrderType.stop, BridgeTraderOrderType.limit
                bidPrice = baseViewModel.RequestedPrice
                askPrice = baseViewModel.RequestedPrice
        End Select
    End Sub


    ''' <summary>
    ''' Updates the footer table's cost summary header's bid cost and ask cost, and sets its order method name.
    ''' These header labels are visible when the summary panes are collapsed by the user.
    ''' </summary>
    ''' <param name="orderType"></param>
    ''' <param name="lotSize"></param>
    ''' <remarks></remarks>
    Protected Sub UpdateSummaryTotals(ByVal orderType As BridgeTraderOrderType, ByVal lotSize As Long)
        Dim bidPrice As Double = 0, askPrice As Double = 0

        GetCurrentPrice(orderType, bidPrice, askPrice)

        ' The lot size passed here is the total quantity. For example, 30,000 at 1.2345 gives
        ' a cost of 37,035.
        Dim bidCost As Decimal = lotSize * CDec(bidPrice)
        Dim askCost As Decimal = lotSize * CDec(askPrice)

        UpdateCostSummaryHeader(lotSize, bidCost, askCost)
    End Sub

    Protected MustOverride Sub UpdateCostSummaryHeader(ByVal lotSize As Long, ByVal bidCost As Decimal, ByVal askCost As Decimal)

    ''' <summary>
    ''' Update the order account and some app data in case an order ticket uses it.
    ''' Cache the new data.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnAccountPanelUpdated(ByVal sender As Object, ByVal e As EventArgs)
        UpdateOrderAccount()
        ' -1 restarts the attempt counter for the new account.
        marginUpdateAttempts = -1
        ClearBidSummary()
        ClearAskSummary()
        CostSummaryMarginUpdateOnPriceUpdate = False
        UpdateCostSummary()
        UpdateTotalQty()
    End Sub

    Protected Sub ClearBidSummary()
        ClearBidCostSummaryHeader()
        ClearBidMarginSummary()
    End Sub

    Protected Sub ClearAskSummary()
        ClearAskCostSummaryHeader()
        ClearAskMarginSummary()
    End Sub

    Public Sub UpdateCostSummary()
        If Not CanUpdateCostSummary() Then Exit Sub
        Try
            With Main.Main.ptApplication
                If String.IsNullOrEmpty(.GetSymbolId(Nothing, formOrderTicketView.Product)) Then
                    ClearBidSummary()
                    ClearAskSummary()
                    Exit Sub
                End If
            End With
            Dim totalQuantity As Long = GetTotalQuantity()
            ' A negative total quantity means the contract size could not be found. Nothing is
            ' shown then.
            If totalQuantity < 0 Then
                ClearBidSummary()
                ClearAskSummary()
                Exit Sub
            End If

            ' A missing selection throws here. The Catch below clears both summaries.
            Dim orderType As BridgeTraderOrderType = baseViewModel.SelectedOrderType.valueObject

            UpdateSummaryTotals(orderType, totalQuantity)

            ' Only market orders get an account margin estimate. Stop and limit blank those
            ' fields, and exercise changes neither.
            Select Case orderType
                Case BridgeTraderOrderType.market
                    AsyncUpdateMargin()
                Case BridgeTraderOrderType.limit, BridgeTraderOrderType.stop
                    ClearBidMarginSummary()
                    ClearAskMarginSummary()
            End Select
        Catch ex As Exception
            ClearBidSummary()
            ClearAskSummary()
        End Try
    End Sub

    ''' <summary>
    ''' Calculate revised margin for the bid and ask sides on an asynchronous thread.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AsyncUpdateMargin()

        ' This is troublesome, because the winform can be in a state such that it cannot
        ' be invoked or begin-invoked. This can happen while it is closing or is
        ' being disposed.  The event, which may or not be here but invokes this method,
        ' needs a guard.  Until then, we protect here by checking for the running flag.  
        If Main.Main.ptApplication.running AndAlso Not formOrderTicketView.IsDisposed _
           AndAlso formOrderTicketView.IsHandleCreated Then
            ' redirect the call on the win form thread
            If formOrderTicketView.InvokeRequired Then
                ' This re-enters the method on the UI thread and waits for it. The busy checks
                ' and the worker start therefore always run on the form's thread.
                formOrderTicketView.Invoke(New MethodInvoker(AddressOf AsyncUpdateMargin))
            ElseIf Not isMarginUpdateInProgress AndAlso Not marginBackgroundWorker.IsBusy Then
                Dim buyOrderList As ArrayList = Nothing
                Dim sellOrderList As ArrayList = Nothing

                ' Any failure while building the orders is swallowed. A side whose list stays
                ' Nothing gets no estimate, and its pane is cleared when the worker completes.
                Try
                    ' Validate an ask order (Buy button).
                    If formOrderTicketView.ValidOrder(True, True) Then
                        ' The orders priced at the ask (the Buy button) are collected in
                        ' buyOrderList. DoWork turns that list into askBalanceInfo.
                        Dim orders As IOrders = formOrderTicketView.PlaceAnOrder(BridgeTraderBuyIndicator.ask, _
                                                                             False, mTabOrderMethod)
                        If orders IsNot Nothing Then
                            ' place the temp orders in a list to pass into the background worker
                            buyOrderList = New ArrayList
                            For Each order As IOrder In orders
                                buyOrderList.Add(order)
                            Next
                        End If
                    End If

                    ' Validate a bid order (Sell button).
                    If formOrderTicketView.ValidOrder(False, True) Then
                        ' The orders priced at the bid (the Sell button) are collected in
                        ' sellOrderList. DoWork turns that list into bidBalanceInfo.
                        Dim orders As IOrders = formOrderTicketView.PlaceAnOrder(BridgeTraderBuyIndicator.bid, _
                                                                             False, mTabOrderMethod)
                        If orders IsNot Nothing Then
                            ' place the temp orders in a list to pass into the background worker
                            sellOrderList = New ArrayList
                            For Each order As IOrder In orders
                                sellOrderList.Add(order)
                            Next
                        End If
                    End If
                Catch ex As Exception
                End Try

                ' The worker is started even when both lists are Nothing. In that case both
                ' results come back as Nothing, and both panes are cleared.
                isMarginUpdateInProgress = True
                ' close the async marign update off now that we've got all the pertinent data 
                marginBackgroundWorker.RunWorkerAsync(New MarginInputParameters( _
                                                          buyOrderList, sellOrderList, mOrderAccount, _
                                                          formOrderTicketView.PersonNumber))

            Else
                ' an update is in progress - set the flag to indicate that another update is pending
                isMarginUpdatePending = True
                ' While a run is busy, a change that is not a price tick blanks the margin
                ' fields so they don't show figures for the old inputs.
                If Not CostSummaryMarginUpdateOnPriceUpdate Then
                    ClearBidMargin()
                    ClearAskMargin()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Clear text from Additional Margin Required labels; additional margin requirement fields are
    ''' only visible in the summary panes when text is present.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearBidMarginSummary()
        baseViewModel.BidCost = String.Empty
        baseViewModel.BidCommissionsAndFees = String.Empty
        baseViewModel.BidTotalCost = String.Empty
        baseViewModel.BidAdditionalMarginRequired = String.Empty
        baseViewModel.BidResultingCashBalance = String.Empty
        baseViewModel.BidResultingMarginRequired = String.Empty
        baseViewModel.BidResultingMarginUtilization = String.Empty
    End Sub

    ''' <summary>
    ''' Clear text from Additional Margin Required labels; additional margin requirement fields are
    ''' only visible in the summary panes when text is present.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub ClearAskMarginSummary()
        baseViewModel.AskCost = String.Empty
        baseViewModel.AskCommissionsAndFees = String.Empty
        baseViewModel.AskTotalCost = String.Empty
        baseViewModel.AskAdditionalMarginRequired = String.Empty
        baseViewModel.AskResultingCashBalance = String.Empty
        baseViewModel.AskResultingMarginRequired = String.Empty
        baseViewModel.AskResultingMarginUtilization = String.Empty
    End Sub

    ''' <summary>
    ''' Clears the account margin text from the bid summary header.
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub ClearBidCostSummaryHeader()

    ''' <summary>
    ''' Clears the account margin text from the ask summary header.
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub ClearAskCostSummaryHeader()

    ''' <summary>
    ''' Pre-condition for having <see cref="UpdateCostSummary"/> proceed to update estimated trade costs and possibly margin.
    ''' </summary>
    ''' <returns>True if <see cref="UpdateCostSummary"/> can proceed; false otherwise.</returns>
    ''' <remarks></remarks>
    Protected MustOverride Function CanUpdateCostSummary() As Boolean

    ''' <summary>
    ''' Clear margin values for a bid order.
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub ClearBidMargin()

    ''' <summary>
    ''' Clear margin values for an ask order.
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub ClearAskMargin()

    ''' <summary>
    ''' Updates the quote shown in the tab.
    ''' </summary>
    Protected MustOverride Sub UpdateTabQuote()

    ''' <summary>
    ''' Clears the compiled values in the bid summary pane.
    ''' </summary>
    Protected MustOverride Sub ClearBidSummaryPane()

    ''' <summary>
    ''' Clears the compiled values in the ask summary pane.
    ''' </summary>
    Protected MustOverride Sub ClearAskSummaryPane()

    ''' <summary>
    ''' Returns the price displayed in the bid or ask button.
    ''' </summary>
    ''' <param name="isBuy"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDisplayedFillPrice(ByVal isBuy As Boolean) As Double
        ' Negative prices are shown as zero.
        Return Math.Max(0, GetDisplayedFillPriceCore(isBuy))
    End Function
    Protected Function GetDisplayedFillPrice() As Double
        Return GetDisplayedFillPrice(formOrderTicketView.IsBuy)
    End Function

    Protected Function GetDisplayedCashFillPrice(ByVal isBuy As Boolean) As Double
        Dim buttonPrice As Double
        Dim candlePrice As ICompanyPrices = Main.Main.ptApplication.GetCurrentPrice(formOrderTicketView.Product)
        Dim bidPrice As Double
        Dim askPrice As Double


        ' With no current price, both bid and ask stay zero, so the returned price is zero.
        If (candlePrice IsNot Nothing) Then
            askPrice = PricesDataProvider.GetUpdatedSpotPrice(candlePrice).Ask
            bidPrice = PricesDataProvider.GetUpdatedSpotPrice(candlePrice).Bid
        End If

        ' A buy fills at the ask and a sell at the bid.
        If (isBuy) Then
            buttonPrice = askPrice
        Else
            buttonPrice = bidPrice
        End If

        If buttonPrice < 0 Then
            buttonPrice = 0
        End If


        Return Utilities.Format.RoundPrice(buttonPrice, formOrderTicketView.Product)

    End Function

    ''' <summary>
    ''' Returns the price displayed in the bid or ask button without account for negative price values.
    ''' </summary>
    ''' <param name="isBuy"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected MustOverride Function GetDisplayedFillPriceCore(ByVal isBuy As Boolean) As Double

    Private Sub SetLimitIncrement(ByVal product As String, ByVal numUpDownType As UpDownControlType)
        SetLimitIncrement(ApplicationModel.GetSymbolDecimalPlaces(product), numUpDownType)
    End Sub

    ''' <summary>
    ''' Sets the Views and ViewModel's <see cref="NumericUpDown"/> increments in multiples of .01 & .0001, or
    ''' the smallest increment as expressed by 'decimalPlaces,' and sets minimum increment amount.
    ''' </summary>
    ''' <param name="decimalPlaces">Number of decimal places used to denote the smallest increment.</param>
    ''' <param name="numUpDownType">The ViewModel <see cref="NumericUpDown"/> whose increment values are to be set.</param>
    ''' <remarks></remarks>
    Public Sub SetLimitIncrement(ByVal decimalPlaces As Integer, ByVal numUpDownType As UpDownControlType)
        Dim increment As Decimal
        ' Four or more decimal places step by 0.0001, fewer step by 0.01. For example, 5
        ' places give 0.0001 and 2 places give 0.01.
        If decimalPlaces >= 4 Then
            increment = 0.0001D
        Else
            increment = 0.01D
        End If

        SetLimitIncrementCore(decimalPlaces, numUpDownType, increment)
    End Sub

    Protected Overridable Sub SetLimitIncrementCore(ByVal decimalPlaces As Integer, ByVal numUpDownType As UpDownControlType, ByVal increment As Decimal)
        ' Strike has no case here, so in the base class it changes nothing.
        Select Case numUpDownType
            Case UpDownControlType.Limit
                baseViewModel.RequestedPriceDecimalPlaces = decimalPlaces
                baseViewModel.RequestedPriceIncrement = increment
                ' The minimum is raised to one increment, so a requested price of zero is not
                ' accepted after this.
                baseViewModel.RequestedPriceMinimum = increment

            Case UpDownControlType.ContStop
                baseViewModel.RequestedContingentStopDecimalPlaces = decimalPlaces
                baseViewModel.RequestedContingentStopIncrement = increment
                baseViewModel.RequestedContingentStopMinimum = increment

            Case UpDownControlType.ContLimit
                baseViewModel.RequestedContingentLimitDecimalPlaces = decimalPlaces
                baseViewModel.RequestedContingentLimitIncrement = increment
                baseViewModel.RequestedContingentLimitMinimum = increment

        End Select
    End Sub

    ''' <summary>
    ''' Store a reference to the order account that all orders are associated to
    ''' from within this tab.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub UpdateOrderAccount()
        ' The account is cleared before the lookup, so a failed lookup leaves Nothing rather
        ' than the previous account.
        mOrderAccount = Nothing
        If Not String.IsNullOrEmpty(formOrderTicketView.PersonNumber) Then
            Try
                mOrderAccount = Main.Main.ptApplication.bridgeTrader.Accounts.GetAccount(formOrderTicketView.PersonNumber)
            Catch e As Exception
                ApplicationModel.Logger.WriteToLog(e.ToString, LoggerConstants.LogLevel.ERROR)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Update each item in the collection to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateOrderTypeCollection()
        Dim list = baseViewModel.OrderTypesCollection
        If list IsNot Nothing Then
            For Each item In list
                UpdateOrderType(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Update the selected collection item to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSelectedOrderType()
        UpdateOrderType(baseViewModel.SelectedOrderType)
    End Sub

    ''' <summary>
    ''' Update item to reflect the current language.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Private Sub UpdateOrderType(ByVal item As PTListItem(Of BridgeTraderOrderType))
        If item IsNot Nothing Then
            Select Case item.valueObject
                Case BridgeTraderOrderType.market
                    item.display = mStrings.GetValue("lbl.order.market")
                Case BridgeTraderOrderType.stop
                    item.display = mStrings.GetValue("lbl.order.stop")
                Case BridgeTraderOrderType.limit
                    item.display = mStrings.GetValue("lbl.order.limit")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Update each item in the collection to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateOrderTypeExtCollection()
        With baseViewModel
            UpdateExtCollection(.OrderTypeExtCollection)
        End With
    End Sub

    ''' <summary>
    ''' Update the selected collection item to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSelectedOrderTypeExt()
        UpdateTimeInForce(baseViewModel.SelectedOrderTypeExt)
    End Sub

    ''' <summary>
    ''' Update each item in the collection to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateContingentStopExtCollection()
        With baseViewModel
            UpdateExtCollection(.ContingentStopExtCollection)
        End With
    End Sub

    ''' <summary>
    ''' Update the selected collection item to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSelectedContingentStopExt()
        UpdateTimeInForce(baseViewModel.SelectedContingentStopExt)
    End Sub

    ''' <summary>
    ''' Update each item in the collection to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateContingentLimitExtCollection()
        With baseViewModel
            UpdateExtCollection(.ContingentLimitExtCollection)
        End With
    End Sub

    ''' <summary>
    ''' Update the selected collection item to reflect the current language.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateSelectedContingentLimitExt()
        UpdateTimeInForce(baseViewModel.SelectedContingentLimitExt)
    End Sub

    ''' <summary>
    ''' Update each item in the collection to reflect the current language.
    ''' </summary>
    ''' <param name="extCollection"></param>
    ''' <remarks></remarks>
    Private Sub UpdateExtCollection(ByRef extCollection As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))
        If extCollection IsNot Nothing Then
            For Each item In extCollection
                UpdateTimeInForce(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Update item to reflect the current language.
    ''' </summary>
    ''' <param name="selectedItem"></param>
    ''' <remarks></remarks>
    Private Sub UpdateTimeInForce(ByRef selectedItem As PTListItem(Of BridgeTraderTimeInForce))
        If selectedItem IsNot Nothing Then
            Select Case selectedItem.valueObject
                Case BridgeTraderTimeInForce.eod
                    selectedItem.display = mEODText
                Case BridgeTraderTimeInForce.gtc
                    selectedItem.display = mGTCText
                Case BridgeTraderTimeInForce.gtw
                    selectedItem.display = mGTWText
                Case BridgeTraderTimeInForce.market
                    selectedItem.display = mMarketText
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Define the list of time in forces (including N/A) to show in the order type ext combobox.
    ''' </summary>
    ''' <param name="orderType"></param>
    ''' <remarks></remarks>
    Private Sub FillExtCombos(ByVal orderType As BridgeTraderOrderType, ByVal extControl As ExtComboBoxes)
        Dim list As New ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce))
        If Not String.IsNullOrEmpty(formOrderTicketView.Product) Then
            Dim alloweOrderTypes As String = Main.Main.ptApplication.bridgeTrader.RemotingClient.Configuration.GetConfigurationString( _
                Main.Main.ptApplication.bridgeTrader.UserID, "", "PRODUCT_SETTINGS", _
                "ALLOW_POSITION_TYPES", "")

            With list
                Select Case orderType
                    Case BridgeTraderOrderType.stop
                        If alloweOrderTypes.Contains(CStr(2)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtc, mGTCText))
                        End If
                        If alloweOrderTypes.Contains(CStr(3)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.eod, mEODText))
                        End If
                        If alloweOrderTypes.Contains(CStr(7)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtw, mGTWText))
                        End If

                    Case BridgeTraderOrderType.limit
                        If alloweOrderTypes.Contains(CStr(4)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtc, mGTCText))
                        End If
                        If alloweOrderTypes.Contains(CStr(5)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.eod, mEODText))
                        End If
                        If alloweOrderTypes.Contains(CStr(8)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtw, mGTWText))
                        End If

                    Case BridgeTraderOrderType.exercise
                        If alloweOrderTypes.Contains(CStr(10)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.market, mMarketText))
                        End If
                        If alloweOrderTypes.Contains(CStr(9)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtc, mGTCText))
                        End If
                        If alloweOrderTypes.Contains(CStr(11)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.eod, mEODText))
                        End If
                        If alloweOrderTypes.Contains(CStr(12)) Then
                            .Add(New PTListItem(Of BridgeTraderTimeInForce) _
                                    (BridgeTraderTimeInForce.gtw, mGTWText))
                        End If
                End Select
            End With

            ' Initialize the collection of contingent order types
            Select Case extControl
                Case ExtComboBoxes.ContingentStop
                    baseViewModel.ContingentStopExtCollection = list
                    If orderType <> BridgeTraderOrderType.market AndAlso _
                       list.Count > 0 Then
                        baseViewModel.ContingentStopExtSelectedIndex = 0
                    End If

                Case ExtComboBoxes.ContingentLimit
                    baseViewModel.ContingentLimitExtCollection = list
                    If orderType <> BridgeTraderOrderType.market AndAlso _
                       list.Count > 0 Then
                        baseViewModel.ContingentLimitExtSelectedIndex = 0
                    End If

                Case ExtComboBoxes.RequestedPrice
                    baseViewModel.OrderTypeExtCollection = list
                    If orderType <> BridgeTraderOrderType.market AndAlso _
                       list.Count > 0 Then
                        baseViewModel.OrderTypeExtSelectedIndex = 0
                    End If
            End Select

        End If

    End Sub

#Region "Lot size management"

    Public Sub UpdateLotSizeDataForCloseOrder(ByVal lotsOrderedQuantity As Long)
        If lotsOrderedQuantity > 0 Then
            ' add qty (= balance) to list (value/title), if smaller than biggest, replace, if smaller remove
            Dim smallerListItemList As New List(Of PTListItem(Of Long))
            Dim found As Boolean = False
            Dim listItem As PTListItem(Of Long)
            For Each item As PTListItem(Of Long) In baseViewModel.LotSizesCollection
                listItem = item
                Select Case listItem.valueObject
                    ' Entries above the remaining quantity, or negative, are dropped. For
                    ' example, 1, 5, 10 and 50 with a quantity of 7 leave 1 and 5, and then 7
                    ' is appended.
                    Case Is > lotsOrderedQuantity, Is < 0 '(0 would be error)
                        smallerListItemList.Add(item)
                    Case Is = lotsOrderedQuantity
                        found = True
                End Select
            Next
            For Each item In smallerListItemList
                baseViewModel.LotSizesCollection.Remove(item)
            Next
            If Not found Then
                Dim lastListItem As New PTListItem(Of Long)(lotsOrderedQuantity, lotsOrderedQuantity.ToString)
                lastListItem.WPFTextAlignment = Windows.TextAlignment.Right
                baseViewModel.LotSizesCollection.Add(lastListItem)
            End If

            ' The current lot size is clamped to the quantity, so a close can never ask for
            ' more lots than remain.
            If baseViewModel.LotSize > lotsOrderedQuantity Then
                baseViewModel.LotSize = lotsOrderedQuantity
            End If


        Else

            ' A zero or negative quantity empties the list and zeroes the lot size. LotSizeMax
            ' still takes the value below.
            baseViewModel.LotSize = 0
            baseViewModel.LotSizesCollection.Clear()

        End If


        baseViewModel.LotSizeMax = lotsOrderedQuantity

        UpdateTotalQty()
    End Sub

    ''' <summary>
    ''' Set combobox's first item as selected combobox item.
    ''' </summary>
    Public Sub ResetOrderTypeSelection()
        If baseViewModel.OrderTypesCollection IsNot Nothing AndAlso baseViewModel.OrderTypesCollection.Count > 0 Then
            baseViewModel.OrderTypeSelectedIndex = 0
        End If
    End Sub

    Protected Function GetContractSize() As Long
        Return Main.Main.ptApplication.GetContractSize(formOrderTicketView.PersonNumber, _
                                            formOrderTicketView.Product)

    End Function

    Protected Function GetTotalQuantity() As Long
        ' -1 means the quantity is unknown. Callers clear the summaries or show an empty total
        ' when they get it.
        Dim totalQty As Long = -1
        If formOrderTicketView.OperationType = PTOrderOperationType.Close AndAlso _
           formOrderTicketView.OpenPosition IsNot Nothing Then
            ' The quantity is the contract size times the lot size. For example, a contract
            ' size of 100,000 and 3 lots give 300,000.
            totalQty = CLng(formOrderTicketView.OpenPosition.ContractSize) * baseViewModel.LotSize
        ElseIf (formOrderTicketView.OpenPosition IsNot Nothing AndAlso _
           formOrderTicketView.OpenPosition.isClose) Then 'Order Ticket opened by Close Button of Dealing Room
            ' qty is changed in DealClose.aspx but not visible in dealing room order ticket
            Try
                ' On failure the value stays -1 and the error is only reported through
                ' DebugMsg.
                totalQty = CLng(formOrderTicketView.Account.OpenPositionByPositionNumber(formOrderTicketView.OpenPosition.PositionNumber).ContractSize) * baseViewModel.LotSize
            Catch ex As Exception
                ApplicationModel.AppMsgBox.DebugMsg(ex, "GetTotalQuantity")
            End Try

        Else
            Dim contractSize As Long = GetContractSize()
            ' A negative contract size leaves the result at -1.
            If contractSize >= 0 Then
                totalQty = contractSize * baseViewModel.LotSize
            End If
        End If
        Return totalQty

    End Function

    ''' <summary>
    ''' Update the lot size combo to display the collection of list items.
    ''' </summary>
    Protected Sub UpdateLotSizeList()
        baseViewModel.UpdateLotSizesCollection(Main.Main.ptApplication.GetLotSizeList(True))

        ' apply quantity limit
        Dim qtyLimit As Long = Main.Main.ptApplication.QuantityLimit
        If qtyLimit > 0 Then
            ' qty (=balance) to list (value/title), if smaller than biggest, replace, if smaller remove
            Dim smallerListItemList As New List(Of PTListItem(Of Long))
            Dim found As Boolean = False
            Dim listItem As PTListItem(Of Long)
            Dim customListItem As PTListItem(Of Long) = Nothing


            For Each item As PTListItem(Of Long) In baseViewModel.LotSizesCollection
                listItem = item

                'If lotsize (listItem) is custom lotsize 
                If Not listItem.value = listItem.display Then
                    customListItem = listItem
                End If

                ' Entries above the quantity limit, or negative, are removed. An entry equal
                ' to the limit means the limit is not appended again.
                If listItem.valueToInteger > qtyLimit OrElse listItem.valueToInteger < 0 Then '(0 would be error)
                    smallerListItemList.Add(item)
                ElseIf listItem.valueToInteger = qtyLimit Then
                    found = True
                End If
            Next
            For Each item In smallerListItemList
                baseViewModel.LotSizesCollection.Remove(item)
            Next
            If Not found Then
                Dim lastListItem As New PTListItem(Of Long)(qtyLimit, qtyLimit.ToString)
                lastListItem.WPFTextAlignment = Windows.TextAlignment.Right
                baseViewModel.LotSizesCollection.Add(lastListItem)
            End If
            ' Balance is automatically determined in FxOrderFrameWork. No need to show the balance quantity in the lotsize list.
            baseViewModel.LotSizesCollection.Add(customListItem)
            ' The default lot size is clamped to the limit. With a limit of 5 and a default of
            ' 10, LotSize becomes 5.
            baseViewModel.LotSize = Main.Main.ptApplication.GetDefaultLotSize()
            If baseViewModel.LotSize > qtyLimit Then
                baseViewModel.LotSize = qtyLimit
            End If

        Else
            ' With no positive limit, the list is cleared and LotSizeMax is set to that same
            ' non-positive value.
            baseViewModel.LotSize = 0
            baseViewModel.LotSizesCollection.Clear()
            baseViewModel.LotSize = Main.Main.ptApplication.GetDefaultLotSize()

        End If
        baseViewModel.LotSizeMax = qtyLimit

    End Sub

    ''' <summary>
    ''' Updates the total quantity and the cost summary, and shows the lot size editing dialog
    ''' when the custom lot size item is selected.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub OnLotSizeSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)


        UpdateTotalQty()
        CostSummaryMarginUpdateOnPriceUpdate = False
        UpdateCostSummary() ' margin calc for lot size 
        ' A lot size item whose value text differs from its display text is the custom entry.
        ' Selecting it opens the edit dialog.
        If baseViewModel.SelectedLotSizeItem IsNot Nothing AndAlso _
            Not baseViewModel.SelectedLotSizeItem.value = baseViewModel.SelectedLotSizeItem.display Then
            ' The dialog is non-modal. The result is handled in OnLotSizeEditDialogClosing
            ' through the FormClosing handler.
            Dim lotSizeEditDlg As New PTLotSizeEditDialog(False, False)
            AddHandler lotSizeEditDlg.FormClosing, AddressOf OnLotSizeEditDialogClosing
            lotSizeEditDlg.ShowNonModalOnTop()
        End If

    End Sub

    Private Sub OnLotSizeEditDialogClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs)
        Dim lotSizeEditDlg As PTLotSizeEditDialog = sender

        If lotSizeEditDlg.DialogResult = Windows.Forms.DialogResult.OK Then
            ' BeginInvoke defers the list rebuild until FormClosing has returned, instead of
            ' running it inside the closing dialog's event.
            formOrderTicketView.BeginInvoke(New MethodInvoker(AddressOf UpdateLotSizeList))
        Else
            Dim lotSize = baseViewModel.LotSize
            ' LotSize is read now, while the dialog is closing. It is restored only after the
            ' close has finished, through the form's message queue.
            formOrderTicketView.BeginInvoke(New Action(Of Long)(AddressOf RestoreLotSizeAfterEditCancellation), lotSize)
        End If
    End Sub

    Private Sub RestoreLotSizeAfterEditCancellation(ByVal lotSize As Long)
        ' Clearing the index and setting LotSize to Nothing (zero for Long) forces two
        ' changes. The final assignment then reselects the saved lot size instead of the
        ' custom entry.
        baseViewModel.LotSizesSelectedIndex = -1
        baseViewModel.LotSize = Nothing
        baseViewModel.LotSize = lotSize
    End Sub

#End Region

#Region "Commission management"

    Private Function GetStopLimitValueForClose(ByVal orderType As BridgeTraderOrderType) As Double
        Dim rslt As Double
        ' OpenPosition must not be Nothing. This is called only for Close operations.
        Dim qty As Double = formOrderTicketView.OpenPosition.Filled
        Dim prod As String = formOrderTicketView.OpenPosition.Product
        Dim minimumPrice As Double = formOrderTicketView.GetStopLimitValue(qty, prod, orderType, PTOrderOperationType.Close)
        baseViewModel.RequestedPrice = minimumPrice

        If formOrderTicketView.ValidStopLimit(orderType, formOrderTicketView.IsBuy, _
                                              qty, mTabOrderLimitType, _
                                              PTOrderOperationType.Close, False, True) _
           Then
            rslt = minimumPrice
        Else
            ' Ignore value in requested price control. Set price to current Asker price.
            Dim buttonPrice As Double = GetDisplayedFillPrice()
            rslt = formOrderTicketView.GetStopLimitValue(buttonPrice, _
                                                         prod, _
                                                         orderType, _
                                                         PTOrderOperationType.Close)
        End If
        Return rslt
    End Function

#End Region

#Region "Event handlers"
    Public Sub OnOrderTypeSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            Dim product As String = formOrderTicketView.Product
            If baseViewModel.SelectedOrderType Is Nothing OrElse String.IsNullOrEmpty(product) Then
                Exit Sub
            End If

            Dim orderType As BridgeTraderOrderType = baseViewModel.SelectedOrderType.valueObject
            UpdateBuySellButtonText(orderType)
            SetLimitIncrement(product, UpDownControlType.Limit)
            Dim operation = formOrderTicketView.OperationType

            ' A Reverse operation keeps whatever requested price is already in the control.
            If operation <> PTOrderOperationType.Reverse Then

                Dim bPrice As Double

                ' For Close, the price comes from GetStopLimitValueForClose, which reads
                ' OpenPosition. A Nothing position ends in the Catch below.
                If operation = PTOrderOperationType.Close Then
                    bPrice = GetStopLimitValueForClose(orderType)
                Else
                    Dim buttonPrice As Double = GetDisplayedFillPrice()
                    bPrice = formOrderTicketView.GetStopLimitValue(buttonPrice, _
                                                                  product, _
                                                                  orderType, _
                                                                  operation)
                End If
                baseViewModel.RequestedPrice = bPrice
            End If

            ' This must run before IsOrderTypeExtComboBoxEnabled is set below, because that
            ' reads OrderTypeExtCollection.Count.
            FillExtCombos(orderType, ExtComboBoxes.RequestedPrice)

            ' This runs after RequestedPrice is set above. For stop and limit types,
            ' InitializeContingentData takes its base price from RequestedPrice.
            InitializeContingentData()
            baseViewModel.IsRequestedPriceControlEnabled = orderType = BridgeTraderOrderType.limit OrElse _
                                                                  orderType = BridgeTraderOrderType.stop
            ' The time-in-force combo is enabled only when there is a real choice, meaning
            ' more than one entry and not market.
            baseViewModel.IsOrderTypeExtComboBoxEnabled = _
                    orderType <> BridgeTraderOrderType.market AndAlso _
                    baseViewModel.OrderTypeExtCollection.Count > 1
            UpdateTabQuote()
            ' This is reset before UpdateCostSummary so a busy worker causes the margin fields
            ' to be cleared rather than left stale. OnLotSizeSelectionChanged,
            ' OnUpDownLimitValueChanged and OnAccountPanelUpdated do the same.
            CostSummaryMarginUpdateOnPriceUpdate = False
            UpdateCostSummary() ' margin calc for order type request

        Catch ex As Exception
            ApplicationModel.AppMsgBox.DebugMsg(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Enable the limit fild and use it to determine the best cost at that price. 
    ''' A new cost is evaluated each time the value of the limit updN changes, just like 
    ''' stop and close updates
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub OnUpDownLimitValueChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim orderType = baseViewModel.SelectedOrderType?.valueObject
        If orderType = BridgeTraderOrderType.stop OrElse _
               orderType = BridgeTraderOrderType.limit Then
            baseViewModel.SellPrice = baseViewModel.RequestedPrice.ToString
            UpdateBuySellButtonText(orderType)
        End If

        UpdateTabQuote()
        CostSummaryMarginUpdateOnPriceUpdate = False
        UpdateCostSummary() ' margin calc for change in Limit and wont reset the prices to the best ones

    End Sub

    Private Sub OnOrderTypeExtSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

        If baseViewModel.SelectedOrderTypeExt Is Nothing Then
            Exit Sub
        End If

        Try
            Select Case baseViewModel.SelectedOrderTypeExt.valueObject
                Case BridgeTraderTimeInForce.gtc
                    baseViewModel.OrderTypeExtToolTipText = mStrings.GetValue("ttip.order.good.until.cancel")
                Case BridgeTraderTimeInForce.gtw
                    baseViewModel.OrderTypeExtToolTipText = mStrings.GetValue("ttip.order.good.to.week")
                Case BridgeTraderTimeInForce.eod
                    baseViewModel.OrderTypeExtToolTipText = mStrings.GetValue("ttip.order.end.of.day")
                Case BridgeTraderTimeInForce.market
                    baseViewModel.OrderTypeExtToolTipText = mStrings.GetValue("lbl.order.excercise.market")
                Case Else
                    baseViewModel.OrderTypeExtToolTipText = ""
            End Select
        Catch ex As Exception
            formOrderTicketView.Cursor = Windows.Forms.Cursors.Default
            ApplicationModel.AppMsgBox.ErrorMsg(ex)
        Finally
            formOrderTicketView.Cursor = Windows.Forms.Cursors.Default
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Set the initial values in contingent stop and limit order parameter fields to display whenever
    ''' the contingent expander is expanded.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnContingentExpanderExpanded(ByVal sender As Object, ByVal e As EventArgs)
        InitializeContingentData()

        ' hide the scroll bar
        HideTicketScrollBar()
    End Sub

    Private Sub OnContingentExpanderCollapsed(ByVal sender As Object, ByVal e As EventArgs)
        ' hide the scroll bar
        HideTicketScrollBar()
    End Sub

    Protected Sub HideTicketScrollBar()
        tktViewModel.IsScrollBarVisbilityAuto = False
        formOrderTicketView.IsTicketViewScrollExtentChanged = True
    End Sub

    ''' <summary>
    ''' Call <see cref="ProcessOrder"/> with isBuy set to true.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnBuyButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ProcessOrder(True)
    End Sub

    ''' <summary>
    ''' Call <see cref="ProcessOrder"/> with isBuy set to false.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnSellButtonClick(ByVal sender As Object, ByVal e As EventArgs)
        ProcessOrder(False)
    End Sub

    Protected Overridable Sub ProcessOrder(ByVal isBuy As Boolean)
        If isBuy Then
            formOrderTicketView.ProcessOrderBuy(mTabOrderMethod)
        Else
            formOrderTicketView.ProcessOrderSell(mTabOrderMethod)
        End If
    End Sub

    ''' <summary>
    ''' Call <see cref="SetTabMode"/> when the user clicks the tab.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnTabSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
        Try
            ' Every tab manager receives this event. Only the one whose tab is now selected
            ' switches mode.
            If tktViewModel.SelectedTab = mTab Then
                SetTabMode()
            End If
            ' The multi-leg tab clears the status line on any tab change, not just when it
            ' becomes selected.
            If mTab = TicketViewModel.Tabs.MultiLeg Then
                formOrderTicketView.UpdateStatus(PTFormOrderTicketView.StatusIds.Empty)
            End If
            HideTicketScrollBar()

        Catch ex As Exception
            ApplicationModel.AppMsgBox.DebugMsg(ex, New StackFrame(0).GetMethod.Name)
        End Try
    End Sub
    Protected MustOverride Sub SetTabMode()

    'Option Ticket only
    Protected Sub UpdatePrice()
        If Not String.IsNullOrEmpty(formOrderTicketView.Product) Then
            formOrderTicketView.UpdatePrice(Nothing, False, True)
        End If
        formOrderTicketView.SetCommission()
        formOrderTicketView.BuySellButtonEnabled()
    End Sub


    ''' <summary>
    ''' Update the lot size selection and lot size selection list; and update total quantity.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateLotSizeData()
        ' The lot size is clamped to the open position's quantity. With no open position it
        ' becomes zero.
        If formOrderTicketView.OpenPosition IsNot Nothing AndAlso _
           baseViewModel.LotSize > formOrderTicketView.OpenPosition.Quantity Then
            baseViewModel.LotSize = formOrderTicketView.OpenPosition.Quantity
        ElseIf formOrderTicketView.OpenPosition Is Nothing Then
            baseViewModel.LotSize = 0
        End If

        UpdateTotalQty()
    End Sub

    ''' <summary>
    ''' Show the total quantity of the order, or nothing if it cannot be determined.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Sub UpdateTotalQty()
        Dim totalQty As Long = GetTotalQuantity()
        If totalQty < 0 Then
            baseViewModel.TotalQuantity = String.Empty
        Else
            ' This gives group separators and no decimals. For example, 300000 shows as
            ' "300,000".
            baseViewModel.TotalQuantity = String.Format("{0,0:N0}", totalQty)
        End If
    End Sub

    ''' <summary>
    ''' Set the buy and sell button text based on the currently selected order type.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateBuySellButtonText()
        Dim orderTypeListItem = baseViewModel.SelectedOrderType
        If orderTypeListItem IsNot Nothing Then
            UpdateBuySellButtonText(orderTypeListItem.valueObject)
        End If
    End Sub

    ''' <summary>
    ''' Set the buy and sell button text based on the selected order type.
    ''' </summary>
    ''' <param name="orderType"></param>
    ''' <remarks></remarks>
    Protected Sub UpdateBuySellButtonText(ByVal orderType As BridgeTraderOrderType)
        ' VB passes these properties ByRef by copying them in and writing them back after the
        ' call. Both button texts are therefore reassigned even when GetBuySellButtonText
        ' leaves them unchanged, for example for exercise.
        GetBuySellButtonText(orderType, baseViewModel.BuyButtonText, baseViewModel.SellButtonText)
    End Sub

    Protected Sub GetBuySellButtonText(ByRef buyText As String, ByRef sellText As String)
        Dim orderTypeListItem = baseViewModel.SelectedOrderType
        If orderTypeListItem IsNot Nothing Then
            GetBuySellButtonText(orderTypeListItem.valueObject, buyText, sellText)
        End If
    End Sub

    Private Sub GetBuySellButtonText(ByVal orderType As BridgeTraderOrderType, ByRef buyText As String, ByRef sellText As String)
        ' Exercise matches no case, so both button texts keep their previous values.
        Select Case orderType
            Case BridgeTraderOrderType.stop
                sellText = mStrings.GetValue("wpf.button.sell.stop.titlecase")
                buyText = mStrings.GetValue("wpf.button.buy.stop.titlecase")

            Case BridgeTraderOrderType.market
                sellText = mSellText
                buyText = mBuyText

            Case BridgeTraderOrderType.limit
                sellText = mStrings.GetValue("wpf.button.sell.limit.titlecase")
                buyText = mStrings.GetValue("wpf.button.buy.limit.titlecase")
        End Select
    End Sub

    Public Sub UpdateCommission(ByVal buy As Double, ByVal sell As Double)
        baseViewModel.BuyCommission = FormatNonPriceValue(buy)
        baseViewModel.SellCommission = FormatNonPriceValue(sell)
    End Sub

    Public Overridable Sub UpdateLanguage()
        ' Save the selected indexes and values of the contingent controls; the index is updated to the new
        ' collection on collection selection changed because of the binding, so they are restored below.
        Dim orderTypeExtSelectedIndex = baseViewModel.OrderTypeExtSelectedIndex
        Dim contingentStopExtSelectedIndex = baseViewModel.ContingentStopExtSelectedIndex
        Dim contingentLimitExtSelectedIndex = baseViewModel.ContingentLimitExtSelectedIndex
        Dim reqPrice = baseViewModel.RequestedPrice
        Dim reqStop = baseViewModel.RequestedContingentStop
        Dim reqLimit = baseViewModel.RequestedContingentLimit

        UpdateOrderTypeCollection()
        UpdateSelectedOrderType()

        UpdateOrderTypeExtCollection()
        UpdateSelectedOrderTypeExt()

        UpdateContingentStopExtCollection()
        UpdateSelectedContingentStopExt()

        UpdateContingentLimitExtCollection()
        UpdateSelectedContingentLimitExt()

        UpdateBuySellButtonText()

        ' The value is moved one increment away and then set back to what it was, so bound
        ' controls see a change even though the final value is the same. Near the maximum the
        ' nudge goes down instead of up, so the temporary value stays within
        ' RequestedPriceMaximum. The contingent stop and limit below follow the same pattern.
        If baseViewModel.RequestedPrice < baseViewModel.RequestedPriceMaximum Then
            baseViewModel.RequestedPrice = reqPrice + baseViewModel.RequestedPriceIncrement
        Else
            baseViewModel.RequestedPrice = reqPrice - baseViewModel.RequestedPriceIncrement
        End If
        baseViewModel.RequestedPrice = reqPrice
        If baseViewModel.RequestedContingentStop < baseViewModel.RequestedContingentStopMaximum Then
            baseViewModel.RequestedContingentStop = reqStop + baseViewModel.RequestedContingentStopIncrement
        Else
            baseViewModel.RequestedContingentStop = reqStop - baseViewModel.RequestedContingentStopIncrement
        End If
        baseViewModel.RequestedContingentStop = reqStop
        If baseViewModel.RequestedContingentLimit < baseViewModel.RequestedContingentLimitMaximum Then
            baseViewModel.RequestedContingentLimit = reqLimit + baseViewModel.RequestedContingentLimitIncrement
        Else
            baseViewModel.RequestedContingentLimit = reqLimit - baseViewModel.RequestedContingentLimitIncrement
        End If
        baseViewModel.RequestedContingentLimit = reqLimit

        ' set back the selected index
        baseViewModel.OrderTypeExtSelectedIndex = orderTypeExtSelectedIndex
        baseViewModel.ContingentStopExtSelectedIndex = contingentStopExtSelectedIndex
        baseViewModel.ContingentLimitExtSelectedIndex = contingentLimitExtSelectedIndex

    End Sub

#End Region

#Region "Multithreaded margin update"

    ''' <summary>
    ''' Wrapper class used to pass parameters into the <see cref="MarginUpdateBackgroundWorker"/>'s
    ''' background worker (<see cref="MarginUpdateBackgroundWorker_DoWork"/>) on a
    ''' separate thread.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class MarginInputParameters
        ''' <summary>
        ''' This is a snapshot taken on the UI thread, so the worker never reads form state.
        ''' </summary>
        Public ReadOnly mBuyOrdersList As ArrayList
        Public ReadOnly mSellOrdersList As ArrayList
        Public ReadOnly mOrderAccount As IBTAccount
        Public ReadOnly mPersonNumber As String

        Public Sub New(ByVal buyOrderList As ArrayList, ByVal sellOrderList As ArrayList, _
                       ByVal orderAcct As IBTAccount, ByVal persNum As String)
            mBuyOrdersList = buyOrderList
            mSellOrdersList = sellOrderList
            mOrderAccount = orderAcct
            mPersonNumber = persNum
        End Sub
    End Class

    ''' <summary>
    ''' Wrapper class that contains the result from the <see cref="MarginUpdateBackgroundWorker"/>'s
    ''' background worker (<see cref="MarginUpdateBackgroundWorker_DoWork"/>), which is passed to
    ''' the <see cref="RunWorkerCompleted"/> method.
    ''' </summary>
    ''' <remarks></remarks>
    Private Class MarginOutputParameters
        ''' <summary>
        ''' Either field may be Nothing when that side's orders were missing. RunWorkerCompleted
        ''' clears that side's pane.
        ''' </summary>
        Public ReadOnly bidBalanceInfo As IBTAccountBalanceInfo
        Public ReadOnly askBalanceInfo As IBTAccountBalanceInfo

        Public Sub New(ByVal bidResult As IBTAccountBalanceInfo, ByVal askResult As IBTAccountBalanceInfo)
            bidBalanceInfo = bidResult
            askBalanceInfo = askResult
        End Sub
    End Class

    ''' <summary>
    ''' Perform the task of updating the margin values on the bid and ask summary panes and increment
    ''' the number of margin update attempts made.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MarginUpdateBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        If e.Argument IsNot Nothing Then
            Try
                ' The cast throws for any other argument type. The Catch below swallows that,
                ' with the same outcome as an early return.
                Dim mp = CType(e.Argument, MarginInputParameters)
                ' Returning here leaves e.Result as Nothing. RunWorkerCompleted then takes its
                ' no-result branch.
                If String.IsNullOrEmpty(mp.mPersonNumber) OrElse mp.mOrderAccount Is Nothing Then
                    Exit Sub
                End If

                Dim bidBalanceInfo As IBTAccountBalanceInfo = Nothing
                Dim askBalanceInfo As IBTAccountBalanceInfo = Nothing

                ' The bid-priced orders travel in mSellOrdersList, so this list produces
                ' bidBalanceInfo. mBuyOrdersList holds the ask-priced orders and produces
                ' askBalanceInfo.
                If mp.mSellOrdersList IsNot Nothing Then
                    bidBalanceInfo = _
                        mp.mOrderAccount.EstimatedBalanceInfo(mp.mPersonNumber, mp.mSellOrdersList)
                End If

                If mp.mBuyOrdersList IsNot Nothing Then
                    askBalanceInfo = _
                        mp.mOrderAccount.EstimatedBalanceInfo(mp.mPersonNumber, mp.mBuyOrdersList)
                End If
                e.Result = New MarginOutputParameters(bidBalanceInfo, askBalanceInfo)
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' The default is True, which blanks both summary panes when the worker reports an error.
    ''' </summary>
    Protected Overridable ReadOnly Property ClearSummariesOnError As Boolean = True

    ''' <summary>
    ''' Update the current order account and clear the compiled values in the bid and ask summary panes
    ''' if required; trigger margin calculation again if necessary.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MarginUpdateBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, _
                                                                ByVal e As RunWorkerCompletedEventArgs)
        Try
            If e.Error Is Nothing AndAlso e.Result IsNot Nothing AndAlso _
               TypeOf e.Result Is MarginOutputParameters Then

                Dim res = CType(e.Result, MarginOutputParameters)
                If res.bidBalanceInfo IsNot Nothing Then
                    UpdateBidSummaryPane(res.bidBalanceInfo)
                Else
                    ClearBidSummaryPane()
                End If
                If res.askBalanceInfo IsNot Nothing Then
                    UpdateAskSummaryPane(res.askBalanceInfo)
                Else
                    ClearAskSummaryPane()
                End If


                ' A partial result moves the attempt counter up by one, capped at
                ' marginUpdateMaxAttempts. The counter runs from -1 after an account change up
                ' to 5.
                If res.bidBalanceInfo Is Nothing OrElse _
                   res.askBalanceInfo Is Nothing Then
                    If marginUpdateAttempts < marginUpdateMaxAttempts Then
                        marginUpdateAttempts += 1
                    End If
                Else
                    ' When both sides produced an estimate, the counter goes straight to the
                    ' cap.
                    marginUpdateAttempts = marginUpdateMaxAttempts
                End If
            Else
                ' No usable result is treated as final. This covers DoWork leaving early or
                ' swallowing an exception. Without an error, the panes keep whatever they
                ' showed.
                marginUpdateAttempts = marginUpdateMaxAttempts
                If e.Error IsNot Nothing Then
                    ApplicationModel.Logger.WriteToLog(e.Error.ToString, LoggerConstants.LogLevel.ERROR)
                    If ClearSummariesOnError Then
                        ClearBidSummaryPane()
                        ClearAskSummaryPane()
                    End If
                    If Not ClearSummariesOnError Then
                        ClearBidSummaryPane()
                        ClearAskSummaryPane()
                    End If
                End If
            End If
        Catch ex As Exception
            marginUpdateAttempts = marginUpdateMaxAttempts
            ClearBidSummaryPane()
            ClearAskSummaryPane()
            ApplicationModel.Logger.WriteToLog(ex.ToString, LoggerConstants.LogLevel.ERROR)
        End Try
        ' This flag is cleared outside the Try, so every path through this handler, including
        ' caught exceptions, lets AsyncUpdateMargin start the next run.
        isMarginUpdateInProgress = False
        ' After this block isMarginUpdatePending is always False. A later UpdateCostSummary
        ' call is what starts the next run.
        If isMarginUpdatePending OrElse marginUpdateAttempts < marginUpdateMaxAttempts Then
            ' do await another update when the worker is busy and a new update comes in 
            ' eg. tick in while updating
            isMarginUpdatePending = False
        End If
    End Sub

    ''' <summary>
    ''' Update the compiled values in the bid summary pane.
    ''' </summary>
    ''' <param name="bidbalanceInfo"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub UpdateBidSummaryPane(ByVal bidbalanceInfo As IBTAccountBalanceInfo)
        Dim currency As String = bidbalanceInfo.BaseCurrency
        ' The amount is shown with two decimals and group separators, followed by the currency
        ' code. For example, -1234.5 becomes "-1,234.50" plus the code.
        baseViewModel.BidTotalCost = String.Format("{0} {1}", _
                                                   String.Format(CostPriceFormatString, _
                                                                 bidbalanceInfo.BalanceAdjustment), _
                                                   currency)
        baseViewModel.BidResultingCashBalance = String.Format("{0} {1}", _
                                                               String.Format(CostPriceFormatString, _
                                                                             bidbalanceInfo.EndBalance), _
                                                               currency)
        baseViewModel.BidAdditionalMarginRequired = String.Format("{0} {1}", _
                                                                  String.Format(CostPriceFormatString, _
                                                                                bidbalanceInfo.MarginAdjustment), _
                                                                  currency)
        baseViewModel.BidResultingMarginRequired = String.Format("{0} {1}", _
                                                                 String.Format(CostPriceFormatString, _
                                                                               bidbalanceInfo.InitialMargin), _
                                                                 currency)

        Dim liquidityInfo As IAccountLiquidityInfo = bidbalanceInfo.GetCurrentLiquidityInfo

        ' The "0.00 %" format multiplies by 100. For example, 0.1234 shows as "12.34 %".
        If liquidityInfo.MarginPercentApplicable Then
            baseViewModel.BidResultingMarginUtilization = _
                Format(liquidityInfo.MarginUtilizationPercent, "0.00 %")
        Else
            baseViewModel.BidResultingMarginUtilization = _
                mStrings.GetValue("lbl.no.applicable")
        End If
    End Sub

    ''' <summary>
    ''' Update the compiled values in the ask summary pane.
    ''' </summary>
    ''' <param name="askBalanceInfo"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub UpdateAskSummaryPane(ByVal askBalanceInfo As IBTAccountBalanceInfo)
        Dim currency As String = askBalanceInfo.BaseCurrency
        baseViewModel.AskTotalCost = String.Format("{0} {1}", _
                                                   String.Format(CostPriceFormatString, _
                                                                 askBalanceInfo.BalanceAdjustment), _
                                                   currency)
        baseViewModel.AskResultingCashBalance = String.Format("{0} {1}", _
                                                               String.Format(CostPriceFormatString, _
                                                                             askBalanceInfo.EndBalance), _
                                                               currency)
        baseViewModel.AskAdditionalMarginRequired = String.Format("{0} {1}", _
                                                                  String.Format(CostPriceFormatString, _
                                                                                askBalanceInfo.MarginAdjustment), _
                                                                  currency)
        baseViewModel.AskResultingMarginRequired = String.Format("{0} {1}", _
                                                                 String.Format(CostPriceFormatString, _
                                                                               askBalanceInfo.InitialMargin), _
                                                                 currency)

        Dim liquidityInfo As IAccountLiquidityInfo = askBalanceInfo.GetCurrentLiquidityInfo

        ' The "0.00 %" format multiplies by 100. For example, 0.1234 shows as "12.34 %".
        If liquidityInfo.MarginPercentApplicable Then
            baseViewModel.AskResultingMarginUtilization = _
                Format(liquidityInfo.MarginUtilizationPercent, "0.00 %")
        Else
            baseViewModel.AskResultingMarginUtilization = _
                mStrings.GetValue("lbl.no.applicable")
        End If
    End Sub

    ''' <summary>
    ''' Reset the necessary text in the language dependent objects in this instance.
    ''' If an order is in progress for a multi-leg tab, the child order that failed is processed
    ''' again to check if margin is still not available.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SetLanguage()
        ' Update type to maintain the selection until it is used.
        Dim lotSize As Long = baseViewModel.LotSize

        ' Update the Lot Size combo.
        UpdateLotSizeList()

        ' Restore values after language change.
        baseViewModel.LotSize = lotSize

        ' init loc string
        mBuyText = mStrings.GetValue("wpf.button.buy.titlecase")
        ' UpdateTimeInForce and FillExtCombos read these fields. Displayed entries change only
        ' when those methods run after this.
        mSellText = mStrings.GetValue("wpf.button.sell.titlecase")
        mEODText = mStrings.GetValue("lbl.order.end.of.day")
        mGTCText = mStrings.GetValue("lbl.order.good.until.cancel")
        mGTWText = mStrings.GetValue("lbl.order.good.to.week")
        mMarketText = mStrings.GetValue("lbl.order.market")

    End Sub

#End Region

#Region "Enums"
    ''' <summary>
    ''' This selects which collection and selected index FillExtCombos fills.
    ''' </summary>
    Private Enum ExtComboBoxes As Integer
        RequestedPrice
        ContingentStop
        ContingentLimit
    End Enum

    Public Enum UpDownControlType As Integer
        Limit
        ContStop
        ContLimit
        Strike
    End Enum

    Public Enum UpDownControlIds As Integer
        CashLimit
        CashContStop
        CashContLimit
        OptionsStrike
        OptionsLimit
        OptionsContStop
        OptionsContLimit
    End Enum
#End Region

End Class
