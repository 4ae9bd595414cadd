' Tears down a company price object and keeps a per-account snapshot of liquidity provider
' settings. Dispose releases the child account price objects, the settings collection and the
' prices, resets the account cache and config override, and detaches the calendar and remoting
' event handlers that were attached. CachedConfigSet is built at most once per AccountCache
' through GetConfigSet, under accountCacheLock. It reads per-provider Bid, Ask and amount settings
' plus minimum and maximum values across eligible providers into one string-keyed dictionary.
' Readers fall back to a default whenever a key is absent.
Imports IxroLor
Imports BridgeTraderInterfaces

Partial Public Class CCompanyPrices
    Implements ICompanyPrices, IDisposable

#Region "IDisposable Implementation"
    ''' <summary>
    ''' _cacheLoaded works as a done flag: the first call runs the cleanup and sets it, and later
    ''' calls do nothing. With disposing False, the managed cleanup is skipped but the references
    ''' are still dropped.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._cacheLoaded Then
            If disposing Then
                ' Locking the dictionary's SyncRoot keeps other code that uses the same lock from
                ' changing it while each child is disposed and the dictionary is cleared.
                SyncLock CType(Me._accountPrices, ICollection).SyncRoot
                    If Not Me._accountPrices Is Nothing Then
                        For Each comp As ICompanyPrices In Me._accountPrices.Values
                            ' DirectCast needs every stored child to implement IDisposable, or an
                            ' InvalidCastException stops the loop part way.
                            DirectCast(comp, IDisposable).Dispose()
                        Next

                        Me._accountPrices.Clear()
                    End If
                End SyncLock
                If Not Me._settingsCollection Is Nothing Then
                    DirectCast(Me._settingsCollection, IDisposable).Dispose()
                End If
                If Not Me._prices Is Nothing Then
                    DirectCast(Me._prices, IDisposable).Dispose()
                End If
                ' Both caches are reset here, before their references are set to Nothing below, so
                ' their contents are cleared while the objects are still reachable.
                Me._accountCache.Reset()
                Me._configOverride.Reset()
                ' RemoveHandler with a new delegate for the same object and method detaches the
                ' handler that was added earlier. Each source is null-checked because the remote
                ' link may be partly gone.
                If Me._eventsSubscribed Then
                    If Not Me._remote Is Nothing AndAlso Not Me._remote.Calendar Is Nothing Then
                        RemoveHandler DirectCast(Me._remote.Calendar, CFXCalendar).FXDays.DaysReloaded, New CFXDays.DaysReloadedEventHandler(AddressOf Me.ClearFeedCache)
                    End If
                    If Not Me._remote Is Nothing AndAlso Not Me._remote.BridgeTraderLink Is Nothing AndAlso Not Me._remote.BridgeTraderLink.RemotingClient Is Nothing Then
                        RemoveHandler Me._remote.BridgeTraderLink.RemotingClient.ConfigurationEvent, New ConfigurationEventHandler(AddressOf Me.OnBridgeConfigurationChanged)
                        RemoveHandler Me._remote.BridgeTraderLink.RemotingClient.SpreadsEvent, New SpreadsEventHandler(AddressOf Me.RefreshPrices)
                        RemoveHandler Me._remote.BridgeTraderLink.RemotingClient.LPConfigurationEvent, New LPConfigurationEventHandler(AddressOf Me.NotifyChanged)
                    End If
                End If
            End If
            ' These references are dropped whether or not disposing is True.
            Me._accountCache = Nothing
            Me._configOverride = Nothing
            Me._settingsCollection = Nothing
            Me._prices = Nothing
            Me._remote = Nothing
        End If
        Me._cacheLoaded = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        ' The finalizer need not run, because managed cleanup has already happened.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Holds configuration values read once from the owner, keyed by setting name plus feed or by
    ''' an LPMin or LPMax prefix.
    ''' </summary>
    Friend Class CachedConfigSet
        Private _values As Dictionary(Of String, Double)

        ''' <summary>
        ''' If owner is Nothing or the account cannot be resolved, the dictionary stays empty and
        ''' Providers stays Nothing, so every read returns its default.
        ''' </summary>
        Public Sub New(ByRef owner As CCompanyPrices)
            Me._values = New Dictionary(Of String, Double)()
            Dim account As String = Nothing
            Dim symbol As ISymbol = Nothing
            If Not owner Is Nothing AndAlso owner.TryResolveAccount(account, symbol, False) Then
                ' Cloning the provider table gives a snapshot, so later changes to the client's
                ' table do not touch this set.
                Me.Providers = DirectCast(owner._remote.BridgeTraderLink.RemotingClient.LiquidityProviders().Clone, Hashtable)
                For Each lp As lpRowStruct In Me.Providers.Values
                    Me.StoreProviderValue(owner, account, symbol, "Bid", lp, 0.0)
                    Me.StoreProviderValue(owner, account, symbol, "BidAmount", lp, 9999999999)
                    Me.StoreProviderValue(owner, account, symbol, "Ask", lp, 0.0)
                    Me.StoreProviderValue(owner, account, symbol, "AskAmount", lp, 99999999999)
                Next
                ' The aggregates are computed only over providers that pass the eligibility test
                ' in StoreMinimum and StoreMaximum.
                Me.StoreMinimum(owner, account, symbol, "MidRet", Me.Providers, 0.0)
                Me.StoreMinimum(owner, account, symbol, "Spread", Me.Providers, 0.0)
                Me.StoreMaximum(owner, account, symbol, "SpreadRet", Me.Providers, Double.MaxValue)
                Me.StoreMaximum(owner, account, symbol, "UpSpreadRet", Me.Providers, Double.MaxValue)
            End If
        End Sub

        Private Sub StoreMinimum(ByRef owner As CCompanyPrices, ByVal account As String, ByVal symbol As ISymbol, ByVal settingName As String, ByRef providers As Hashtable, ByVal defaultValue As Double)
            Dim text As String = "LPMin" + settingName
            ' Double.MaxValue is a sentinel for "nothing seen yet". For eligible providers that
            ' return 1.5 and 0.8, "LPMinSpread" stores 0.8. If no provider qualifies, the default
            ' is stored instead. A provider with no setting returns 0.0 and so pulls the minimum
            ' to 0.
            Dim num As Double = Double.MaxValue

            For Each lp As lpRowStruct In providers.Values
                ' VB's And does not short-circuit, so all four fields are read. A provider counts
                ' only if txnType is 1 and the other three flags are non-zero.
                If lp.txnType = 1 And lp.active <> 0 And lp.serviceReady <> 0 And lp.dealerEnabled <> 0 Then
                    Dim value As Double = owner.GetConfigurationDouble(account, symbol, settingName, lp.lpID.ToString, 0.0, New DateTime(3155280480000000000))
                    If value < num Then
                        num = value
                    End If
                End If
            Next

            If num = Double.MaxValue Then
                num = defaultValue
            End If

            Me._values(text) = num
        End Sub

        Private Sub StoreMaximum(ByRef owner As CCompanyPrices, ByVal account As String, ByVal symbol As ISymbol, ByVal settingName As String, ByRef providers As Hashtable, ByVal defaultValue As Double)
            Dim text As String = "LPMax" + settingName
            ' This mirrors StoreMinimum. A provider with no setting returns Double.MaxValue, which
            ' then becomes the maximum. For 2.0 and 3.5, "LPMax" plus the setting name stores 3.5.
            Dim num As Double = Double.MinValue

            For Each lp As lpRowStruct In providers.Values
                If lp.txnType = 1 And lp.active <> 0 And lp.serviceReady <> 0 And lp.dealerEnabled <> 0 Then
                    Dim value As Double = owner.GetConfigurationDouble(account, symbol, settingName, lp.lpID.ToString, Double.MaxValue, New DateTime(3155280480000000000))
                    If value > num Then
                        num = value
                    End If
                End If
            Next

            If num = Double.MinValue Then
                num = defaultValue
            End If

            Me._values(text) = num
        End Sub

        Private Sub StoreProviderValue(ByRef owner As CCompanyPrices, ByVal account As String, ByVal symbol As ISymbol, ByVal settingName As String, ByRef provider As lpRowStruct, ByVal defaultValue As Double)
            ' The setting is looked up by the provider's lpID but stored under its
            ' prefSettingsFeed, so "Bid" with feed 4 becomes "Bid_4". Providers that share a feed
            ' overwrite each other, and the last one in Hashtable enumeration order wins.
            Dim text As String = settingName + "_" + CStr(provider.prefSettingsFeed)
            Dim num As Double = owner.GetConfigurationDouble(account, symbol, settingName, provider.lpID.ToString, defaultValue, New DateTime(3155280480000000000))
            Me._values(text) = num
        End Sub

        Private Function GetFeedValue(ByVal feed As Integer, ByVal settingName As String, ByVal defaultValue As Double) As Double
            ' The key is the setting name directly followed by the feed number; for example, "Bid"
            ' and 4 give "Bid4".
            Dim text As String = settingName + "" + CStr(feed)
            Return Me.GetValue(text, defaultValue)
        End Function

        Private Function GetValue(ByVal key As String, ByVal defaultValue As Double) As Double
            Dim result As Double
            ' TryGetValue returns the default for a missing key instead of throwing
            ' KeyNotFoundException.
            If Not Me._values.TryGetValue(key, result) Then
                result = defaultValue
            End If
            Return result
        End Function

        Friend ReadOnly Providers As Hashtable

        ''' <summary>
        ''' As the default property, Bid can be read as configSet(feed).
        ''' </summary>
        Default Friend ReadOnly Property Bid(ByVal feed As Integer) As Double
            Get
                Return Me.GetFeedValue(feed, "Bid", 0.0)
            End Get
        End Property

        Friend ReadOnly Property BidAmount(ByVal feed As Integer) As Double
            Get
                Return Me.GetFeedValue(feed, "", 9999999999)
            End Get
        End Property

        Friend ReadOnly Property AskAmount(ByVal feed As Integer) As Double
            Get
                Return Me.GetFeedValue(feed, "", 99999999999)
            End Get
        End Property

        Friend ReadOnly Property Ask(ByVal feed As Integer) As Double
            Get
                Return Me.GetFeedValue(feed, "", 0.0)
            End Get
        End Property

        ''' <summary>
        ''' The key is the setting name unchanged, and 0.0 is returned when it is absent.
        ''' </summary>
        Friend Function LPMin(ByVal settingName As String) As Double
            Dim key As String = ("" + settingName)
            Return Me.GetValue(key, 0.0)
        End Function

        Friend Function LPMax(ByVal settingName As String) As Double
            ' Double.MaxValue is returned when the key is absent, matching the fallback value that
            ' StoreMaximum reads.
            Dim key As String = ("" + settingName)
            Return Me.GetValue(key, Double.MaxValue)
        End Function
    End Class

    Partial Private Class AccountCache
        ''' <summary>
        ''' GetConfigSet and Reset share this lock, so building the config set and resetting the
        ''' cache never overlap.
        ''' </summary>
        Public accountCacheLock As Object = New Object()

        ''' <summary>
        ''' These nullable fields stay Nothing until a value is assigned.
        ''' </summary>
        Public optionsEnabled As Boolean? = Nothing
        Public contractStyle As OptionContractStyle? = Nothing
        Public feedIds As List(Of Integer) = Nothing
        Public lpIds As List(Of Integer) = Nothing
        Public minSpread As Double? = Nothing
        Public maxSpread As Double? = Nothing
        Public bidMarkup As Double? = Nothing
        Public askMarkup As Double? = Nothing
        Public minAmount As Double? = Nothing
        Public maxAmount As Double? = Nothing
        Public accountOptionKeys As Dictionary(Of COptionQuote.DateOrTextValue, CCompanyPrices.AccountCacheEntry) = New Dictionary(Of COptionQuote.DateOrTextValue, CCompanyPrices.AccountCacheEntry)
        Public excludedIds As List(Of Integer)
        Public symbolFeeds As Dictionary(Of String, List(Of Integer)) = New Dictionary(Of String, List(Of Integer))
        Public feedId As Integer? = Nothing
        Public aggregateFeedType As AggregateFeedType? = Nothing
        Public useAggregate As Boolean? = Nothing
        Public feedMarkups As Dictionary(Of Integer, Double)
        ''' <summary>
        ''' Records the UTC time at which this cache instance was created.
        ''' </summary>
        Public resetDate As DateTime = DateTime.UtcNow

        Private configSet As CCompanyPrices.CachedConfigSet = Nothing

        ''' <summary>
        ''' The config set is created lazily under the lock, so concurrent callers share one
        ''' instance. Its constructor runs inside the lock, so every configuration read happens
        ''' while the lock is held.
        ''' </summary>
        Public Function GetConfigSet(ByRef owner As CCompanyPrices) As CachedConfigSet
            Dim lockObject As Object = Me.accountCacheLock
            SyncLock lockObject
                If Me.configSet Is Nothing Then
                    Me.configSet = New CCompanyPrices.CachedConfigSet(owner)
                End If
                GetConfigSet = Me.configSet
            End SyncLock
        End Function

        Public Sub Reset()
            ' Both clear calls run under accountCacheLock, so a concurrent GetConfigSet cannot run
            ' in the middle of a reset.
            SyncLock Me.accountCacheLock
                Me.ClearOptionKeys()
                Me.ClearSettings()
            End SyncLock
        End Sub
    End Class

End Class
