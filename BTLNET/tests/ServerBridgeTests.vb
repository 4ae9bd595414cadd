''' <summary>The bridge trader's session, settings, report and person jobs against the stand-in server.</summary>
<Collection("StandIn")>
Public Class ServerBridgeTests

    <Fact>
    Public Sub Login_ByHostName_ReadsAndChecksTheServerVersion()
        Dim bt As IBridgeTrader = StandInServer.NewTrader()
        bt.Login("localhost", "trader", "trader1")
        Assert.Equal("2.4.1", bt.ServerVersion)
        Assert.Equal("http://localhost", bt.SiteURL)
        Assert.Equal("1001", bt.UserID)

        Dim tooOld As IBridgeTrader = StandInServer.NewTrader()
        tooOld.MinimumServerVersion = "2.5.0"
        Assert.ThrowsAny(Of Exception)(Sub() tooOld.Login("localhost", "trader", "trader1"))
        Assert.Equal(vbObjectError + 10005, Err.Number)
        Assert.Equal("", tooOld.SessionID)
    End Sub

    <Fact>
    Public Sub Login_GivesTheSessionSettingsAndPrivilegesOfTheUser()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")

        Assert.Equal("1001", bt.UserID)
        Assert.True(bt.SessionID.Length > 5)
        Assert.Equal("Stand-in Broker", bt.SiteName)
        Assert.Equal("USD", bt.BaseCurrency)
        Assert.Equal(BridgeTraderPersonTypes.Customer, bt.PersonType)
        Assert.Equal("200", bt.OfficeNumber)
        Assert.Equal(25.0, bt.MarginPercentMaintenance)
        Assert.Equal(50, bt.MaxOrderQuantity)
        Assert.Equal({"127.0.0.1", "localhost"}, bt.PricingServers)
        Assert.True(bt.CanTradeOptions AndAlso bt.CanViewPremiumCharts AndAlso bt.DisableOpenSellOptions)
        Assert.False(bt.IsDealer OrElse bt.CanTradeCash OrElse bt.CanTradeForOthers OrElse bt.IsDemo)
        Assert.Equal("http://127.0.0.1/tabs/3", bt.TabURL(3))
        Assert.Equal("FTXLink.InitNewReportSet.aspx?pgtab=7", bt.TabURL(7))

        Dim dealer As IBridgeTrader = StandInServer.Login("dealer", "dealer1")
        Assert.True(dealer.IsDealer AndAlso dealer.CanTradeCash AndAlso dealer.CanTradeForOthers)
        Assert.Equal("http://127.0.0.1/tabs/7", dealer.TabURL(7))
    End Sub

    <Fact>
    Public Sub Locales_AreListed_AndSetLocaleRenamesTheReports()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")
        Assert.Equal({"US en", "GB en", "FR fr"}, bt.SupportedLocales.Select(Function(l) l.Country & " " & l.Language))

        bt.SetLocale("fr", "FR")

        Assert.Equal("fr", bt.CurrentLocale.Language)
        Assert.Equal("Rapports client", bt.ReportCategories("1").Name)
        Assert.Equal("Positions ouvertes", bt.ReportCategories("1").Reports("1").Name)
    End Sub

    <Fact>
    Public Sub Reports_AreListedForTheUser_AndAPageIsRenderedForExactlyWhatWasAsked()
        Dim bt As IBridgeTrader = StandInServer.Login("trader", "trader1")
        Assert.Equal(1, bt.ReportCategories.Count())
        Dim category As IReportCategory = bt.ReportCategories("1")
        Assert.Equal({"Open positions", "Closed positions", "Account balance", "Contract specifications"}, Enumerable.Range(1, category.Reports.Count()).Select(Function(i) category.Reports(i).Name))
        Dim open As IReport = category.Reports("1")
        Assert.Equal("action=report&type=DTD&session=" & bt.SessionID & "&id=1&person=1001&day=2&month=7&year=2024&servlet=positions&tag=open&user=1001&date=20240702",
                     open.GetQueryString(BridgeTraderReportCoverages.TODAY, "", #7/2/2024#))

        Dim openOnTheSecond As String = open.GetReportResults(BridgeTraderReportCoverages.TODAY, "", #7/2/2024#)
        Dim openOnTheFirst As String = open.GetReportResults(BridgeTraderReportCoverages.TODAY, "", #7/1/2024#)
        Dim closedInJuly As String = category.Reports("2").GetReportResults(BridgeTraderReportCoverages.MONTH, "", #7/31/2024#)
        Dim balance As String = category.Reports("3").GetReportResults(BridgeTraderReportCoverages.TODAY, "", Date.Today)

        Assert.Contains("<td>4002</td>", openOnTheSecond)
        Assert.Contains("<td>4003</td>", openOnTheSecond)
        Assert.DoesNotContain("<td>4002</td>", openOnTheFirst)
        Assert.Contains("<td>4004</td>", closedInJuly)
        Assert.Contains("<td>1001</td><td>Ann Baker</td><td>USD</td>", balance)
    End Sub

    <Fact>
    Public Sub GetPerson_ReadsTheRecordOfAPersonTheUserSees()
        Dim bt As IBridgeTrader = StandInServer.Login("office", "office1")

        Dim person As IBridgeTraderPerson = bt.GetPerson("1001")

        Assert.Equal("Ann", person.FirstName)
        Assert.Equal("Baker", person.LastName)
        Assert.Equal("200", person.OfficeNumber)
        Assert.Equal(BridgeTraderPersonTypes.Customer, person.PersonType)
        Assert.Equal(5.0, person.DefaultCommission(BridgeTraderCommissionType.Spot))
    End Sub

    <Fact>
    Public Sub Attach_PushesConfigurationSpreadsProvidersAndTheCustomersTheUserSees()
        Dim office As IBridgeTrader = StandInServer.Login("office", "office1")
        Dim dealer As IBridgeTrader = StandInServer.Login("dealer", "dealer1")
        WaitFor(Function() office.CustomerList("200").Length > 0 AndAlso dealer.CustomerList("").Length > 0 AndAlso dealer.RemotingClient.LiquidityProviders().Count = 2)

        Assert.Equal({"1001", "1002"}, office.CustomerList("200"))
        Assert.Equal({"200"}, dealer.CustomerList(""))
        Assert.Equal("1,2,4,7,8", dealer.RemotingClient.Configuration().GetConfigurationString(1001, "", "PRODUCT_SETTINGS", "ALLOW_POSITION_TYPES", ""))
        Assert.Equal(0.01, dealer.RemotingClient.Spreads().SpotAskIncrement("1001", "USDJPY"))
    End Sub

    <Fact>
    Public Sub RefreshSession_SendsTheRecordedUsageStatistics()
        Dim dealer As IBridgeTrader = StandInServer.Login("dealer", "dealer1")
        dealer.RecordScreenView("OrderTicket", 800, 600)

        dealer.RefreshSession()

        Dim stats As IReport = dealer.ReportCategories("0").Reports("7")
        Assert.Contains("<td>ScreenView</td><td>ProTrader.exe</td><td>OrderTicket</td>", stats.GetReportResults(BridgeTraderReportCoverages.TODAY, "", Date.Today))
    End Sub

    <Fact>
    Public Sub Errors_WrongPassword_ExpiredSession_ServerErrorPage()
        Dim refused = Assert.ThrowsAny(Of Exception)(Sub() StandInServer.Login("trader", "wrong"))
        Assert.Equal("The login was refused.", refused.Message)

        Dim first As IBridgeTrader = StandInServer.Login("trader", "trader1")
        Dim second As IBridgeTrader = StandInServer.NewTrader()
        second.LoginWithSession("localhost", first.SessionID)
        Assert.Equal(first.SessionID, second.SessionID)
        Dim notSeen = Assert.ThrowsAny(Of Exception)(Function() second.GetPerson("1002"))
        Assert.Equal("The server answered with an error page", notSeen.Message)

        first.Logout()
        Dim expired = Assert.ThrowsAny(Of Exception)(Function() second.GetPerson("1001"))
        Assert.Equal("The server answered with an error page", expired.Message)
        Dim again = Assert.ThrowsAny(Of Exception)(Sub() second.RefreshSession())
        Assert.Equal("The login was refused.", again.Message)
    End Sub
End Class
