' Per-account pricing settings are exposed as Friend read-only properties, each backed by a
' nullable or reference field on one shared AccountCache. Every getter takes the cache's lock,
' calls LoadSettings or LoadSpreadIncrements when its field is still unset, and then returns the
' field, falling back to a default where it is a nullable value. RefreshPrices resets the account
' cache and also clears the prices cache, while NotifyChanged only invalidates the account cache.
' Both then raise CachesResetEvent so listeners can drop anything derived from the old values.
Imports IxroLor

Partial Public Class CCompanyPrices
    Implements ICompanyPrices, IDisposable

    ''' <summary>
    ''' Holds every cached setting and the lock object that all getters in this file synchronise on,
    ''' so it must exist before any property is read.
    ''' </summary>
    Private _accountCache As AccountCache = New AccountCache()
    Private _cachesReset As CachesResetHandler

    ''' <summary>
    ''' The caches are cleared before the event is raised, so handlers that read settings back see
    ''' empty fields and trigger a reload. DirectCast throws InvalidCastException if _prices is not
    ''' a CPrices.
    ''' </summary>
    Private Sub RefreshPrices()
        _accountCache.Reset()
        DirectCast(_prices, CPrices).ClearCache()
        ' Copying the event's backing delegate into a local keeps a handler removed on another
        ' thread between the check and the call from causing a null invocation.
        Dim handler As CachesResetHandler = CachesResetEvent
        If handler IsNot Nothing Then
            handler.Invoke()
        End If
    End Sub

    Private Sub NotifyChanged()
        ' Unlike RefreshPrices, this leaves the prices cache untouched.
        _accountCache.Invalidate()
        Dim handler As CachesResetHandler = CachesResetEvent
        If handler IsNot Nothing Then
            handler.Invoke()
        End If
    End Sub

#Region "DefaultValidation"

    Friend ReadOnly Property ValidateExpirationWeekday() As Boolean
        Get
            ' Holding the lock across the check, the load and the return makes them one step. A
            ' second thread that finds the field empty waits, then sees the loaded value.
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.validateExpirationWeekday.HasValue Then
                    LoadSettings()
                End If
                ' If loading still leaves the field unset, the result is True.
                Return _accountCache.validateExpirationWeekday.GetValueOrDefault(True)
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property DefaultContractStyle() As IxroLor.OptionContractStyle
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.contractStyle.HasValue Then
                    LoadSettings()
                End If
                ' With no loaded value, this returns the enum's zero value.
                Return _accountCache.contractStyle.GetValueOrDefault()
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property AllowOneOfOfRangeMaxDTE() As Integer
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.allowOneOfOfRangeMaxDTE.HasValue Then
                    LoadSettings()
                End If
                ' Falls back to 0 when no value was loaded.
                Return _accountCache.allowOneOfOfRangeMaxDTE.GetValueOrDefault(0)
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property AggregateModelsType() As AggregateFeedType
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.aggregateFeedType.HasValue Then
                    LoadSettings()
                End If
                ' Falls back to the default (zero) value of AggregateFeedType.
                Return _accountCache.aggregateFeedType.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    ' FeedID -> Weight
    Friend ReadOnly Property AggregateFeedsWeights() As Generic.Dictionary(Of Integer, Double)
        Get
            SyncLock _accountCache.accountCacheLock
                ' The null reference means the field is not loaded. Callers receive the cached
                ' dictionary itself, so changes they make to it persist in the cache.
                If _accountCache.aggregateFeedsWeights Is Nothing Then
                    LoadSettings()
                End If
                Return _accountCache.aggregateFeedsWeights
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property AggregateShowDepth() As Boolean
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.aggregateShowDepth.HasValue Then
                    LoadSettings()
                End If
                ' Falls back to False.
                Return _accountCache.aggregateShowDepth.GetValueOrDefault(False)
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property OptionBidIncrement() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.optionBidIncrement.HasValue Then
                    ' The four spread increments are filled by LoadSpreadIncrements rather than
                    ' LoadSettings, and each falls back to 0.0.
                    LoadSpreadIncrements()
                End If
                Return _accountCache.optionBidIncrement.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property OptionAskIncrement() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.optionAskIncrement.HasValue Then
                    LoadSpreadIncrements()
                End If
                Return _accountCache.optionAskIncrement.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property SpotBidIncrement() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.spotBidIncrement.HasValue Then
                    LoadSpreadIncrements()
                End If
                Return _accountCache.spotBidIncrement.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property SpotAskIncrement() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.spotAskIncrement.HasValue Then
                    LoadSpreadIncrements()
                End If
                Return _accountCache.spotAskIncrement.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property MaxVolatility() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.maxVolatility.HasValue Then
                    LoadSettings()
                End If
                ' Falls back to 0.0, as does MaxVolatilityMultipleOfAtm.
                Return _accountCache.maxVolatility.GetValueOrDefault
            End SyncLock
        End Get
    End Property

    Friend ReadOnly Property MaxVolatilityMultipleOfAtm() As Double
        Get
            SyncLock _accountCache.accountCacheLock
                If Not _accountCache.maxVolatilityMultipleOfAtm.HasValue Then
                    LoadSettings()
                End If
                Return _accountCache.maxVolatilityMultipleOfAtm.GetValueOrDefault
            End SyncLock
        End Get
    End Property
#End Region
#Region "Ext. Interpolation"

    ''' <summary>
    ''' Each item is converted with CStr and kept only if it parses as an Integer. Other items are
    ''' dropped silently, and duplicates are kept. For example, {"3", "x", 7} gives [3, 7]. A
    ''' Nothing list gives an empty list.
    ''' </summary>
    Private Function ParseFeedIds(ByRef feedIds As ArrayList) As List(Of Integer)
        Dim value As Integer
        Dim result As New List(Of Integer)
        If feedIds IsNot Nothing Then
            For Each item As Object In feedIds
                If Integer.TryParse(CStr(item), value) Then
                    result.Add(value)
                End If
            Next
        End If
        Return result
    End Function

    Friend ReadOnly Property AllowFixedInterpolationFeedIDs() As List(Of Integer)
        Get
            SyncLock _accountCache.accountCacheLock
                ' There is no fallback here. If loading leaves the list unset, Nothing is
                ' returned.
                If _accountCache.allowFixedInterpolationFeedIDs Is Nothing Then
                    LoadSettings()
                End If
                Return _accountCache.allowFixedInterpolationFeedIDs
            End SyncLock
        End Get
    End Property

    ' collection of feeds, where fixed (any type) interpolation is not allowed
    Friend ReadOnly Property DenyAnyInterpolationFeedIDs() As Generic.List(Of Integer)
        Get
            SyncLock _accountCache.accountCacheLock
                ' As with the list above, the result can be Nothing, and callers share the cached
                ' list instance.
                If _accountCache.denyAnyInterpolationFeedIDs Is Nothing Then
                    LoadSettings()
                End If
                Return _accountCache.denyAnyInterpolationFeedIDs
            End SyncLock
        End Get
    End Property

#End Region

End Class
