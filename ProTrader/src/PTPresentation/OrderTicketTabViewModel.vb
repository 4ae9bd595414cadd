Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports BridgeTraderInterfaces

Namespace Global.PTPresentation.ViewModels
''' <summary>
''' One tab of the order ticket: what it shows and what the user chose in it. PTTicketTabManager
''' fills and reads it; the view shows it and writes the user's choices back. The Bid side is the
''' Sell button's, the Ask side the Buy button's. Each change raises PropertyChanged (on the thread
''' that made it); a new order type, time in force or lot size selection, a new requested price and
''' the contingent expander opening or closing also raise their own events. Selections are kept as
''' indexes into their lists (-1 for none); a list replaced selects nothing.
''' The option tabs have legs (one, or two for multi-leg), each a side, call or put and strike,
''' and an expiry list.
''' </summary>
Public Class OrderTicketTabViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event OrderTypeSelectionChanged As EventHandler
    Public Event OrderTypeExtSelectionChanged As EventHandler
    Public Event LotSizeSelectionChanged As EventHandler
    Public Event RequestedPriceChanged As EventHandler
    Public Event ContingentExpanderExpanded As EventHandler
    Public Event ContingentExpanderCollapsed As EventHandler

    Private ReadOnly mValues As New Dictionary(Of String, Object)

    Public Sub New(ByVal legCount As Integer)
        For i As Integer = 1 To legCount
            Legs.Add(New OptionLeg(Me))
        Next
        AddHandler LotSizesCollection.CollectionChanged, Sub() SelectLotSize(LotSize)
    End Sub

    Private Function GetValue(Of T)(<CallerMemberName> Optional ByVal name As String = Nothing) As T
        Dim value As Object = Nothing
        If mValues.TryGetValue(name, value) Then Return DirectCast(value, T)
        Return Nothing
    End Function

    ''' <summary>Stores the value; True (and PropertyChanged raised) when it differs from the one held.</summary>
    Private Function SetValue(ByVal value As Object, <CallerMemberName> Optional ByVal name As String = Nothing) As Boolean
        Dim old As Object = Nothing
        If mValues.TryGetValue(name, old) AndAlso Object.Equals(old, value) Then Return False
        mValues(name) = value
        OnPropertyChanged(name)
        Return True
    End Function

    Friend Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    Private Shared Function ItemAt(Of T)(ByVal list As IList(Of T), ByVal index As Integer) As T
        If list Is Nothing OrElse index < 0 OrElse index >= list.Count Then Return Nothing
        Return list(index)
    End Function

#Region "Order type and time in force"

    Public Property OrderTypesCollection As ObservableCollection(Of PTListItem(Of BridgeTraderOrderType))
        Get
            Return GetValue(Of ObservableCollection(Of PTListItem(Of BridgeTraderOrderType)))()
        End Get
        Set(ByVal value As ObservableCollection(Of PTListItem(Of BridgeTraderOrderType)))
            Dim selected = SelectedOrderType
            SetValue(value)
            SetValue(-1, NameOf(OrderTypeSelectedIndex))
            If selected IsNot Nothing Then RaiseEvent OrderTypeSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property OrderTypeSelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(OrderTypeSelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            If SetValue(value) Then RaiseEvent OrderTypeSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public ReadOnly Property SelectedOrderType As PTListItem(Of BridgeTraderOrderType)
        Get
            Return ItemAt(OrderTypesCollection, OrderTypeSelectedIndex)
        End Get
    End Property

    ''' <summary>The time in force of the order.</summary>
    Public Property OrderTypeExtCollection As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce))
        Get
            Return GetValue(Of ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))()
        End Get
        Set(ByVal value As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))
            Dim selected = SelectedOrderTypeExt
            SetValue(value)
            SetValue(-1, NameOf(OrderTypeExtSelectedIndex))
            If selected IsNot Nothing Then RaiseEvent OrderTypeExtSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property OrderTypeExtSelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(OrderTypeExtSelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            If SetValue(value) Then RaiseEvent OrderTypeExtSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public ReadOnly Property SelectedOrderTypeExt As PTListItem(Of BridgeTraderTimeInForce)
        Get
            Return ItemAt(OrderTypeExtCollection, OrderTypeExtSelectedIndex)
        End Get
    End Property

    Public Property OrderTypeExtToolTipText As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property IsOrderTypeExtComboBoxEnabled As Boolean
        Get
            Return GetValue(Of Boolean)()
        End Get
        Set(ByVal value As Boolean)
            SetValue(value)
        End Set
    End Property

#End Region

#Region "Lot size"

    ''' <summary>
    ''' The lot sizes offered; an item whose value text differs from its display text is the entry
    ''' that opens the custom lot size dialog.
    ''' </summary>
    Public ReadOnly Property LotSizesCollection As New ObservableCollection(Of PTListItem(Of Long))

    ''' <summary>Puts the items in the lot size list in place of those it held.</summary>
    Public Sub UpdateLotSizesCollection(ByVal items As IEnumerable(Of PTListItem(Of Long)))
        LotSizesCollection.Clear()
        For Each item As PTListItem(Of Long) In items
            LotSizesCollection.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' The lots of the order. Setting it selects the first plain list entry of that size, or none
    ''' (the view then shows the number alone).
    ''' </summary>
    Public Property LotSize As Long
        Get
            Return GetValue(Of Long)()
        End Get
        Set(ByVal value As Long)
            Dim changed As Boolean = SetValue(value)
            If SelectLotSize(value) OrElse changed Then RaiseEvent LotSizeSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    ''' <summary>Selects the first plain entry of the size; True when the selection changed.</summary>
    Private Function SelectLotSize(ByVal size As Long) As Boolean
        Dim index As Integer = -1
        For i As Integer = 0 To LotSizesCollection.Count - 1
            Dim item As PTListItem(Of Long) = LotSizesCollection(i)
            If item IsNot Nothing AndAlso item.valueObject = size AndAlso item.value = item.display Then
                index = i
                Exit For
            End If
        Next
        Return SetValue(index, NameOf(LotSizesSelectedIndex))
    End Function

    ''' <summary>The entry chosen; a plain entry sets LotSize, the custom entry leaves it.</summary>
    Public Property LotSizesSelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(LotSizesSelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            Dim changed As Boolean = SetValue(value)
            Dim item As PTListItem(Of Long) = SelectedLotSizeItem
            If item IsNot Nothing AndAlso item.value = item.display Then changed = SetValue(item.valueObject, NameOf(LotSize)) OrElse changed
            If changed Then RaiseEvent LotSizeSelectionChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public ReadOnly Property SelectedLotSizeItem As PTListItem(Of Long)
        Get
            Return ItemAt(LotSizesCollection, LotSizesSelectedIndex)
        End Get
    End Property

    ''' <summary>The most lots the order may have (0 or less: no limit known).</summary>
    Public Property LotSizeMax As Long
        Get
            Return GetValue(Of Long)()
        End Get
        Set(ByVal value As Long)
            SetValue(value)
        End Set
    End Property

    ''' <summary>The order's quantity (lots times the contract size), as shown.</summary>
    Public Property TotalQuantity As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

#End Region

#Region "Requested price"

    ''' <summary>The price of a stop or limit order.</summary>
    Public Property RequestedPrice As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            If SetValue(value) Then RaiseEvent RequestedPriceChanged(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property RequestedPriceMinimum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedPriceMaximum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedPriceIncrement As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedPriceDecimalPlaces As Integer
        Get
            Return GetValue(Of Integer)()
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property IsRequestedPriceControlEnabled As Boolean
        Get
            Return GetValue(Of Boolean)()
        End Get
        Set(ByVal value As Boolean)
            SetValue(value)
        End Set
    End Property

#End Region

#Region "Contingent stop and limit"

    Public Property IsContingentExpanderVisible As Boolean
        Get
            Return GetValue(Of Boolean)()
        End Get
        Set(ByVal value As Boolean)
            SetValue(value)
        End Set
    End Property

    ''' <summary>The contingent stop and limit orders are shown (and go with the order).</summary>
    Public Property IsContingentExpanded As Boolean
        Get
            Return GetValue(Of Boolean)()
        End Get
        Set(ByVal value As Boolean)
            If Not SetValue(value) Then Exit Property
            If value Then
                RaiseEvent ContingentExpanderExpanded(Me, EventArgs.Empty)
            Else
                RaiseEvent ContingentExpanderCollapsed(Me, EventArgs.Empty)
            End If
        End Set
    End Property

    Public Property RequestedContingentStop As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentStopMinimum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentStopMaximum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentStopIncrement As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentStopDecimalPlaces As Integer
        Get
            Return GetValue(Of Integer)()
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property ContingentStopExtCollection As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce))
        Get
            Return GetValue(Of ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))()
        End Get
        Set(ByVal value As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))
            SetValue(value)
            SetValue(-1, NameOf(ContingentStopExtSelectedIndex))
        End Set
    End Property

    Public Property ContingentStopExtSelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(ContingentStopExtSelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public ReadOnly Property SelectedContingentStopExt As PTListItem(Of BridgeTraderTimeInForce)
        Get
            Return ItemAt(ContingentStopExtCollection, ContingentStopExtSelectedIndex)
        End Get
    End Property

    Public Property RequestedContingentLimit As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentLimitMinimum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentLimitMaximum As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentLimitIncrement As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property RequestedContingentLimitDecimalPlaces As Integer
        Get
            Return GetValue(Of Integer)()
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public Property ContingentLimitExtCollection As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce))
        Get
            Return GetValue(Of ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))()
        End Get
        Set(ByVal value As ObservableCollection(Of PTListItem(Of BridgeTraderTimeInForce)))
            SetValue(value)
            SetValue(-1, NameOf(ContingentLimitExtSelectedIndex))
        End Set
    End Property

    Public Property ContingentLimitExtSelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(ContingentLimitExtSelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public ReadOnly Property SelectedContingentLimitExt As PTListItem(Of BridgeTraderTimeInForce)
        Get
            Return ItemAt(ContingentLimitExtCollection, ContingentLimitExtSelectedIndex)
        End Get
    End Property

#End Region

#Region "Buttons"

    Public Property BuyButtonText As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SellButtonText As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>The price the Buy button shows.</summary>
    Public Property BuyPrice As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    ''' <summary>The price the Sell button shows.</summary>
    Public Property SellPrice As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BuyCommission As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property SellCommission As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

#End Region

#Region "Cost summaries"

    ''' <summary>The cost of the Sell order, shown when its summary pane is collapsed.</summary>
    Public Property BidCostSummaryHeader As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskCostSummaryHeader As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidCost As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidCommissionsAndFees As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidTotalCost As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidAdditionalMarginRequired As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidResultingCashBalance As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidResultingMarginRequired As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property BidResultingMarginUtilization As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskCost As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskCommissionsAndFees As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskTotalCost As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskAdditionalMarginRequired As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskResultingCashBalance As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskResultingMarginRequired As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

    Public Property AskResultingMarginUtilization As String
        Get
            Return GetValue(Of String)()
        End Get
        Set(ByVal value As String)
            SetValue(value)
        End Set
    End Property

#End Region

#Region "Options"

    ''' <summary>The expiries offered (display: tenor and date) and the one chosen.</summary>
    Public Property ExpiryCollection As ObservableCollection(Of PTListItem(Of Date))
        Get
            Return GetValue(Of ObservableCollection(Of PTListItem(Of Date)))()
        End Get
        Set(ByVal value As ObservableCollection(Of PTListItem(Of Date)))
            SetValue(value)
            SetValue(-1, NameOf(ExpirySelectedIndex))
        End Set
    End Property

    Public Property ExpirySelectedIndex As Integer
        Get
            Return If(mValues.ContainsKey(NameOf(ExpirySelectedIndex)), GetValue(Of Integer)(), -1)
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    Public ReadOnly Property SelectedExpiry As PTListItem(Of Date)
        Get
            Return ItemAt(ExpiryCollection, ExpirySelectedIndex)
        End Get
    End Property

    Public Property StrikeIncrement As Decimal
        Get
            Return GetValue(Of Decimal)()
        End Get
        Set(ByVal value As Decimal)
            SetValue(value)
        End Set
    End Property

    Public Property StrikeDecimalPlaces As Integer
        Get
            Return GetValue(Of Integer)()
        End Get
        Set(ByVal value As Integer)
            SetValue(value)
        End Set
    End Property

    ''' <summary>The option legs: one on the options tab, two on the multi-leg tab, none on spot.</summary>
    Public ReadOnly Property Legs As New List(Of OptionLeg)

    ''' <summary>
    ''' One option of the order: its side (for a buy of the whole order; a sell turns every leg
    ''' round), call or put, and strike. A change shows as PropertyChanged "Legs" of the tab.
    ''' </summary>
    Public Class OptionLeg
        Private ReadOnly mOwner As OrderTicketTabViewModel
        Private mIsBuy As Boolean = True
        Private mIsCall As Boolean = True
        Private mStrike As Decimal

        Friend Sub New(ByVal owner As OrderTicketTabViewModel)
            mOwner = owner
        End Sub

        Public Property IsBuy As Boolean
            Get
                Return mIsBuy
            End Get
            Set(ByVal value As Boolean)
                If value = mIsBuy Then Exit Property
                mIsBuy = value
                mOwner.OnPropertyChanged(NameOf(Legs))
            End Set
        End Property

        Public Property IsCall As Boolean
            Get
                Return mIsCall
            End Get
            Set(ByVal value As Boolean)
                If value = mIsCall Then Exit Property
                mIsCall = value
                mOwner.OnPropertyChanged(NameOf(Legs))
            End Set
        End Property

        Public Property Strike As Decimal
            Get
                Return mStrike
            End Get
            Set(ByVal value As Decimal)
                If value = mStrike Then Exit Property
                mStrike = value
                mOwner.OnPropertyChanged(NameOf(Legs))
            End Set
        End Property
    End Class

#End Region

End Class
End Namespace
