Imports IxroLor

Public Class BridgeTests

    <Fact>
    Public Sub Login_ReadsSessionSettingsTabsAndReportList()
        Dim connector As New TestConnector With {.LoginAnswer = LoginAnswer("S123456789", UserInfo, PageLayout), .ReportsAnswer = ReportList}
        Dim bt As IBridgeTrader = NewBridgeTrader(connector)

        DirectCast(bt, CBridgeTrader).Li("http://127.0.0.1", "ProTrader.exe", "PT", "", "trader", "p&w", False)

        Assert.Equal("trader/p&w/", connector.LastLogin)
        Assert.Equal("S123456789", bt.SessionID)
        Assert.Equal("1001", bt.UserID)
        Assert.Equal("USD", bt.BaseCurrency)
        Assert.Equal(BridgeTraderPersonTypes.Customer, bt.PersonType)
        Assert.Equal(25.0, bt.MarginPercentMaintenance)
        Assert.Equal({"127.0.0.1"}, bt.PricingServers)
        Assert.Equal("http://127.0.0.1/reports.aspx", bt.TabURL(7))

        Assert.Equal(2, bt.ReportCategories.Count())
        Dim trading As IReportCategory = bt.ReportCategories("10")
        Assert.Equal("Trading", trading.Name)
        Assert.False(trading.Hidden)
        Assert.True(trading.Reports("r2").Hidden)
        Dim report As IReport = trading.Reports("r1")
        Assert.Equal("Open positions", report.Name)
        Assert.Equal("action=report&type=DTD&session=S123456789&id=r1&person=2002&day=3&month=7&year=2024&servlet=positions&user=1001&date=20240703",
                     report.GetQueryString(BridgeTraderReportCoverages.TODAY, "2002", #7/3/2024#))
    End Sub

    <Fact>
    Public Sub PushedConfiguration_IsLookedUpByAccountSymbolAndTime()
        Dim bt As IBridgeTrader = NewBridgeTrader(New TestConnector())
        Dim loaded As Boolean = False
        AddHandler bt.RemotingClient.ConfigurationEvent, Sub() loaded = True
        Dim xml As String = "<configuration>" &
            "<row category=""PRODUCT_SETTINGS"" tag=""ALLOW_POSITION_TYPES"" value=""1,2""/>" &
            "<row account=""1001"" category=""PRODUCT_SETTINGS"" tag=""ALLOW_POSITION_TYPES"" value=""1,2,4""/>" &
            "<row account=""1001"" symbol=""EURUSD"" category=""LIMITS"" tag=""MAX"" value=""5"" time=""2024-01-01T00:00:00Z""/>" &
            "<row account=""1001"" symbol=""EURUSD"" category=""LIMITS"" tag=""MAX"" value=""7.5"" time=""2024-06-01T00:00:00Z""/>" &
            "<row category=""TENORS"" tag=""LIST"" value=""1W""/><row category=""TENORS"" tag=""LIST"" value=""1M""/>" &
            "</configuration>"

        DirectCast(bt.RemotingClient, BTRemotingClient).FireBatchUpdateEvent(New fxbServerEventItem(fxbEventType.configuration, xml))
        WaitFor(Function() loaded)

        Dim config As IConfiguration = bt.RemotingClient.Configuration()
        Assert.Equal("1,2,4", config.GetConfigurationString(1001, "", "PRODUCT_SETTINGS", "ALLOW_POSITION_TYPES", ""))
        Assert.Equal("1,2", config.GetConfigurationString(2002, "", "PRODUCT_SETTINGS", "ALLOW_POSITION_TYPES", ""))
        Assert.Equal(7.5, config.GetConfigurationDouble(1001, "EURUSD", "LIMITS", "MAX", 0))
        Assert.Equal(5, config.GetConfigurationInt(1001, "EURUSD", "LIMITS", "MAX", 0, #3/1/2024#))
        Assert.Equal(-1, config.GetConfigurationInt(1001, "EURUSD", "LIMITS", "MAX", -1, #12/1/2023#))
        Assert.Equal(New Object() {"1W", "1M"}, config.GetConfigurationArrayList(1001, "", "TENORS", "LIST", "").ToArray())
    End Sub

    <Fact>
    Public Sub CustomerList_FromElementRecords_DealersWithoutAnOffice_PersonsOfTheOfficeGiven()
        Dim bt As IBridgeTrader = NewBridgeTrader(New TestConnector())
        Dim record As String = "<AccountInfo>" & vbLf & "  <PersonType>{0}</PersonType>" & vbLf & "  <PersonNumber>{1}</PersonNumber>" & vbLf &
            "  <OfficeNumber>0</OfficeNumber>" & vbLf & "</AccountInfo>" & vbLf

        Assert.True(bt.RemotingClient.LoadAccountInfo("<accounts>" & vbLf & String.Format(record, 2, 200) & String.Format(record, 1, 1001) & "</accounts>"))

        Assert.Equal({"200"}, bt.CustomerList(""))
        Assert.Equal({"1001"}, bt.CustomerList("0"))
    End Sub

    <Fact>
    Public Sub Errors_CoverageNotOffered_PersonUnreadable()
        Dim connector As New TestConnector With {.LoginAnswer = LoginAnswer("S123456789", UserInfo, PageLayout), .ReportsAnswer = ReportList}
        Dim bt As IBridgeTrader = NewBridgeTrader(connector)
        DirectCast(bt, CBridgeTrader).Li("http://127.0.0.1", "ProTrader.exe", "PT", "", "trader", "pw", False)
        Dim report As IReport = bt.ReportCategories("10").Reports("r1")
        Dim notOffered = Assert.ThrowsAny(Of Exception)(Function() report.GetQueryString(BridgeTraderReportCoverages.MONTH, "", #7/3/2024#))
        Assert.Equal("The report does not offer this date coverage", notOffered.Message)

        connector.PersonAnswer = "<person/>"
        Dim unreadable = Assert.ThrowsAny(Of Exception)(Function() bt.GetPerson("2002"))
        Assert.Equal("The person record could not be read", unreadable.Message)
    End Sub
End Class
