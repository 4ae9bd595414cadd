Imports IxroLor
Imports BridgeTraderInterfaces

Namespace Base
''' <summary>
''' The logged-in program as the screens see it, over the broker link (IBridgeTrader) and the price
''' service client it configures. While running, the prices of the company's symbols (and of those
''' added by AddSymbolToRaise) are read every PriceIntervalMs and handed to the open price forms.
''' </summary>
Public Class PTApplication

    Public Const PriceIntervalMs As Integer = 1000

    Public bridgeTrader As IBridgeTrader
    ''' <summary>The back office's report categories and reports.</summary>
    Public reportsInfo As PTReports
    ''' <summary>True from the start of the main window until logoff; price work stops without it.</summary>
    Public running As Boolean
    ''' <summary>Option prices are shown as volatilities.</summary>
    Public PriceInVol As Boolean

    ''' <summary>A server page said the session is no longer valid.</summary>
    Public Event OnInvalidSession()

    Private mCompanySymbols As List(Of PTListItem(Of String))
    Private ReadOnly mSymbolsToRaise As New List(Of String)
    Private ReadOnly mPriceForms As New List(Of Forms.PTFormPrices)
    Private ReadOnly mPricesPoller As PTPricesPoller

    ''' <summary>Takes over a logged-in broker link and connects its price service.</summary>
    Public Sub New(ByVal bt As IBridgeTrader)
        bridgeTrader = bt
        reportsInfo = New PTReports(bt)
        PTUser.currentUser = New PTUser(bt.UserID, bt.PersonType)
        ApplicationModel.FxbRemoteCurrent = DirectCast(bt.ConfigureFxBRemote(), MelneVio.CPricesRemote)
        If ApplicationModel.FxbRemoteCurrent IsNot Nothing Then
            ApplicationModel.SymbolsCompany = ApplicationModel.FxbRemoteCurrent.GetAllSymbols()
            For i As Integer = 1 To ApplicationModel.SymbolsCompany.Count()
                mSymbolsToRaise.Add(ApplicationModel.SymbolsCompany(i).Symbol)
            Next
        End If
        mPricesPoller = New PTPricesPoller(Me)
    End Sub

#Region "The server"

    Public ReadOnly Property ApplicationURL() As String
        Get
            Return bridgeTrader.SiteURL
        End Get
    End Property

    Public ReadOnly Property SessionID() As String
        Get
            Return bridgeTrader.SessionID
        End Get
    End Property

    Public ReadOnly Property siteName() As String
        Get
            Return bridgeTrader.SiteName
        End Get
    End Property

    Public ReadOnly Property CompanyID() As Integer
        Get
            Return bridgeTrader.CompanyID
        End Get
    End Property

    Public ReadOnly Property CanViewPremiumCharts() As Boolean
        Get
            Return bridgeTrader.CanViewPremiumCharts
        End Get
    End Property

    ''' <summary>The first pricing server's host.</summary>
    Public ReadOnly Property PricesHost1() As String
        Get
            Return bridgeTrader.PricingServers()(0)
        End Get
    End Property

    ''' <summary>The second pricing server's host; "" when the login names only one.</summary>
    Public ReadOnly Property PricesHost2() As String
        Get
            Dim hosts() As String = bridgeTrader.PricingServers()
            Return If(hosts.Length > 1, hosts(1), "")
        End Get
    End Property

    ''' <summary>The most lots one order may have.</summary>
    Public ReadOnly Property QuantityLimit() As Integer
        Get
            Return bridgeTrader.MaxOrderQuantity
        End Get
    End Property

    Public Function GetServerTime() As Date
        Return bridgeTrader.ServerDateTime()
    End Function

    Public Function GetTabURL(ByVal tab_id As Integer) As String
        Return bridgeTrader.TabURL(tab_id)
    End Function

    Public Sub RaiseOnInvalidSession()
        RaiseEvent OnInvalidSession()
    End Sub

    ''' <summary>Stops the price work, then closes the broker link, which first logs off the server.</summary>
    Public Sub LogOff()
        running = False
        mPricesPoller.Stop()
        bridgeTrader.Dispose()
    End Sub

#End Region

#Region "Symbols and prices"

    ''' <summary>The company's symbols: value the code (EURUSD), display the long name (EUR/USD).</summary>
    Public ReadOnly Property companySymbols() As List(Of PTListItem(Of String))
        Get
            If mCompanySymbols Is Nothing Then
                Dim list As New List(Of PTListItem(Of String))
                If ApplicationModel.SymbolsCompany IsNot Nothing Then
                    For i As Integer = 1 To ApplicationModel.SymbolsCompany.Count()
                        Dim symbol As ISymbol = ApplicationModel.SymbolsCompany(i)
                        list.Add(New PTListItem(Of String)(symbol.Symbol, symbol.SymbolLongName))
                    Next
                End If
                mCompanySymbols = list
            End If
            Return mCompanySymbols
        End Get
    End Property

    ''' <summary>The user's company prices of the symbol (code or long name) as the price service has them now.</summary>
    Public Function GetCurrentPrice(ByVal symbol As String) As ICompanyPrices
        Return bridgeTrader.AccountCompanyPrices(bridgeTrader.UserID, ApplicationModel.SymbolShortName(symbol))
    End Function

    ''' <summary>The settings of the tenor in force at the date, from the prices' settings model.</summary>
    Public Function GetPricesSettings(ByVal companyPrices As ICompanyPrices, ByVal tenor As String, ByVal requestedDate As Date) As IPricesSettings
        Return companyPrices.Settings.PricesSettings(tenor, requestedDate)
    End Function

    ''' <summary>The contract size of the symbol in the user's settings.</summary>
    Public Function ContractSize(ByVal symbol As String, ByVal person As String) As Long
        Return GetContractSize(If(person, bridgeTrader.UserID), symbol)
    End Function

    ''' <summary>The contract size of the product in the person's (account's) settings.</summary>
    Public Function GetContractSize(ByVal person As String, ByVal product As String) As Long
        Dim prices As ICompanyPrices = bridgeTrader.AccountCompanyPrices(person, ApplicationModel.SymbolShortName(product))
        Return CLng(prices.Settings.GetSAMData(SAMDataValues.ContractSize))
    End Function

    ''' <summary>The symbol's id ("" for a product the company does not trade); symbols Nothing: the company's.</summary>
    Public Function GetSymbolId(ByVal symbols As ISymbolCollection, ByVal product As String) As String
        Dim symbol As ISymbol = Nothing
        Dim list As ISymbolCollection = If(symbols, ApplicationModel.SymbolsCompany)
        If list IsNot Nothing AndAlso Not String.IsNullOrEmpty(product) Then symbol = list(product)
        Return If(symbol Is Nothing, "", CStr(symbol.ID))
    End Function

    ''' <summary>Has the prices of the symbol (code) read and handed to the open price forms too.</summary>
    Public Sub AddSymbolToRaise(ByVal shortName As String)
        SyncLock mSymbolsToRaise
            If Not mSymbolsToRaise.Contains(shortName) Then mSymbolsToRaise.Add(shortName)
        End SyncLock
    End Sub

    ''' <summary>Starts handing prices to the open price forms (see PTFormPrices).</summary>
    Public Sub StartPrices()
        mPricesPoller.Start(PriceIntervalMs)
    End Sub

    Friend Sub AddPriceForm(ByVal form As Forms.PTFormPrices)
        SyncLock mPriceForms
            mPriceForms.Add(form)
        End SyncLock
    End Sub

    Friend Sub RemovePriceForm(ByVal form As Forms.PTFormPrices)
        SyncLock mPriceForms
            mPriceForms.Remove(form)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Reads the prices of each symbol to raise and hands them to the open price forms; nothing is
    ''' read while no price form is open. A symbol whose prices can't be read is logged and skipped.
    ''' </summary>
    Friend Sub RaisePrices()
        Dim forms() As Forms.PTFormPrices
        SyncLock mPriceForms
            forms = mPriceForms.ToArray()
        End SyncLock
        If Not running OrElse forms.Length = 0 Then Exit Sub
        Dim symbols() As String
        SyncLock mSymbolsToRaise
            symbols = mSymbolsToRaise.ToArray()
        End SyncLock
        Dim posted As New List(Of IAsyncResult)
        For Each symbol As String In symbols
            Dim prices As ICompanyPrices
            Try
                prices = GetCurrentPrice(symbol)
            Catch ex As Exception
                ApplicationModel.AppMsgBox.DebugMsg(ex, "prices of " & symbol)
                Continue For
            End Try
            For Each form As Forms.PTFormPrices In forms
                Dim shown As IAsyncResult = form.OnFormUpdatePrice(prices)
                If shown IsNot Nothing Then posted.Add(shown)
            Next
        Next
        ' The next read waits until the windows have shown these prices (at most the link's timeout
        ' each), so a busy window thread is never handed more than one round.
        For Each shown As IAsyncResult In posted
            shown.AsyncWaitHandle.WaitOne(bridgeTrader.Timeout)
        Next
    End Sub

    ''' <summary>Reads the prices for RaisePrices on a pool thread.</summary>
    Private Class PTPricesPoller
        Inherits PTServerPoller

        Public Sub New(ByVal app As PTApplication)
            MyBase.New(app)
        End Sub

        Protected Overrides Sub DoQueryAndRaiseEvent()
            mApplication.RaisePrices()
        End Sub
    End Class

#End Region

#Region "Lot sizes"

    ''' <summary>The lot sizes the order screens offer besides the default lot size.</summary>
    Public Shared ReadOnly LotSizes As Long() = {1, 2, 5, 10, 20, 50, 100}

    ''' <summary>The lots an order starts with (the custom lot size dialog sets it).</summary>
    Public Property DefaultLotSize As Long = 1

    Public Function GetDefaultLotSize() As Long
        Return DefaultLotSize
    End Function

    ''' <summary>
    ''' The lot sizes to pick from, the default among them, each shown as its number; with
    ''' includeCustom, last, the entry (value -1) that opens the custom lot size dialog.
    ''' </summary>
    Public Function GetLotSizeList(ByVal includeCustom As Boolean) As List(Of PTListItem(Of Long))
        Dim list As New List(Of PTListItem(Of Long))
        For Each size As Long In LotSizes.Union({DefaultLotSize}).Where(Function(s) s > 0).OrderBy(Function(s) s)
            list.Add(New PTListItem(Of Long)(size, size.ToString()))
        Next
        If includeCustom Then list.Add(New PTListItem(Of Long)(-1, Main.Main.Strings.GetValue("lbl.lot.size.custom")))
        Return list
    End Function

#End Region

End Class
End Namespace
