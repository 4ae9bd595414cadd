Imports BridgeTraderInterfaces
Imports PTPresentation.ViewModels
Imports ProTrader.Forms

''' <summary>
''' The spot tab of the order ticket. Its buttons show the product's ask (Buy) and bid (Sell), or
''' the requested price of a stop or limit order; its cost summary header and cost show the order's
''' value in the product's second currency, with the commission beside it. It works (quote, cost
''' summary, margin) only while it is the selected tab and no order is in progress.
''' </summary>
Public Class PTSpotTicketTabManager
    Inherits PTTicketTabManager

    Public Sub New(ByRef ticket As TicketViewModel, ByRef view As PTFormOrderTicketView)
        MyClass.New(ticket, TicketViewModel.Tabs.Spot, view)
    End Sub

    Protected Sub New(ByRef ticket As TicketViewModel, ByVal tab As TicketViewModel.Tabs, ByRef view As PTFormOrderTicketView)
        MyBase.New(ticket, tab, view)
    End Sub

    ''' <summary>A new price of the ticket's product: the tab's quote, then, withCostSummary, its cost summary and margin.</summary>
    Public Sub OnPriceUpdate(ByVal withCostSummary As Boolean)
        UpdateTabQuote()
        If withCostSummary Then
            CostSummaryMarginUpdateOnPriceUpdate = True
            UpdateCostSummary()
        End If
    End Sub

    ''' <summary>The product's second currency, in which its prices and costs are counted ("" when unknown).</summary>
    Protected Function QuoteCurrency() As String
        Try
            Return ApplicationModel.SymbolsCompany(formOrderTicketView.Product).CCY2
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Protected Function FormatQuote(ByVal price As Double) As String
        If String.IsNullOrEmpty(formOrderTicketView.Product) Then Return ""
        Return Utilities.Format.FormatPrice(price, formOrderTicketView.Product, False)
    End Function

    Protected Function IsStopOrLimit() As Boolean
        Dim orderType As PTListItem(Of BridgeTraderOrderType) = baseViewModel.SelectedOrderType
        Return orderType IsNot Nothing AndAlso (orderType.valueObject = BridgeTraderOrderType.stop OrElse orderType.valueObject = BridgeTraderOrderType.limit)
    End Function

    Protected Overrides Sub UpdateCostSummaryHeader(ByVal lotSize As Long, ByVal bidCost As Decimal, ByVal askCost As Decimal)
        Dim currency As String = QuoteCurrency()
        baseViewModel.BidCostSummaryHeader = String.Format("{0:N0}: ", lotSize) & String.Format(CostSummaryPriceFormatString, bidCost) & " " & currency
        baseViewModel.AskCostSummaryHeader = String.Format("{0:N0}: ", lotSize) & String.Format(CostSummaryPriceFormatString, askCost) & " " & currency
        baseViewModel.BidCost = String.Format(CostPriceFormatString, bidCost) & " " & currency
        baseViewModel.AskCost = String.Format(CostPriceFormatString, askCost) & " " & currency
        baseViewModel.BidCommissionsAndFees = baseViewModel.SellCommission
        baseViewModel.AskCommissionsAndFees = baseViewModel.BuyCommission
    End Sub

    Protected Overrides Sub ClearBidCostSummaryHeader()
        baseViewModel.BidCostSummaryHeader = String.Empty
    End Sub

    Protected Overrides Sub ClearAskCostSummaryHeader()
        baseViewModel.AskCostSummaryHeader = String.Empty
    End Sub

    Protected Overrides Function CanUpdateCostSummary() As Boolean
        Return tktViewModel.SelectedTab = mTab AndAlso Not IsOrderInProgress
    End Function

    Protected Overrides Sub ClearBidMargin()
        baseViewModel.BidAdditionalMarginRequired = String.Empty
        baseViewModel.BidResultingMarginRequired = String.Empty
        baseViewModel.BidResultingMarginUtilization = String.Empty
    End Sub

    Protected Overrides Sub ClearAskMargin()
        baseViewModel.AskAdditionalMarginRequired = String.Empty
        baseViewModel.AskResultingMarginRequired = String.Empty
        baseViewModel.AskResultingMarginUtilization = String.Empty
    End Sub

    ''' <summary>Clears what UpdateBidSummaryPane fills in.</summary>
    Protected Overrides Sub ClearBidSummaryPane()
        ClearBidMargin()
        baseViewModel.BidTotalCost = String.Empty
        baseViewModel.BidResultingCashBalance = String.Empty
    End Sub

    Protected Overrides Sub ClearAskSummaryPane()
        ClearAskMargin()
        baseViewModel.AskTotalCost = String.Empty
        baseViewModel.AskResultingCashBalance = String.Empty
    End Sub

    ''' <summary>The buttons' prices: the requested price of a stop or limit order, else the price each side fills at.</summary>
    Protected Overrides Sub UpdateTabQuote()
        If IsStopOrLimit() Then
            baseViewModel.BuyPrice = FormatQuote(CDbl(baseViewModel.RequestedPrice))
            baseViewModel.SellPrice = baseViewModel.BuyPrice
        Else
            baseViewModel.BuyPrice = FormatQuote(GetDisplayedFillPrice(True))
            baseViewModel.SellPrice = FormatQuote(GetDisplayedFillPrice(False))
        End If
    End Sub

    Protected Overrides Function GetDisplayedFillPriceCore(ByVal isBuy As Boolean) As Double
        If String.IsNullOrEmpty(formOrderTicketView.Product) Then Return 0
        Return GetDisplayedCashFillPrice(isBuy)
    End Function

    ''' <summary>The tab was selected: its quote, commission, buttons and cost summary are brought up to date.</summary>
    Protected Overrides Sub SetTabMode()
        UpdateTabQuote()
        formOrderTicketView.SetCommission()
        formOrderTicketView.BuySellButtonEnabled()
        CostSummaryMarginUpdateOnPriceUpdate = False
        UpdateCostSummary()
    End Sub

End Class
