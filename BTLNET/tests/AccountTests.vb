''' <summary>An account whose server reports are the test's.</summary>
Friend Class TestAccount
    Inherits CBTAccount

    Public OpenPositionsReport As String
    Public ClosedPositionsReport As String
    Public ClosedReportCalls As Integer

    Public Sub New(ByVal bt As IBridgeTrader)
        MyBase.New("1001", bt)
    End Sub

    Protected Overrides Function GetOpenPositions() As String
        Return OpenPositionsReport
    End Function

    Protected Overrides Function GetClosedPositions(ByVal RequestDate As Date, ByVal DateCoverage As BridgeTraderReportCoverages) As String
        ClosedReportCalls += 1
        Return ClosedPositionsReport
    End Function
End Class

Public Class AccountTests

    Private Shared Function Row(ByVal order As Integer, ByVal buy As String, ByVal qty As Integer, ByVal filled As Double, Optional ByVal extra As String = "") As String
        Return "<row><AccountNumber>1001</AccountNumber><Product>EURUSD</Product><OrderNumber>" & order & "</OrderNumber><PositionNumber>" & order &
            "</PositionNumber><Quantity>" & qty & "</Quantity><Filled>" & filled & "</Filled><ContractSize>100000</ContractSize><Cost>" & (-qty * 10) &
            "</Cost><txn_type>0</txn_type><trade_type>0</trade_type><openind>1</openind><buyInd>" & buy &
            "</buyInd><processedind>2</processedind><value_currency>USD</value_currency>" & extra & "</row>"
    End Function

    Private Shared ReadOnly OpenReport As String = "<queryresults>" &
        Row(501, "B", 3, 1.1, "<EndBalance>10000</EndBalance><CreditLine>500</CreditLine><TotalInitialMargin>2000</TotalInitialMargin>") &
        Row(502, "B", 1, 1.14) & Row(503, "S", 2, 1.12) & Row(504, "B", 1, 1.1, "<GroupOrderNumber>900</GroupOrderNumber>") & "</queryresults>"

    Private Shared Function ReloadedAccount(ByVal report As String, ByRef update As accountUpdateEventArgs) As TestAccount
        Dim account As New TestAccount(NewBridgeTrader(New TestConnector())) With {.OpenPositionsReport = report}
        Dim received As accountUpdateEventArgs = Nothing
        AddHandler DirectCast(account, IBTAccount).Update, Sub(e) received = e
        DirectCast(account, IBTAccount).Reload()
        WaitFor(Function() received IsNot Nothing)
        update = received
        Return account
    End Function

    <Fact>
    Public Sub Reload_ImportsOpenPositions_WithProductSummaryAndBalance()
        Dim update As accountUpdateEventArgs = Nothing
        Dim account As IBTAccount = ReloadedAccount(OpenReport, update)

        Assert.Null(update.Exception)
        Assert.Equal({"1001"}, update.UpdatedAccounts.ToArray())
        Assert.Equal(4, account.OpenPositions().Count)
        Assert.Equal(1L, account.GroupOpenPosition(900).Quantity)
        Dim sell As IBTOpenPosition = account.OpenPosition(503)
        Assert.True(sell.isSell)
        Assert.Equal(2, sell.Quantity)

        Dim summary As IBTAccountProductSummary = Assert.Single(account.SpotSummary("EURUSD"))
        Assert.Equal(5, summary.QuantityBuy)
        Assert.Equal(2, summary.QuantitySell)
        Assert.Equal(1.108, summary.AverageBuy, 10)
        Assert.Equal(-50, summary.TotalOpenCostBuy)

        Dim balance As IBTAccountBalanceInfo = account.BalanceInfo("1001")
        Assert.Equal(10000, balance.EndBalance)
        Assert.Equal(2000, balance.InitialMargin)
        Assert.Equal(8000, balance.CashExcess)
        Assert.Equal(500, balance.CreditLine)
    End Sub

    <Fact>
    Public Sub CustomSummaries_SumUpOnlyTheGroupedPositions_PerProduct()
        Dim update As accountUpdateEventArgs = Nothing
        Dim account As IBTAccount = ReloadedAccount(OpenReport, update)

        Dim summaries As Dictionary(Of String, List(Of IBTAccountProductSummary)) = account.CustomSummaries(BridgeTraderTxnTypes.FXSpot, Nothing, Nothing)

        Assert.Equal({"EURUSD"}, summaries.Keys)
        Dim summary As IBTAccountProductSummary = Assert.Single(summaries("EURUSD"))
        Assert.Equal(1, summary.QuantityBuy)
    End Sub

    <Fact>
    Public Sub ClosedPositions_AreReadFromTheClosedReport_OncePerDay()
        Dim update As accountUpdateEventArgs = Nothing
        Dim account As TestAccount = ReloadedAccount(OpenReport, update)
        account.ClosedPositionsReport = "<queryresults>" & Row(401, "S", 1, 1.13, "<OpenFilled>1.1</OpenFilled>") & "</queryresults>"

        Dim closed As ArrayList = DirectCast(account, IBTAccount).ClosedCancelledPositions(#7/3/2024 9:00:00 AM#, BridgeTraderReportCoverages.TODAY)
        DirectCast(account, IBTAccount).ClosedCancelledPositions(#7/3/2024 5:00:00 PM#, BridgeTraderReportCoverages.TODAY)

        Assert.Equal(401L, DirectCast(Assert.Single(closed), IBTPosition).OrderNumber)
        Assert.Equal(1, account.ClosedReportCalls)
    End Sub

    <Fact>
    Public Sub Reload_OfAnErrorReport_IsReportedAndKeepsThePositions()
        Dim update As accountUpdateEventArgs = Nothing
        Dim account As TestAccount = ReloadedAccount(OpenReport, update)
        Dim received As accountUpdateEventArgs = Nothing
        AddHandler DirectCast(account, IBTAccount).Update, Sub(e) received = e
        account.OpenPositionsReport = "<queryresults><Error>no data</Error></queryresults>"

        DirectCast(account, IBTAccount).Reload()
        WaitFor(Function() received IsNot Nothing)

        Assert.IsType(Of ArgumentException)(received.Exception)
        Assert.Equal(4, DirectCast(account, IBTAccount).OpenPositions().Count)
    End Sub
End Class
