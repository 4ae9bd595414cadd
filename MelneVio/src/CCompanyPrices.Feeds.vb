' Resolves and caches per-key price settings and feed lists for a company price object, and builds
' per-account clones of it. Cached state sits in _accountCache (settings entries and feed lists by
' key), guarded by accountCacheLock, and in _configOverride (feed infos and quote keys), guarded
' by optionCacheLock. GetFeedsByKey holds the first lock while SettingsFeeds takes the second, so
' code that needs both should take them in that order. ParseFeedIds2 expands large feed IDs
' through configuration strings, and GetFeedsByKey narrows a feed list to the feeds that ready,
' enabled dealers prefer.
Imports IxroLor
Imports BridgeTraderInterfaces

Partial Public Class CCompanyPrices
    Implements ICompanyPrices
    Implements IDisposable

    ''' <summary>
    ''' Returns the settings entry for a date or text key. The entry is rebuilt when it is missing
    ''' or when model 0's last start of day differs from its stamp. For text keys only, it is also
    ''' rebuilt when the calendar day worked out from x and the symbol's two currencies has changed.
    ''' Any exception, including the missing calendar when there is no remote, returns Nothing
    ''' instead of throwing.
    ''' </summary>
    Default Friend ReadOnly Property Model0Cache(ByVal ID As COptionQuote.DateOrTextValue, ByVal x As Date) As AccountCacheEntry
        Get
            SyncLock _accountCache.accountCacheLock
                Dim entry As AccountCacheEntry = Nothing
                Try
                    _accountCache.accountOptionKeys.TryGetValue(ID, entry)
                    If entry IsNot Nothing Then
                        ' The old entry is stamped even if the checks below go on to replace it.
                        entry.LastUpdatedUtc = DateTime.UtcNow
                    End If

                    Dim settingsStamp As DateTime = CType(SettingsModels(0), CCompanySettings).getLastStartOfDay()
                    ' For date keys calendarDay keeps its default value; it is stored but never
                    ' compared, since the day test is made only for text keys.
                    Dim calendarDay As Date
                    If (ID.TextValue IsNot Nothing) Then
                        Dim symbolValue As ISymbol = Symbol
                        calendarDay = Calendar.CurrentCalendarDay(x, symbolValue.CCY1, symbolValue.CCY2, True)
                    End If

                    If entry Is Nothing OrElse _
                        entry.Model0Date <> settingsStamp OrElse _
                        (ID.TextValue IsNot Nothing AndAlso calendarDay <> entry.CalendarDay) Then

                        Dim settingsCopy As IPricesSettings = Nothing
                        If (ID.TextValue Is Nothing) Then
                            settingsCopy = SettingsModels(0).PricesSettings(ID.DateValue.GetValueOrDefault())
                        Else
                            settingsCopy = SettingsModels(0).PricesSettings(ID.TextValue, calendarDay)
                        End If

                        ' Change notifications bracket the swap, one before and one after the new
                        ' entry is stored.
                        NotifyConfigChanged("")
                        entry = New AccountCacheEntry
                        entry.Settings = CType(settingsCopy, CPricesSettings).GetCachedSettings()
                        entry.Model0Date = settingsStamp
                        entry.CalendarDay = calendarDay
                        ' Overwrites any stale entry, so each key holds at most one entry.
                        _accountCache.accountOptionKeys(ID) = entry
                        NotifyConfigChanged("")

                    End If
                    Return entry
                Catch ex As Exception
                    Return Nothing
                End Try
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Fills the feed list through LoadSettings on first read; the cached list object itself is
    ''' returned, so callers share it.
    ''' </summary>
    Friend ReadOnly Property BestSettingsFeedsList() As List(Of Int32)

        Get
            SyncLock _accountCache.accountCacheLock
                If (_accountCache.feedIds Is Nothing) Then
                    LoadSettings()
                End If

                Return _accountCache.feedIds
            End SyncLock
        End Get

    End Property

    ''' <summary>
    ''' Feed IDs below the multiplier pass through unchanged. A larger ID is looked up by its base
    ''' index, and each number in the resulting configuration string is added to the ID: with
    ''' multiplier M, ID 2M+5 and a stored value of 3 give 2M+8. An empty configuration string drops
    ''' the ID, a Nothing list gives an empty list, and the argument is only read.
    ''' </summary>
    Friend Function ParseFeedIds2(ByRef feedIds As ArrayList) As List(Of Int32)

        Dim account As String
        Dim symbolValue As ISymbol
        Dim resultList As List(Of Int32) = New List(Of Int32)

        Dim i As Int32
        Dim feedId As Int32
        Dim baseIndex As Int32
        Dim configValue As String
        Dim parts As ArrayList
        Dim j As Int32

        If (Not feedIds Is Nothing) Then

            account = Nothing
            symbolValue = Nothing
            ' Account and symbol are resolved once and reused for every lookup in the loop.
            TryResolveAccount(account, symbolValue, True)

            For i = 0 To feedIds.Count - 1

                feedId = CInt(feedIds(i))

                If (feedId >= OptionFeedInfo.BTLP_FEEDID_MULTIPLIER) Then

                    ' "\" is integer division and discards the remainder: 2.5 and 2.6
                    ' times the multiplier both give 2.
                    baseIndex = feedId \ OptionFeedInfo.BTLP_FEEDID_MULTIPLIER

                    configValue = GetConfigurationString(account, symbolValue, "", baseIndex.ToString(), "", #9/9/9999#)

                    If (configValue.Length > 0) Then
                        parts = New ArrayList(ArrayList.Adapter(Split(configValue, "")))
                        For j = 0 To parts.Count - 1
                            resultList.Add(CInt(parts(j)) + feedId)
                        Next
                    End If

                Else
                    resultList.Add(feedId)
                End If

            Next

        End If

        Return resultList

    End Function

    ''' <summary>
    ''' Narrows a feed list to the feeds preferred by active, enabled, ready dealers and caches the
    ''' result per exact list. The list {3, 7} is stored under "3|7", and {7, 3} gets a separate
    ''' entry.
    ''' </summary>
    Friend Function GetFeedsByKey(ByVal feedIds As List(Of Int32)) As List(Of Int32)

        Dim lpTable As Hashtable
        Dim account As String
        Dim symbolValue As ISymbol
        Dim modeValue As String
        Dim dealer As BridgeTraderInterfaces.lpRowStruct
        Dim feedValue As String
        Dim optionFeed As OptionFeedInfo

        Dim retList As List(Of Int32)
        Dim strLpIDKey As String

        SyncLock _accountCache.accountCacheLock

            strLpIDKey = String.Join("|", (From i As Int32 In feedIds Select idText = i.ToString()).ToArray())

            retList = Nothing
            If (_accountCache.symbolFeeds.TryGetValue(strLpIDKey, retList) = False) Then

                lpTable = _accountCache.GetConfigSet(Me).Providers

                If (lpTable Is Nothing) Then
                    ' With no provider table, the caller's own list object is returned and cached.
                    retList = feedIds
                Else
                    account = Nothing
                    symbolValue = Nothing
                    TryResolveAccount(account, symbolValue, True)

                    modeValue = GetConfigurationString(account, symbolValue, "", "", "", #9/9/9999#)

                    For Each myEntry As DictionaryEntry In lpTable

                        dealer = CType(myEntry.Value, BridgeTraderInterfaces.lpRowStruct)

                        ' For dealers passing this check, a per-dealer configuration string
                        ' together with the mode setting can select the whole input list. That
                        ' discards feeds gathered from earlier dealers and ends the scan.
                        If (dealer.txnType = 1 And dealer.lpName = "" And dealer.serviceReady = 1 And dealer.dealerEnabled = 1) Then

                            feedValue = GetConfigurationString(account, symbolValue, "", dealer.lpID.ToString(), "", #9/9/9999#)

                            If (feedValue IsNot Nothing AndAlso feedValue <> "" AndAlso feedValue <> "") And _
                                (modeValue Is Nothing OrElse modeValue = "" OrElse modeValue = "") Then
                                retList = feedIds
                                Exit For
                            End If

                        End If

                        ' A feed matches when the dealer's preferred feed equals its base ID
                        ' (plain feeds) or its BTLP feed ID (derived feeds). A feed preferred by
                        ' several dealers is added once per dealer.
                        If (dealer.txnType = 1 And dealer.active = 1 And dealer.dealerEnabled = 1 And dealer.serviceReady = 1) Then

                            For Each feedID As Int32 In feedIds

                                ' SettingsFeeds takes optionCacheLock while accountCacheLock is
                                ' held here.
                                optionFeed = SettingsFeeds(feedID)

                                If (retList Is Nothing) Then
                                    retList = New List(Of Int32)
                                End If

                                If (optionFeed.BaseID = optionFeed.DisplayID And optionFeed.BaseID = dealer.prefSettingsFeed) Then
                                    retList.Add(feedID)
                                ElseIf (Not (optionFeed.BaseID = optionFeed.DisplayID) And optionFeed.BTLPFeedID = dealer.prefSettingsFeed) Then
                                    retList.Add(feedID)
                                End If

                            Next

                        End If

                    Next

                    ' Falls back to the input list when no list was created, or when nothing
                    ' matched and the mode setting fails its test. Otherwise an empty list is kept
                    ' and cached.
                    If Not ((retList IsNot Nothing AndAlso retList.Count > 0) Or _
                            (modeValue IsNot Nothing AndAlso modeValue = "")) OrElse retList Is Nothing Then
                        retList = feedIds
                    End If

                End If

                ' Fallback results are cached too, so a key's answer stays fixed while its entry
                ' remains in symbolFeeds.
                _accountCache.symbolFeeds(strLpIDKey) = retList

            End If

            Return retList

        End SyncLock

    End Function

    ''' <summary>
    ''' An unknown display ID gets a new OptionFeedInfo that is stored, so this never returns
    ''' Nothing and later calls get the same object.
    ''' </summary>
    Public Function SettingsFeeds(ByVal displayID As Int32) As OptionFeedInfo

        SyncLock _configOverride.optionCacheLock

            Dim feedInfo As OptionFeedInfo = Nothing
            If (_configOverride.feedInfos.TryGetValue(displayID, feedInfo) = False) Then
                feedInfo = New OptionFeedInfo(displayID)
                _configOverride.feedInfos(displayID) = feedInfo

            End If

            Return feedInfo
        End SyncLock

    End Function

    Private Sub ClearFeedCache()

        SyncLock _configOverride.optionCacheLock

            ' Only quote keys are cleared; feed infos and the per-key feed lists are kept.
            _configOverride.quoteKeys.Clear()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Keeps one instance per account number. The first request builds it with the same remote,
    ''' configuration override, price data and event flag, then adds its settings models in
    ''' ModelNumbers order.
    ''' </summary>
    Public Function CloneForAccount(ByVal AccountNumber As String) As ICompanyPrices Implements ICompanyPrices.CloneForAccount

        Dim retCompanyPrices As ICompanyPrices = Nothing
        SyncLock CType(_accountPrices, ICollection).SyncRoot
            If (_accountPrices.TryGetValue(AccountNumber, retCompanyPrices) = False) Then
                retCompanyPrices = New CCompanyPrices(_remote, AccountNumber, _configOverride, CType(_prices, CPrices).PriceData, _eventsSubscribed)
                Dim lngModels() As Int32 = _settingsCollection.ModelNumbers
                Dim modelUbound As Int32 = lngModels.GetUpperBound(0)
                Dim i As Int32
                For i = 0 To modelUbound
                    ' Model 0 gets a new settings object bound to the clone and built from this
                    ' instance's model 0 data. Other models are added as the same objects this
                    ' instance holds.
                    If (lngModels(i) = 0) Then
                        retCompanyPrices.SettingsModels.Add(New CCompanySettings(retCompanyPrices, CType(_settingsCollection(0), CCompanySettings).SettingsData))
                    Else
                        retCompanyPrices.SettingsModels.Add(_settingsCollection(lngModels(i)))
                    End If
                Next
                ' Refresh runs after all models are added and before the clone is stored in the
                ' cache.
                CType(retCompanyPrices.SettingsModels, CCompanySettingsCollection).Refresh()
                _accountPrices(AccountNumber) = retCompanyPrices
            End If

        End SyncLock

        Return retCompanyPrices

    End Function

    Private ReadOnly Property Calendar() As IFXCalendar Implements ICompanyPrices.Calendar
        Get

            ' Without a remote there is no calendar, so Model0Cache returns Nothing for text keys.
            If (_remote Is Nothing) Then Return Nothing

            Return _remote.Calendar

        End Get
    End Property

End Class
