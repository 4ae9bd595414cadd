Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports IxroLor
Imports PTPresentation.ViewModels
Imports ProTrader.Base
Imports ProTrader.Forms

''' <summary>
''' The options tab of the order ticket: an expiry from the product's price settings (one per
''' tenor to come), and the tab's legs (call or put, strike), each priced from MelneVio's option
''' quote (PTOptionQuoteRow). The buttons show the premium to pay for the whole order (Buy) and
''' to receive (Sell). A new expiry or leg is priced at once; strikes start at the money, each
''' further leg LegStrikeSteps strike increments above the one before.
''' </summary>
Public Class PTOptionsTicketTabManager
    Inherits PTSpotTicketTabManager

    Public Const LegStrikeSteps As Integer = 10

    Private mExpiryProduct As String
    Private mStrikeIncrement As Double
    Private mBids As Double()
    Private mAsks As Double()
    Private mUpdating As Boolean

    Public Sub New(ByRef ticket As TicketViewModel, ByRef view As PTFormOrderTicketView)
        MyClass.New(ticket, TicketViewModel.Tabs.Options, view)
    End Sub

    Protected Sub New(ByRef ticket As TicketViewModel, ByVal tab As TicketViewModel.Tabs, ByRef view As PTFormOrderTicketView)
        MyBase.New(ticket, tab, view)
        ReDim mBids(baseViewModel.Legs.Count - 1)
        ReDim mAsks(baseViewModel.Legs.Count - 1)
        AddHandler baseViewModel.PropertyChanged, AddressOf OnOptionChanged
    End Sub

    Public Overrides Sub Close()
        RemoveHandler baseViewModel.PropertyChanged, AddressOf OnOptionChanged
        MyBase.Close()
    End Sub

    Protected Overrides Sub InitializeCore()
        LoadExpiries()
        MyBase.InitializeCore()
    End Sub

    ''' <summary>Another expiry prices the legs again (strikes not yet set start at the money); another leg too.</summary>
    Private Sub OnOptionChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If mUpdating Then Exit Sub
        Select Case e.PropertyName
            Case NameOf(OrderTicketTabViewModel.ExpirySelectedIndex), NameOf(OrderTicketTabViewModel.Legs)
                mUpdating = True
                Try
                    If e.PropertyName = NameOf(OrderTicketTabViewModel.ExpirySelectedIndex) Then DefaultStrikes()
                    UpdateTabQuote()
                Finally
                    mUpdating = False
                End Try
                CostSummaryMarginUpdateOnPriceUpdate = False
                UpdateCostSummary()
        End Select
    End Sub

    ''' <summary>The product's expiries to come, one per tenor of its price settings, soonest first; the first is chosen.</summary>
    Private Sub LoadExpiries()
        mExpiryProduct = formOrderTicketView.Product
        Dim expiries As New SortedDictionary(Of Date, String)
        If Not String.IsNullOrEmpty(mExpiryProduct) Then
            Try
                Dim now As Date = Main.Main.ptApplication.GetServerTime()
                For Each settings As IPricesSettings In Main.Main.ptApplication.GetCurrentPrice(mExpiryProduct).Settings
                    If settings.ExpirationDate > now AndAlso Not expiries.ContainsKey(settings.ExpirationDate) Then expiries(settings.ExpirationDate) = settings.Tenor
                Next
            Catch ex As Exception
                ApplicationModel.AppMsgBox.DebugMsg(ex, "expiries of " & mExpiryProduct)
            End Try
        End If
        Dim list As New ObservableCollection(Of PTListItem(Of Date))
        For Each expiry As KeyValuePair(Of Date, String) In expiries
            list.Add(New PTListItem(Of Date)(expiry.Key, expiry.Value & "  " & expiry.Key.ToString("dd MMM yyyy")))
        Next
        Dim updating As Boolean = mUpdating
        mUpdating = True
        Try
            For Each leg As OrderTicketTabViewModel.OptionLeg In baseViewModel.Legs
                leg.Strike = 0
            Next
            baseViewModel.ExpiryCollection = list
        Finally
            mUpdating = updating
        End Try
        If list.Count > 0 Then baseViewModel.ExpirySelectedIndex = 0
        If mUpdating Then DefaultStrikes()
    End Sub

    ''' <summary>A quote row of the chosen expiry (Nothing without one), which also gives the strike increment.</summary>
    Private Function QuoteRow() As PTOptionQuoteRow
        Dim expiry As PTListItem(Of Date) = baseViewModel.SelectedExpiry
        If expiry Is Nothing OrElse String.IsNullOrEmpty(formOrderTicketView.Product) Then Return Nothing
        Dim app As PTApplication = Main.Main.ptApplication
        Dim row As New PTOptionQuoteRow(app)
        row.Initialize(expiry.valueObject.ToString(), app.GetCurrentPrice(formOrderTicketView.Product), app.GetServerTime())
        mStrikeIncrement = row.strikeIncrement
        Return row
    End Function

    ''' <summary>Strikes not yet set: at the money (the mid rounded to the strike increment), each further leg LegStrikeSteps increments up.</summary>
    Private Sub DefaultStrikes()
        Try
            If QuoteRow() Is Nothing Then Exit Sub
            Dim product As String = formOrderTicketView.Product
            Dim places As Integer = ApplicationModel.GetStrikeDecimalPlaces(product, baseViewModel.SelectedExpiry.valueObject)
            SetLimitIncrement(places, UpDownControlType.Strike)
            Dim increment As Double = CDbl(baseViewModel.StrikeIncrement)
            Dim mid As Double = (formOrderTicketView.LastBid + formOrderTicketView.LastAsk) / 2
            Dim atTheMoney As Double = Math.Round(mid / increment) * increment
            For i As Integer = 0 To baseViewModel.Legs.Count - 1
                If baseViewModel.Legs(i).Strike <= 0 Then baseViewModel.Legs(i).Strike = CDec(Math.Round(atTheMoney + i * LegStrikeSteps * increment, places))
            Next
        Catch ex As Exception
            ApplicationModel.AppMsgBox.DebugMsg(ex, "strikes of " & formOrderTicketView.Product)
        End Try
    End Sub

    Protected Overrides Sub SetLimitIncrementCore(ByVal decimalPlaces As Integer, ByVal numUpDownType As UpDownControlType, ByVal increment As Decimal)
        If numUpDownType = UpDownControlType.Strike Then
            baseViewModel.StrikeDecimalPlaces = decimalPlaces
            baseViewModel.StrikeIncrement = If(mStrikeIncrement > 0, CDec(mStrikeIncrement), increment)
        Else
            MyBase.SetLimitIncrementCore(decimalPlaces, numUpDownType, increment)
        End If
    End Sub

    ''' <summary>The premium of a leg bought (its ask) or sold (its bid); -1 while it has no quote.</summary>
    Public Function LegPrice(ByVal leg As Integer, ByVal buy As Boolean) As Double
        Return If(buy, mAsks(leg), mBids(leg))
    End Function

    ''' <summary>
    ''' Prices each leg (its bid and ask, -1 without a quote) on the chosen expiry; a new product
    ''' first brings its expiries. Then the buttons' prices, as on the spot tab.
    ''' </summary>
    Protected Overrides Sub UpdateTabQuote()
        If formOrderTicketView.Product <> mExpiryProduct Then LoadExpiries()
        For i As Integer = 0 To mBids.Length - 1
            mBids(i) = -1
            mAsks(i) = -1
        Next
        Try
            Dim row As PTOptionQuoteRow = QuoteRow()
            If row IsNot Nothing Then
                For i As Integer = 0 To baseViewModel.Legs.Count - 1
                    Dim leg As OrderTicketTabViewModel.OptionLeg = baseViewModel.Legs(i)
                    If leg.Strike <= 0 Then Continue For
                    row.GetOptionValues(CDbl(leg.Strike), mAsks(i), mBids(i), If(leg.IsCall, fxbOptionType.Call, fxbOptionType.Put),
                                        baseViewModel.SelectedExpiry.valueObject, False, Date.MinValue)
                Next
            End If
        Catch ex As Exception
            ApplicationModel.AppMsgBox.DebugMsg(ex, "option quote of " & formOrderTicketView.Product)
        End Try
        MyBase.UpdateTabQuote()
    End Sub

    ''' <summary>
    ''' The premium of the whole order: bought legs at their ask less sold legs at their bid (a Sell
    ''' turns each leg round and gives what is received); 0 while a leg has no quote.
    ''' </summary>
    Protected Overrides Function GetDisplayedFillPriceCore(ByVal isBuy As Boolean) As Double
        If baseViewModel.Legs.Count = 0 Then Return 0
        Dim total As Double = 0
        For i As Integer = 0 To baseViewModel.Legs.Count - 1
            Dim legBought As Boolean = If(isBuy, baseViewModel.Legs(i).IsBuy, Not baseViewModel.Legs(i).IsBuy)
            Dim price As Double = LegPrice(i, legBought)
            If price < 0 Then Return 0
            total += If(legBought, price, -price)
        Next
        Return If(isBuy, total, -total)
    End Function

    Protected Overrides Function CanUpdateCostSummary() As Boolean
        Return MyBase.CanUpdateCostSummary() AndAlso baseViewModel.SelectedExpiry IsNot Nothing AndAlso
               baseViewModel.Legs.All(Function(leg) leg.Strike > 0)
    End Function

    ''' <summary>The tab was selected: the expiries of the product, then prices, commission, buttons and cost summary.</summary>
    Protected Overrides Sub SetTabMode()
        If formOrderTicketView.Product <> mExpiryProduct Then LoadExpiries()
        UpdatePrice()
        CostSummaryMarginUpdateOnPriceUpdate = False
        UpdateCostSummary()
    End Sub

End Class
