Imports System.Xml.Linq

Public Class OrderTests

    Private Shared ReadOnly Ns As XNamespace = "http://schemas.datacontract.org/2004/07/BTLNET"

    Private Shared Function Result(ByVal clientOrderId As String, ByVal transaction As Integer, Optional ByVal success As Integer = 1) As String
        Return "<result><BTRegistryKeys><activity_success>" & success & "</activity_success><transaction_number>" & transaction &
            "</transaction_number><client_order_id>" & clientOrderId & "</client_order_id><settled_price>1.1001</settled_price><processedind>2</processedind></BTRegistryKeys></result>"
    End Function

    <Fact>
    Public Sub OrdersOfEachKind_AreSerialisedAsTheServerGetsThem_AndReadBack()
        Dim spot As IOrderOpen = New COrderOpenSpot()
        spot.Symbol = "EURUSD" : spot.Quantity = 2 : spot.PersonNumber = "1001" : spot.BuyIndicator = BridgeTraderBuyIndicator.Sell
        spot.RequestedPrice = 1.1 : spot.ContingentStop.RequestedPrice = 1.05 : spot.ContingentStop.TimeInForce = BridgeTraderTimeInForce.gtc
        Dim opt As IOrderOpenOption = New COrderOpenOption()
        opt.Symbol = "EURUSD" : opt.Quantity = 1 : opt.OptionType = BridgeTraderOptionType.Put : opt.Strike = 1.08 : opt.ExpireDate = #8/5/2024#
        Dim multi As IOrderOpenOptionMultileg = New COrderOpenOptionMultileg()
        multi.AddLeg() : multi.AddLeg() : multi(1).Strike = 1.12 : multi(1).OptionType = BridgeTraderOptionType.Call
        Dim close As IOrderClose = New COrderClose() : close.OpenTransactionNumber = "555" : close.Quantity = 1
        Dim cancel As IOrderCancel = New COrderCancel() : cancel.OpenTransactionNumber = "556"
        Dim orders As IOrders = New COrdersIndependent()
        For Each o As IOrder In New IOrder() {spot, opt, multi, close, cancel}
            orders.Add(o)
        Next

        Dim xml As String = DirectCast(orders, COrders).Serialize(True)

        Dim items = XDocument.Parse(xml).Root.Element(Ns + "orders").Elements().ToList()
        Assert.Equal(5, items.Count)
        Assert.Equal("Sell", items(0).Element(Ns + "buyind").Value)
        Assert.Equal("1.05", items(0).Element(Ns + "cont_stp").Element(Ns + "requested_price").Value)
        Assert.Null(items(0).Element(Ns + "cont_lim"))
        Assert.Equal("Put", items(1).Element(Ns + "option_type").Value)
        Assert.Equal(2, items(2).Element(Ns + "legs").Elements().Count())
        Assert.Equal("555", items(3).Element(Ns + "open_transaction_number").Value)
        Dim back As IOrders = DirectCast(DirectCast(orders, COrders).Deserialize(xml), IOrders)
        Assert.Equal(orders.ClientOrdersID, back.ClientOrdersID)
        Assert.Equal(1.05, DirectCast(back(0), IOrderOpen).ContingentStop.RequestedPrice)
        Assert.Equal(#8/5/2024#, DirectCast(back(1), IOrderOpenOption).ExpireDate)
        Assert.Equal(BridgeTraderOptionType.Call, DirectCast(back(2), IOrderOpenOptionMultileg)(1).OptionType)
        Assert.Equal("556", DirectCast(back(4), IOrderCancel).OpenTransactionNumber)
    End Sub

    <Fact>
    Public Sub Results_AreMatchedByClientOrderId_ThenToTheFirstOrderWithoutOne()
        Dim first As IOrderOpen = New COrderOpenSpot() : first.ClientOrderID = "A"
        Dim second As IOrderOpen = New COrderOpenSpot() : second.ClientOrderID = "B"
        Dim multi As IOrderOpenOptionMultileg = New COrderOpenOptionMultileg() : multi.AddLeg() : multi.ClientOrderID = "M"
        Dim orders As IOrders = New COrders()
        orders.Add(first) : orders.Add(second) : orders.Add(multi)

        orders.DeserializeResults("<resultset>" & Result("B", 702) & Result("", 701, 58) & Result("M", 703) & Result("Z", 709) & "</resultset>", Nothing, False)

        Assert.Equal("702", second.ExecutionResult.TransactionNumber)
        Assert.True(second.ExecutionResult.Success)
        Assert.Equal(1.1001, second.ExecutionResult.SettledPrice)
        Assert.Equal("701", first.ExecutionResult.TransactionNumber)
        Assert.Equal(58, first.ExecutionResult.SuccessCode)
        Assert.False(first.ExecutionResult.Success)
        Assert.Equal("703", multi(0).ExecutionResult.TransactionNumber)
        Assert.Equal("709", Assert.Single(orders.UnknownResults).TransactionNumber)
    End Sub

    <Theory>
    <InlineData("", "No result data returned.")>
    <InlineData("<resultset>", "Invalid result data.")>
    <InlineData("<resultset/>", "No results found.")>
    Public Sub Results_WithoutData_ReachTheFirstOrderAsAnError(ByVal answer As String, ByVal message As String)
        Dim order As IOrderOpen = New COrderOpenSpot()
        Dim orders As IOrders = New COrders()
        orders.Add(order)

        orders.DeserializeResults(answer, Nothing, False)

        Assert.Equal(message, order.ExecutionResult.ExceptionMessage)
        Assert.False(order.ExecutionResult.Success)
    End Sub
End Class
