' Keeps time-stamped cache entries for option prices, quote keys and account option keys, and
' removes the stale ones. GetCachedOptionPrice finds or creates an option-price entry under the
' shared option cache lock and stamps it as just used. CleanOldCaches works out a UTC cutoff and
' prunes account caches first, recursing through child companies in _accountPrices. It then prunes
' quote keys and option prices under the option cache lock. The removal counts, the entry counts
' and the benchmark text return through the Status string.
Option Explicit On

Imports System.Text

Partial Public Class CCompanyPrices
    Implements Global.IxroLor.ICompanyPrices
    Implements IDisposable

    'each bridged company caches the results of its option prices in a dictionary

    Friend Function GetCachedOptionPrice(Req As Integer, type As Global.IxroLor.fxbOptionType, expiry As DateTime, Strike As Double?, DeltaCP As Double?) As CachedOptionPrice
        ' When sharing is off, each call gets a new entry that is never stored, so nothing is
        ' reused between calls.
        If Not UseSharedOptionPriceCache Then
            Return New CachedOptionPrice
        End If
        SyncLock _configOverride.optionCacheLock
            Dim cached As CachedOptionPrice = Nothing
            Dim key As New OptionPriceKey(Strike, DeltaCP, type, expiry, Req)
            If Not _configOverride.optionPrices.TryGetValue(key, cached) Then
                cached = New CachedOptionPrice
                _configOverride.optionPrices(key) = cached
            End If
            ' The entry is stamped on every lookup, so an entry that is still being requested
            ' stays newer than any cleanup cutoff.
            cached.LastUpdatedUtc = Date.UtcNow
            Return cached
        End SyncLock
    End Function
    Public Function CleanOldCaches(ByVal ageMilliseconds As Double, ByRef Status As String) As Integer
        ' With ageMilliseconds 60000 the cutoff is one minute before now, and entries stamped
        ' strictly earlier are removed.
        Dim cleanDT As Date = Date.UtcNow.AddMilliseconds(-1 * ageMilliseconds)
        Dim cleaned As Integer = 0
        Dim listCount As Integer = 0
        Dim perfstats As New ElsymLogger.Benchmarker
        perfstats.Mark("CleanStart")
        Dim report As StringBuilder = Nothing
        perfstats.Mark("CleanAccounts")
        cleaned = CleanAccountCaches(Me, cleanDT, report, listCount)
        perfstats.Mark("CleanAccountsDone")
        'simpliefied version of the above code. No need to use the CCompany Object
        SyncLock _configOverride.optionCacheLock
            ' Keys are collected first and removed afterwards, because removing from a dictionary
            ' during For Each would break the enumeration.
            Dim CompsToClean As New List(Of CacheKey)
            listCount += _configOverride.quoteKeys.Count
            For Each z In _configOverride.quoteKeys
                perfstats.Mark("CleanQuoteItem")
                ' Quote keys are judged by CreatedUtc rather than last use, so they expire by age
                ' even while in use.
                If z.Value.CreatedUtc < cleanDT Then CompsToClean.Add(z.Key)
                perfstats.Mark("CleanQuoteChecked")
            Next
            cleaned += CompsToClean.Count
            For Each z In CompsToClean
                perfstats.Mark("CleanQuoteRemove")
                _configOverride.quoteKeys.Remove(z)
                perfstats.Mark("CleanQuoteRemoved")
            Next
            ' listCount adds the size taken before removal, in the same way as the account counts.
            listCount += _configOverride.optionPrices.Count
            Dim CompsToClean2Removal As New List(Of OptionPriceKey)
            For Each zz In _configOverride.optionPrices
                perfstats.Mark("CleanOptionItem")
                If zz.Value.LastUpdatedUtc < cleanDT Then
                    CompsToClean2Removal.Add(zz.Key)
                End If
                perfstats.Mark("CleanOptionChecked")
            Next
            cleaned += CompsToClean2Removal.Count
            For Each i In CompsToClean2Removal
                perfstats.Mark("CleanOptionRemoved")
                _configOverride.optionPrices.Remove(i)
                perfstats.Mark("CleanOptionRemoved")
            Next
        End SyncLock

        Dim symbolName As String = If(Me.Symbol?.SymbolLongName, "")
        perfstats.Mark("CleanStatus")
        ' Status is only assigned when something was removed, otherwise the caller's value is left
        ' unchanged.
        If cleaned > 0 Then
            ' report is always non-null here because CleanAccountCaches assigns it at its start.
            Status = "Cleaned " & symbolName & " " & cleaned & " ListCountAfter " & listCount & " cache entries more than " & ageMilliseconds & " milliseconds old. " & perfstats.AllTagStats & " " & report.ToString & "."
        End If
        Return cleaned
    End Function
    Friend ReadOnly Property AccountCacheResetDate As Date
        Get
            ' The reset date is read under the same lock that guards the account cache.
            SyncLock _accountCache.accountCacheLock
                Return _accountCache.resetDate
            End SyncLock
        End Get
    End Property
    Private Shared Function CleanAccountCaches(ByRef comp As CCompanyPrices, ByVal olderThan As Date, ByRef report As StringBuilder, ByRef ListCount As Integer) As Integer
        report = New StringBuilder
        Dim count As Integer = 0
        Dim perfstats As New ElsymLogger.Benchmarker, CName As String
        perfstats.Mark("CleanThisComp")
        SyncLock comp._accountCache.accountCacheLock
            Dim RemovalList As New List(Of COptionQuote.DateOrTextValue)
            ' ListCount is overwritten with this company's own count before removal, and the
            ' children's counts are added to it below.
            ListCount = comp._accountCache.accountOptionKeys.Count
            For Each entry In comp._accountCache.accountOptionKeys
                perfstats.Mark("CleanListItem")
                If entry.Value.LastUpdatedUtc < olderThan Then
                    RemovalList.Add(entry.Key)
                End If
                perfstats.Mark("CleanListFiled")
            Next
            count += RemovalList.Count
            For Each key In RemovalList
                perfstats.Mark("CleanListDelete")
                comp._accountCache.accountOptionKeys.Remove(key)
                perfstats.Mark("CleanListDeleted")
            Next
        End SyncLock
        perfstats.Mark("CleanThisComp")
        CName = comp.AccountNumber
        If CName Is Nothing Then CName = "unknown"
        ' The child dictionary stays locked through its SyncRoot while each child takes its own
        ' account cache lock during recursion.
        SyncLock CType(comp._accountPrices, IDictionary).SyncRoot
            report.Append("ListCount " & count & " ListCountAfter " & ListCount & " CName " & CName & " dt " & Date.UtcNow.Subtract(olderThan).TotalMilliseconds & " perf: " & perfstats.AllTagStats)
            For Each c As CCompanyPrices In comp._accountPrices.Values
                Dim b As StringBuilder = Nothing
                Dim Child As Integer = 0
                ' Child totals add up, so if the parent removes 2 and two children remove 1 and 3,
                ' this returns 6.
                count += CleanAccountCaches(c, olderThan, b, Child)
                report.Append(b)
                ListCount += Child
            Next
        End SyncLock

        Return count
    End Function

End Class
