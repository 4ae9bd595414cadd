Namespace Global.PTPresentation.ViewModels
''' <summary>
''' The order ticket as a whole: its three tabs (spot, options, multi-leg options), which tab is
''' selected, and the Buy and Sell clicks of each tab, which the view reports through BuyButtonClick
''' and SellButtonClick and the tab managers handle.
''' </summary>
Public Class TicketViewModel

    Public Enum Tabs
        Spot
        Options
        MultiLeg
    End Enum

    Public Event CashBuyButtonClick As EventHandler
    Public Event CashSellButtonClick As EventHandler
    Public Event OptionsBuyButtonClick As EventHandler
    Public Event OptionsSellButtonClick As EventHandler
    Public Event MultilegBuyButtonClick As EventHandler
    Public Event MultilegSellButtonClick As EventHandler
    ''' <summary>Another tab was selected (SelectedTab).</summary>
    Public Event CashOptionsTabSelectionChanged As EventHandler

    ''' <summary>The spot tab; the option tabs have one leg (options) and two (multi-leg).</summary>
    Public ReadOnly Property CashTab As New OrderTicketTabViewModel(0)
    Public ReadOnly Property OptionsTab As New OrderTicketTabViewModel(1)
    Public ReadOnly Property MultilegOptionsTab As New OrderTicketTabViewModel(2)

    ''' <summary>False once the ticket's content changed its height: the view fits its scroll bar anew.</summary>
    Public Property IsScrollBarVisbilityAuto As Boolean = True

    ' None until the view selects one, so the first selection is told too.
    Private mSelectedTab As Tabs = CType(-1, Tabs)

    Public Property SelectedTab As Tabs
        Get
            Return mSelectedTab
        End Get
        Set(ByVal value As Tabs)
            If value = mSelectedTab Then Exit Property
            mSelectedTab = value
            RaiseEvent CashOptionsTabSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>The view model of the tab.</summary>
    Public Function Tab(ByVal which As Tabs) As OrderTicketTabViewModel
        Select Case which
            Case Tabs.Options : Return OptionsTab
            Case Tabs.MultiLeg : Return MultilegOptionsTab
            Case Else : Return CashTab
        End Select
    End Function

    Public Sub BuyButtonClick(ByVal which As Tabs)
        Select Case which
            Case Tabs.Spot : RaiseEvent CashBuyButtonClick(Me, EventArgs.Empty)
            Case Tabs.Options : RaiseEvent OptionsBuyButtonClick(Me, EventArgs.Empty)
            Case Tabs.MultiLeg : RaiseEvent MultilegBuyButtonClick(Me, EventArgs.Empty)
        End Select
    End Sub

    Public Sub SellButtonClick(ByVal which As Tabs)
        Select Case which
            Case Tabs.Spot : RaiseEvent CashSellButtonClick(Me, EventArgs.Empty)
            Case Tabs.Options : RaiseEvent OptionsSellButtonClick(Me, EventArgs.Empty)
            Case Tabs.MultiLeg : RaiseEvent MultilegSellButtonClick(Me, EventArgs.Empty)
        End Select
    End Sub

End Class
End Namespace
