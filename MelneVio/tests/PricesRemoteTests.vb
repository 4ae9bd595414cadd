Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>The stand-in server run as a process of its own, its price service on a 127.0.0.1 port.</summary>
Public Class StandInServerProcess
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private _process As Process

    Public Sub New(Optional ByVal port As Integer = 0)
        Me.Port = If(port = 0, FreePort(), port)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>The price server address as the broker link builds it.</summary>
    Public Shared Function PricingServer(ByVal port As Integer) As Uri
        Return New Uri("http://127.0.0.1:" & port & "/" & CPricesRemote.ServerObjectUri)
    End Function

    Public ReadOnly Property Url As Uri
        Get
            Return PricingServer(Port)
        End Get
    End Property

    ''' <summary>Starts the server with the data shipped beside it and waits until it is ready.</summary>
    Public Function Start() As StandInServerProcess
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "StandInServer.exe")
        Dim info As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, """" & exe & """ --prices-port " & Port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        _process = Process.Start(info)
        Dim line As String
        Do
            line = _process.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("The stand-in server ended before it was ready.")
        Loop Until line = "Ready"
        Return Me
    End Function

    Public Sub [Stop]()
        If _process IsNot Nothing AndAlso Not _process.HasExited Then
            _process.Kill()
            _process.WaitForExit()
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>
    ''' A prices client built as the broker link builds it, on a link whose account configuration
    ''' takes feed 0 and vanilla contracts (a call is a call on the first currency).
    ''' </summary>
    Public Shared Function NewClient(ParamArray ByVal servers As Uri()) As CPricesRemote
        Dim link As New TestRemote(SymbolsXml)
        link.Config("Symbol/FeedIds") = "0"
        link.Config("Option/ContractStyle") = CInt(OptionContractStyle.Vanilla).ToString()
        Return New CPricesRemote(New List(Of Uri)(servers), 300000, link.BridgeTraderLink, TestRemote.SharedCalendar)
    End Function
End Class

Public Class RunningStandInServer
    Implements IDisposable
    Public ReadOnly Server As StandInServerProcess = New StandInServerProcess().Start()

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class

''' <summary>The prices client's jobs against the stand-in's price service.</summary>
Public Class PricesRemoteJobTests
    Implements IClassFixture(Of RunningStandInServer), IDisposable

    Private ReadOnly _remote As CPricesRemote

    Public Sub New(ByVal running As RunningStandInServer)
        _remote = StandInServerProcess.NewClient(running.Server.Url)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _remote.Dispose()
    End Sub

    <Fact>
    Public Sub GetAllSymbolsListsTheServersSymbols()
        Dim symbols As ISymbolCollection = _remote.GetAllSymbols()
        Assert.Equal(7, symbols.Count())
        Assert.Equal("USD/JPY", symbols("USDJPY").SymbolLongName)
        Assert.Equal(3, symbols("USD/JPY").DecimalPlaces)
        Assert.Equal("EUR", symbols(1).CCY1)
    End Sub

    <Fact>
    Public Sub AccountCompanyPricesGivesSpotAndSettingsPerTenor()
        Dim now As Date = _remote.ServerTime
        Dim prices As ICompanyPrices = _remote.AccountCompanyPrices("1001", "EURUSD")
        Assert.Equal("1001", prices.AccountNumber)
        Assert.Equal("EUR/USD", prices.Symbol.SymbolLongName)
        ' Spread 0.0002 around a mid within 0.3% of 1.0850.
        Dim bid As Double = prices.Prices.PriceData(PriceValueTypes.Bid)
        Assert.Equal(0.0002, prices.Prices.PriceData(PriceValueTypes.Ask) - bid, 6)
        Assert.InRange(bid, 1.085 * 0.997 - 0.0002, 1.085 * 1.003)

        ' The 1M tenor expires a month on, at the 10:00 New York cut (14:00 or 15:00 UTC).
        Dim oneMonth As IPricesSettings = prices.SettingsModels(0).PricesSettings("1M", now)
        Assert.InRange(oneMonth.ExpirationDate, now.Date.AddMonths(1), now.Date.AddMonths(1).AddDays(5))
        Assert.Contains(oneMonth.ExpirationDate.Hour, {14, 15})
        Assert.Equal(0.075, oneMonth.SettingsData(SettingValueTypes.VolOriginAtm))
        Assert.Equal(4.0, oneMonth.SettingsData(SettingValueTypes.SpreadPerc))
        Assert.Equal(5, DirectCast(prices.SettingsModels(0), IEnumerable).Cast(Of IPricesSettings).Count())
        ' Account 1002 has a model of its own with a wider spread; others share the common one.
        Assert.Equal(8.0, _remote.AccountCompanyPrices("1002", "EUR/USD").SettingsModels(0).PricesSettings("1M", now).SettingsData(SettingValueTypes.SpreadPerc))
    End Sub

    <Fact>
    Public Sub AccountOptionQuotePricesACallAndAPut()
        Dim prices As ICompanyPrices = _remote.AccountCompanyPrices("1001", "EURUSD")
        Dim expiry As Date = prices.SettingsModels(0).PricesSettings("1M", _remote.ServerTime).ExpirationDate
        Dim strike As Double = Math.Round(prices.Prices.PriceData(PriceValueTypes.Mid), 4)
        Dim callQuote As IOptionQuote = _remote.AccountOptionQuote("1001", "EURUSD", mibevanOptionType.Call, strike, expiry.Date, "", Nothing)
        Dim putQuote As IOptionQuote = _remote.AccountOptionQuote("1001", "EURUSD", mibevanOptionType.Put, strike, expiry.Date, "", Nothing)

        Assert.Equal(expiry, callQuote.ExpirationDate)
        Assert.Equal(PriceDataStatus.Valid, callQuote.Status())
        Assert.Equal(PriceDataStatus.Valid, putQuote.Status())
        ' At the money, a month, 7.5% volatility: about 0.4 * 0.075 * sqrt(1/12) * 1.085 = 0.0094.
        Dim callMid As Double = callQuote.PriceData(PriceValueTypes.Mid)
        Dim putMid As Double = putQuote.PriceData(PriceValueTypes.Mid)
        Assert.InRange(callMid, 0.006, 0.013)
        Assert.InRange(putMid, 0.006, 0.013)
        ' Dollar rates above euro rates put the forward above the strike: the call is worth more.
        Assert.True(callMid > putMid)
        Assert.True(callQuote.PriceData(PriceValueTypes.Bid) < callQuote.PriceData(PriceValueTypes.Ask))
        Assert.InRange(callQuote.GreekData(GreekValueTypes.Delta, PriceValueTypes.Mid), 0.4, 0.65)
        Assert.InRange(putQuote.GreekData(GreekValueTypes.Delta, PriceValueTypes.Mid), -0.6, -0.35)
        Assert.True(callQuote.GreekData(GreekValueTypes.Vega, PriceValueTypes.Mid) > 0)
        Assert.True(putQuote.GreekData(GreekValueTypes.Vega, PriceValueTypes.Mid) > 0)
    End Sub

    <Fact>
    Public Sub TheProgramsQuotesLadderAndHistoryQuote()
        Dim now As Date = _remote.ServerTime
        Dim anHourAgo As Date = now.AddHours(-1)
        Dim expiry As Date = _remote.AccountCompanyPrices("1001", "EURUSD").SettingsModels(0).PricesSettings("3M", now).ExpirationDate
        Dim live As IOptionQuote = _remote.GetOptionQuote("EURUSD", expiry.Date, fxbOptionType.Call, 1.085)
        Assert.Equal(PriceDataStatus.Valid, live.Status())
        Assert.Equal(expiry, live.ExpirationDate)

        ' The ladder of the 3M tenor: five strikes 0.005 apart, expiring with the tenor.
        Dim ladder As IOptionQuoteRange = _remote.GetOptionQuoteRange("EURUSD", "3M", fxbOptionType.Put)
        ladder.Size = 5
        ladder.StrikeIncrement = 0.005
        Assert.Equal(5, ladder.Count)
        Assert.Equal(0.005, ladder.StrikePrice(2) - ladder.StrikePrice(1), 6)
        Assert.Equal(expiry, ladder(1).ExpirationDate)

        ' An hour ago: priced then, on the spot of then.
        Dim past As IOptionQuote = _remote.GetHistoryOptionQuote("EURUSD", expiry.Date, fxbOptionType.Call, 1.085, anHourAgo)
        Assert.Equal(_remote.GetExchangeRate("EUR", "USD", anHourAgo).PriceData(PriceValueTypes.Mid), past.UnderlyingValue(PriceValueTypes.Mid), 6)
        Assert.Equal(1 / 24, past.DaysToExpire - live.DaysToExpire, 2)
    End Sub

    <Fact>
    Public Sub SpotPriceMovesOverTime()
        ' Three reads 2 s apart: two of them may round to one price, three hardly ever do.
        Dim bids As New List(Of Double)
        For i As Integer = 1 To 3
            If i > 1 Then Thread.Sleep(2000)
            bids.Add(_remote.AccountCompanyPrices("1001", "EURUSD").Prices.PriceData(PriceValueTypes.Bid))
        Next
        Assert.True(bids.Distinct().Count() > 1)
    End Sub

    <Fact>
    Public Sub WhatTheServerDoesNotKnowIsRefused()
        Assert.Contains("XPTUSD", Assert.ThrowsAny(Of Exception)(Function() _remote.AccountCompanyPrices("1001", "XPTUSD")).Message)
        Assert.Contains("XYZ", Assert.ThrowsAny(Of Exception)(Function() _remote.GetExchangeRate("XYZ", "USD", _remote.ServerTime)).Message)
    End Sub
End Class

''' <summary>The prices client while the price service is down.</summary>
Public Class PricesRemoteDownTests

    <Fact>
    Public Sub ReadsFailUntilTheServiceStartsThenWork()
        Using server As New StandInServerProcess()
            Dim remote As CPricesRemote = StandInServerProcess.NewClient(server.Url)
            Assert.ThrowsAny(Of Exception)(Function() remote.GetAllSymbols())
            Assert.ThrowsAny(Of Exception)(Function() remote.AccountCompanyPrices("1001", "EURUSD"))
            server.Start()
            Assert.Equal(7, remote.GetAllSymbols().Count())
            Assert.Equal("EURUSD", remote.AccountCompanyPrices("1001", "EURUSD").Prices.Symbol)
            remote.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub TheSecondPricingServerServesWhenTheFirstIsDown()
        Using server As StandInServerProcess = New StandInServerProcess().Start()
            Dim remote As CPricesRemote = StandInServerProcess.NewClient(StandInServerProcess.PricingServer(StandInServerProcess.FreePort()), server.Url)
            Assert.Equal(7, remote.GetAllSymbols().Count())
            remote.Dispose()
        End Using
    End Sub

    <Fact>
    Public Sub WhenTheServiceStopsReadsFailAndTheSymbolsAndClockStay()
        Using server As StandInServerProcess = New StandInServerProcess().Start()
            Dim remote As CPricesRemote = StandInServerProcess.NewClient(server.Url)
            Dim symbols As ISymbolCollection = remote.GetAllSymbols()
            server.Stop()
            Assert.ThrowsAny(Of Exception)(Function() remote.AccountCompanyPrices("1001", "EURUSD"))
            Assert.ThrowsAny(Of Exception)(Function() remote.GetExchangeRate("EUR", "USD", Date.UtcNow))
            Assert.Same(symbols, remote.GetAllSymbols())
            Assert.InRange(remote.ServerTime, Date.UtcNow.AddSeconds(-5), Date.UtcNow.AddSeconds(5))
            remote.Dispose()
        End Using
    End Sub
End Class
