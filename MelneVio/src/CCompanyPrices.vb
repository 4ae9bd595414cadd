' Keeps per-account pricing state in an AccountCache and fills it from configuration and remote
' spread data. LoadSettings and LoadSpreadIncrements first resolve a company name and symbol
' through TryResolveAccount, then write the cache, falling back to fixed defaults when resolution
' fails or a read throws. The constructor wires up the remote link, a CPrices instance and the
' settings collection, and can subscribe to remote events. A configuration event resets the
' account cache and the CPrices cache and then raises CachesReset.
Imports IxroLor
Imports ElsymLogger
Imports BridgeTraderInterfaces
Partial Public Class CCompanyPrices
    Implements ICompanyPrices
    Implements IDisposable

    Private _prices As IPrices
    Private _remote As IMelneVioRemote2
    Private _exportOptions As ExportOptionValues
    Private _xmlFormat As FxBXMLFormat
    Private _settingsCollection As ICompanySettingsCollection
    Private _guid As Guid
    Private _accountNumber As String = Nothing

    Private _accountPrices As Dictionary(Of String, ICompanyPrices) = New Dictionary(Of String, ICompanyPrices)

    Private _configOverride As ConfigOverride
    ''' <summary>
    ''' Reads the _accountCache field on every access, so loads, resets and CachedConfigs all act on
    ''' whatever instance that field holds at the time.
    ''' </summary>
    Private ReadOnly Property mCache As AccountCache
        Get
            Return _accountCache
        End Get
    End Property
    Friend CachedTime As Date? = Nothing
    Private _eventsSubscribed As Boolean
    Public LastUsed As Date = Date.UtcNow
    Public UseSharedOptionPriceCache As Boolean = False
    Private _cacheLoaded As Boolean = False

    Private Sub LoadSpreadIncrements()
        Dim mySpreads As ISpreads
        Dim CompName As String = Nothing
        Dim Sym As ISymbol = Nothing

        ' If the account cannot be resolved, all four increments are set to zero rather than left
        ' at earlier values.
        If TryResolveAccount(CompName, Sym, False) Then
            Dim SN As String = Sym.SymbolLongName
            ' Each increment is looked up by company name plus the symbol's long name from the
            ' remoting client's spreads.
            mySpreads = _remote.BridgeTraderLink.RemotingClient.Spreads()
            mCache.OptionBidIncrement = mySpreads.OptionBidIncrement(CompName, SN)
            mCache.OptionAskIncrement = mySpreads.OptionAskIncrement(CompName, SN)
            mCache.SpotBidIncrement = mySpreads.SpotBidIncrement(CompName, SN)
            mCache.SpotAskIncrement = mySpreads.SpotAskIncrement(CompName, SN)
        Else
            mCache.OptionBidIncrement = 0
            mCache.OptionAskIncrement = 0
            mCache.SpotBidIncrement = 0
            mCache.SpotAskIncrement = 0
        End If
    End Sub

    Friend ReadOnly Property CachedConfigs As CachedConfigSet
        Get
            ' The config set is requested from the cache on every read, passing this instance.
            Return mCache.GetConfigSet(Me)
        End Get
    End Property
    Private Sub LoadSettings()
        Dim CompName As String = Nothing
        Dim Sym As ISymbol = Nothing
        If TryResolveAccount(CompName, Sym, False) Then
            ' Stays 1 when the read throws, so caching by day is enabled unless configuration
            ' explicitly returns 0.
            Dim CacheDaysPerWeek As Integer = 1
            Try
                CacheDaysPerWeek = GetConfigurationInt3(CompName, Sym, SymbolSection, CacheDaysKey, 1)
            Catch ex As Exception
            End Try
            mCache.CacheDaysEnabled = CacheDaysPerWeek <> 0
            Try
                mCache.ContractStyle = CType(GetConfigurationInt3(CompName, Sym, OptionSection, ContractStyleKey, 0), IxroLor.OptionContractStyle)
            Catch ex As Exception
                mCache.ContractStyle = IxroLor.OptionContractStyle.European
            End Try
            Try
                mCache.OptionOffset = GetConfigurationInt3(CompName, Sym, OptionSection, OptionOffsetKey, 0)
            Catch ex As Exception
                mCache.OptionOffset = 0
            End Try
            Try
                mCache.aggregateFeedType = CType(GetConfigurationInt3(CompName, Sym, OptionSection, FeedTypeKey, 0), AggregateFeedType)
            Catch ex As Exception
                mCache.aggregateFeedType = 0
            End Try
            Try
                mCache.DayPercentages = New Dictionary(Of Integer, Double)
                ' Each entry is "day,percent". For example "3,0.5" gives DayPercentages(3)=0.5,
                ' "4" or "4,abc" gives 1, and "x,0.5" is skipped. A later entry for the same day
                ' overwrites an earlier one.
                Dim dt As ArrayList = GetConfigurationArrayList3(CompName, Sym, DaysSection, DayPercentKey, "")
                If dt IsNot Nothing Then
                    For Each itm As String In dt
                        Dim ary() As String = Split(expression:=itm, delimiter:=",")
                        Dim day As Integer, dayPCT As Double
                        If Integer.TryParse(ary(0), day) Then
                            If ary.Length > 1 Then
                                If Not Double.TryParse(ary(1), dayPCT) Then dayPCT = 1
                            Else
                                dayPCT = 1
                            End If
                            mCache.DayPercentages.Item(key:=day) = dayPCT
                        End If
                    Next
                End If
            Catch ex As Exception
                ' Any exception discards the partly filled dictionary, so a bad list yields no
                ' percentages at all.
                mCache.DayPercentages = New Dictionary(Of Integer, Double) 'set to empty dict
            End Try
            Try
                ' Only the value 1 enables limits; any other value or a failed read leaves them
                ' disabled.
                If GetConfigurationInt3(CompName, Sym, LimitSection, LimitEnabledKey, 0) = 1 Then
                    mCache.LimitEnabled = True
                Else
                    mCache.LimitEnabled = False
                End If
            Catch ex As Exception
                mCache.LimitEnabled = False
            End Try
            Try
                ' If parsing throws, FeedIds keeps its previous value; the next line only
                ' guarantees it is not Nothing.
                mCache.FeedIds = ParseFeedIds(GetConfigurationArrayList3(CompName, Sym, SymbolSection, FeedIdsKey, ""))
            Catch ex As Exception
            End Try
            If mCache.FeedIds Is Nothing Then mCache.FeedIds = New List(Of Integer)
            Try
                mCache.OptionFeedIds = ParseFeedIds(GetConfigurationArrayList3(CompName, Sym, OptionSection, OptionFeedIdsKey, ""))
            Catch ex As Exception
            End Try
            If mCache.OptionFeedIds Is Nothing Then mCache.OptionFeedIds = New List(Of Integer)
            Dim sze As ArrayList = Nothing
            Try
                sze = GetConfigurationArrayList3(CompName, Sym, SymbolSection, SizesKey, "")
            Catch ex As Exception
            End Try
            ' sze is still Nothing when the read threw, and it is passed on as Nothing.
            mCache.Sizes = ParseFeedIds2(sze)
            ' Double.MaxValue is the default when no limit is configured. Unlike the reads above,
            ' these two calls are not in a Try block, so an exception from them leaves
            ' LoadSettings.
            mCache.MaxLimit = GetConfigurationDouble(CompName, Sym, LimitSection, MaxLimitKey, Double.MaxValue, #9/9/9999#)
            mCache.MaxOptionLimit = GetConfigurationDouble(CompName, Sym, OptionSection, MaxOptionLimitKey, Double.MaxValue, #9/9/9999#)
        Else
            ' When the account is unresolved, only these two values are set; every other cache
            ' field keeps its current value.
            mCache.ContractStyle = IxroLor.OptionContractStyle.European
            mCache.CacheDaysEnabled = True
        End If
        ' Runs in both branches, so CompName and Sym may still be Nothing here.
        LoadOptionLimits(CompName, Sym)
    End Sub
    ''' <summary>
    ''' Order matters: the account cache and the price cache are cleared before CachesReset is
    ''' raised, so handlers that reload see empty caches.
    ''' </summary>
    Private Sub OnBridgeConfigurationChanged()
        mCache.Reset()
        DirectCast(_prices, CPrices).ClearCache()
        RaiseEvent CachesReset()
    End Sub

    Friend Event CachesReset As CachesResetHandler

    ''' <summary>
    ''' A Nothing override is replaced with an empty ConfigOverride, and export options default to
    ''' All. Handlers are attached only when subscribeEvents is True, and _eventsSubscribed records
    ''' that choice.
    ''' </summary>
    Private Sub New(ByRef remote As IMelneVioRemote2, accountNumber As String, _
                    ByRef [overrides] As ConfigOverride, priceExport As OptionQuoteCache.PriceSnapshot, subscribeEvents As Boolean)
        _accountNumber = accountNumber
        ' CPrices receives this instance before _remote and the later fields are assigned.
        _prices = New CPrices(Me, priceExport)
        _remote = remote
        _settingsCollection = New CCompanySettingsCollection(Me)
        _exportOptions = ExportOptionValues.All
        _configOverride = [overrides]
        If _configOverride Is Nothing Then _configOverride = New ConfigOverride
        _eventsSubscribed = subscribeEvents
        If subscribeEvents Then
            If _remote IsNot Nothing Then
                If _remote.Calendar IsNot Nothing Then
                    ' Assumes the calendar is a CFXCalendar; a reload of FX days clears the feed
                    ' cache.
                    AddHandler DirectCast(_remote.Calendar, CFXCalendar).FXDays.DaysReloaded, AddressOf ClearFeedCache
                End If
                If _remote IsNot Nothing AndAlso _remote.BridgeTraderLink IsNot Nothing AndAlso _remote.BridgeTraderLink.RemotingClient IsNot Nothing Then
                    AddHandler _remote.BridgeTraderLink.RemotingClient.ConfigurationEvent, AddressOf OnBridgeConfigurationChanged
                    AddHandler _remote.BridgeTraderLink.RemotingClient.SpreadsEvent, AddressOf RefreshPrices
                    AddHandler _remote.BridgeTraderLink.RemotingClient.LPConfigurationEvent, AddressOf NotifyChanged
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The body is empty, so the changed argument has no effect.
    ''' </summary>
    Friend Sub NotifyConfigChanged(changed As String)
    End Sub
End Class
