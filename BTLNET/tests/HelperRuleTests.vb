Public Class HelperRuleTests

    <Theory>
    <InlineData("0", BridgeTraderOrderType.Market, BridgeTraderTimeInForce.market)>
    <InlineData("1", BridgeTraderOrderType.Stop, BridgeTraderTimeInForce.gtc)>
    <InlineData("6", BridgeTraderOrderType.Stop, BridgeTraderTimeInForce.gtw)>
    <InlineData("4", BridgeTraderOrderType.Limit, BridgeTraderTimeInForce.eod)>
    <InlineData("8", BridgeTraderOrderType.exercise, BridgeTraderTimeInForce.gtc)>
    <InlineData("9", BridgeTraderOrderType.exercise, BridgeTraderTimeInForce.market)>
    Public Sub PositionType_MapsToOrderTypeAndTimeInForce_AndBack(ByVal tradeType As String, ByVal orderType As BridgeTraderOrderType, ByVal timeInForce As BridgeTraderTimeInForce)
        Dim row As New CBTPosition With {.trade_type = tradeType}

        Assert.Equal(orderType, row.OrderType)
        Assert.Equal(timeInForce, row.TimeInForce)
        Assert.Equal(CInt(tradeType) + 1, CInt(modBridgeTraderHelper.gpt(orderType, timeInForce)))
    End Sub

    <Fact>
    Public Sub PositionType_RejectsTimeInForceAndOrderTypeItHasNoCodeFor()
        Assert.ThrowsAny(Of Exception)(Function() modBridgeTraderHelper.gpt(BridgeTraderOrderType.Market, BridgeTraderTimeInForce.gtc))
        Assert.Equal(vbObjectError + 10009, Err.Number)
        Assert.ThrowsAny(Of Exception)(Function() modBridgeTraderHelper.gpt(BridgeTraderOrderType.Cancelled, BridgeTraderTimeInForce.Day))
        Assert.Equal(vbObjectError + 10010, Err.Number)
    End Sub

    <Fact>
    Public Sub ReportRowText_IsParsed()
        Dim row As New CBTPosition With {
            .orderDateStr = "7/3/2024 2:30:00 PM", .expireDateStr = "yesterday", .grpLimitOrderNumber = "2.5",
            .lmtRequestedPrice = "1,105.5", .reqPriceStr = "", .buyInd = " b ", .txn_type = "1", .putInd = "c", .processedind = "4", .isDemoInt = 1}

        Assert.Equal(#7/3/2024 2:30:00 PM#, row.OrderDate)
        Assert.Equal(#1/1/1900#, row.ExpirationDate)
        Assert.Equal(2L, row.GroupLimitOrderNumber)
        Assert.Equal(1105.5, row.LimitRequestedPrice)
        Assert.Null(row.RequestedPrice)
        Assert.Equal(1.0, row.Multiplier)
        Assert.True(row.isBuy AndAlso row.isOption AndAlso row.isCall AndAlso row.isCancelled AndAlso row.isDemo)
        Assert.False(row.isFilled OrElse row.isSpot OrElse row.isPut)
    End Sub
End Class
