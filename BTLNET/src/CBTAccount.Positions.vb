' Keeps an account's open and closed position caches in step with XML reports from the
' BridgeTrader server. ImportXml replaces open positions either fully or only for the accounts it
' finds in the rows, records the latest account update time, and drops person and closed-position
' entries so they are rebuilt later. Closed positions are loaded on demand per coverage and date
' key, and aggregated accounts hand the load to their parent. The summary methods turn positions
' grouped by currency into one CBTAccountProductSummary per group. The open-position accessors
' read the container under its SyncRoot.
Option Explicit On
Option Strict On

Imports BridgeTraderInterfaces
Imports ElsymLogger

Partial Public Class CBTAccount
    Implements IBTAccount


    ''' <summary>
    ''' Returns the distinct account numbers found in the rows. When reloadAllAccounts is False,
    ''' only those accounts are replaced, so any account missing from the XML keeps its cached
    ''' positions.
    ''' </summary>
    Protected Function ImportXml(ByVal openPositions As XmlOpenPositions, ByVal reloadAllAccounts As Boolean, ByRef bm As Benchmarker) As HashSet(Of String)
        bm?.Mark("0=>1 - ImportXml")
        Try
            Dim importedAccounts As New HashSet(Of String)
            Dim firstRow As Boolean = True
            Dim lastUpdated As DateTime
            If openPositions.Rows.Count > 0 Then
                For Each position As IBTPosition In openPositions.Rows
                    If firstRow Then
                        bm?.Mark("1=>2 - MaxAccountLastUpdated")
                        Try
                            ' Only the first row supplies the update time, and that row must be a
                            ' CBTPosition, or CType throws InvalidCastException.
                            lastUpdated = CType(position, CBTPosition).MaxAccountLastUpdated
                        Finally
                            bm?.Mark("1=>2 - MaxAccountLastUpdated")
                        End Try
                        firstRow = False
                    End If
                    bm?.Mark("1=>2 - new IBTPosition")
                    Try
                        ' Because this is a HashSet, an account with several position rows is
                        ' recorded once.
                        importedAccounts.Add(position.AccountNumber)
                    Finally
                        bm?.Mark("2=>3 - accounts.Add(position.AccountNumber)")
                    End Try
                Next
            Else
                ' With no rows the set stays empty, so a partial import removes nothing and only
                ' resets the update time to this fixed default.
                lastUpdated = New DateTime(2000, 1, 1)
            End If

            ' Removing and re-adding inside one lock means readers that lock the same SyncRoot
            ' never see an account with its positions half replaced.
            SyncLock Me.m_openPositions.SyncRoot
                bm?.Mark("3=>4 - SyncLock Me.OpenPositionsContainer.SyncRoot")
                Try
                    If reloadAllAccounts Then
                        m_openPositions.ClearAll()
                    Else
                        ' RemoveOpenPositionsForAccounts locks the same SyncRoot again, which
                        ' works because SyncLock is re-entrant on the owning thread.
                        RemoveOpenPositionsForAccounts(importedAccounts, bm)
                        ' And add im again OpenPositionsContainer all the open positions...
                    End If
                    For Each pos As IBTPosition In openPositions.Rows
                        bm?.Mark("6=>7 - For Each pos As IBTPosition In openPositions.Rows")
                        Try
                            m_openPositions.Add(pos)
                        Finally
                            bm?.Mark("7=>8 - OpenPositionsContainer.Add(pos)")
                        End Try
                    Next

                    ' Clears maxAccountLastUpdatedStr on every position except the first one
                    ' enumerated across all lists. Only that first position keeps the string.
                    If m_openPositions.GetAccount().Count > 0 Then
                        bm?.Mark("9=>10 - If OpenPositionsContainer.OpenPositions.Count > 0 Then")
                        Try
                            Dim firstFlag As Boolean = True
                            For Each item As List(Of IBTPosition) In m_openPositions.GetAccount().Values
                                For Each pos As IBTPosition In item
                                    If Not firstFlag Then
                                        bm?.Mark("11=>12 - If firstFlag Then")
                                        Try
                                            CType(pos, CBTPosition).maxAccountLastUpdatedStr = String.Empty
                                        Finally
                                            bm?.Mark("12=>13 - pos.m_MaxAccountLastUpdatedStr = String.Empty")
                                        End Try
                                    End If
                                    firstFlag = False
                                Next
                            Next
                        Finally
                            bm?.Mark("14=>15 - For Each pos As IBTPosition In items")
                        End Try
                    End If
                    ' The update time is stored under the same lock as the positions, so the two
                    ' stay consistent for readers.
                    m_maxAccountLastUpdated = lastUpdated
                Finally
                    bm?.Mark("15=>16 - End SyncLock")
                End Try
            End SyncLock
            ' Person entries for the imported accounts are discarded, or all of them on a full
            ' reload.
            SyncLock DirectCast(m_persons, ICollection).SyncRoot
                If reloadAllAccounts Then
                    m_persons.Clear()
                Else
                    RemoveAccounts(m_persons, importedAccounts)
                End If
            End SyncLock
            ' The closed-position cache is emptied in both modes, so the next
            ' ClosedCancelledPositions call reloads from the server.
            SyncLock DirectCast(m_closedPositions, ICollection).SyncRoot
                m_closedPositions.Clear()
            End SyncLock
            ImportXml = importedAccounts
        Finally
            bm?.Mark("End - ImportXml")
        End Try
    End Function

    ''' <summary>
    ''' Single-account convenience that wraps the number in a one-element array.
    ''' </summary>
    Protected Sub RemoveOpenPositionsForAccount(ByVal Account As String, Optional ByVal bm As Benchmarker = Nothing)
        RemoveOpenPositionsForAccounts({Account}, bm)
    End Sub

    Protected Sub RemoveOpenPositionsForAccounts(ByVal Accounts As IEnumerable(Of String), Optional ByVal bm As Benchmarker = Nothing)
        SyncLock m_openPositions.SyncRoot
            m_openPositions.RemoveAccounts(Accounts, bm)
        End SyncLock
    End Sub

    Protected Sub RemoveAccount(ByVal Account As String)
        RemoveAccounts({Account})
    End Sub

    ''' <summary>
    ''' Locks the persons dictionary and then delegates to the shared helper below.
    ''' </summary>
    Protected Sub RemoveAccounts(ByVal Accounts As IEnumerable(Of String))
        SyncLock DirectCast(m_persons, ICollection).SyncRoot
            RemoveAccounts(m_persons, Accounts)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Accounts of Nothing does nothing. Numbers not in the dictionary are skipped silently,
    ''' because Dictionary.Remove just returns False for them.
    ''' </summary>
    Private Shared Sub RemoveAccounts(ByVal AccountsCollection As Dictionary(Of String, IBridgeTraderPerson), ByVal Accounts As IEnumerable(Of String))
        If Accounts IsNot Nothing Then
            For Each Account As String In Accounts
                AccountsCollection.Remove(Account)
            Next
        End If
    End Sub

    ''' <summary>
    ''' An empty account name (VB's = also treats Nothing as empty) or "ExtApp" falls back to the
    ''' session's UserID. Any other value is used as the user name itself.
    ''' </summary>
    Private Function getExtAppUsername() As String
        If m_acct = "" Then
            Return m_btl.UserID
        ElseIf m_acct = "ExtApp" Then
            Return m_btl.UserID
        Else
            Return m_acct
        End If
    End Function

    Protected Overridable Function GetOpenPositions() As String
        ' Open positions are always requested with Daily coverage at the server's current time,
        ' whatever the caller's date.
        Return DirectCast(m_btl, CBridgeTrader).BridgeTraderReport("pc_GetOpenPositions", getExtAppUsername, m_btl.ServerDateTime, BridgeTraderReportCoverages.Daily)  ' GetOpenPositions
    End Function

    ''' <summary>
    ''' Fills the closed-position cache for one coverage and date. An account with a parent forwards
    ''' the request and does not touch its own cache.
    ''' </summary>
    Friend Sub LoadClosedPositions(ByVal RequestDate As Date, ByVal DateCoverage As BridgeTraderInterfaces.BridgeTraderReportCoverages)
        If Me.m_parentAcct IsNot Nothing Then
            ' Se è not null, significa che è un account aggregato...
            m_parentAcct.LoadClosedPositions(RequestDate, DateCoverage)
            ' non fare altro...
        Else
            Dim xmlString As String = GetClosedPositions(RequestDate, DateCoverage)
            ' If the report is Nothing, the null-conditional gives Nothing and the If treats it as
            ' False. Empty and whitespace-only reports are skipped too, so the cache is left
            ' unchanged in all three cases.
            If xmlString?.Trim.Length > 0 Then
                Dim positions As XmlPositions = CType(modBridgeTraderHelper.DeserializeXmlSerializer(xmlString, GetType(XmlPositions)), XmlPositions)
                Dim container As CBTCoverageSnapshot = Nothing
                Dim key As String = closedPosKey(RequestDate, DateCoverage)
                SyncLock DirectCast(m_closedPositions, ICollection).SyncRoot
                    ' An existing snapshot is reused and its positions are replaced. A new one is
                    ' created only on the first request for this key.
                    If Not m_closedPositions.TryGetValue(key, container) Then
                        ' è la prima volta che arriva questa request... 
                        container = New CBTCoverageSnapshot(RequestDate, DateCoverage, m_btl)
                    End If
                    container.Positions.ClearAll()
                    For Each position As IBTPosition In positions.Rows
                        container.Positions.Add(position)
                    Next
                    m_closedPositions(key) = container
                End SyncLock
            End If
        End If
    End Sub

    Protected Overridable Function GetClosedPositions(ByVal RequestDate As Date, ByVal DateCoverage As BridgeTraderReportCoverages) As String
        Return DirectCast(m_btl, CBridgeTrader).BridgeTraderReport("pc_GetClosedPositions", getExtAppUsername, RequestDate, DateCoverage)  ' GetClosedPositions
    End Function
    Private Function closedPosKey(ByVal d As Date, ByVal dateCoverage As BridgeTraderReportCoverages) As String
        ' The key is the coverage name, a hyphen and the date as yyyy-MM-dd. The time of day is
        ' dropped, so every request time on the same day maps to the same cache entry.
        Return modBridgeTraderHelper.ReportCoverageName(dateCoverage) & "-" & Format(d, "yyyy-MM-dd")
    End Function

    ''' <summary>
    ''' Reads the cache first and calls the server only on a miss, then reads the cache once more.
    ''' Load failures are rethrown wrapped, and a key that is still missing yields an empty
    ''' ArrayList rather than Nothing.
    ''' </summary>
    Private Function IBTAccount_ClosedCancelledPositions(ByVal RequestDate As Date, ByVal DateCoverage As BridgeTraderReportCoverages) As ArrayList Implements IBTAccount.ClosedCancelledPositions
        Dim key As String = closedPosKey(RequestDate, DateCoverage)
        Dim res = ClosedPositions_Positions(key)
        Try
            If res Is Nothing Then
                LoadClosedPositions(RequestDate, DateCoverage)
                res = ClosedPositions_Positions(key)
            End If
        Catch excpt As Exception
            Throw New Exception("GetUnsettledTxns()", excpt)
        End Try
        If res Is Nothing Then
            Return New ArrayList()
        End If
        ' ArrayList.Adapter wraps res without copying, so the caller sees the cached list itself.
        Return ArrayList.Adapter(res)
    End Function

    Private Function IBTAccount_OptionSummary(ByVal Product As String) As List(Of IBTAccountProductSummary) Implements IBTAccount.OptionSummary
        ' The product-only overloads group positions by currency across the product. The overloads
        ' that take AccountNumber group only that account's positions.
        Return IBTAccount_SpotOptionSummary(PositionsByCurrencyForProduct(Product), Product, BridgeTraderTxnTypes.FXOption)
    End Function

    Private Function IBTAccount_OptionSummary(ByVal AccountNumber As String, ByVal Product As String) As List(Of IBTAccountProductSummary) Implements IBTAccount.OptionSummary
        Dim OpenList = PositionsByCurrencyForAccount(AccountNumber)
        Return IBTAccount_SpotOptionSummary(OpenList, Product, BridgeTraderTxnTypes.FXOption)
    End Function

    Private Function IBTAccount_SpotSummary(ByVal Product As String) As List(Of IBTAccountProductSummary) Implements IBTAccount.SpotSummary
        Return IBTAccount_SpotOptionSummary(PositionsByCurrencyForProduct(Product), Product, BridgeTraderTxnTypes.FXSpot)
    End Function

    Private Function IBTAccount_SpotSummary(ByVal AccountNumber As String, ByVal Product As String) As List(Of IBTAccountProductSummary) Implements IBTAccount.SpotSummary
        Dim OpenList = PositionsByCurrencyForAccount(AccountNumber)
        Return IBTAccount_SpotOptionSummary(OpenList, Product, BridgeTraderTxnTypes.FXSpot)
    End Function
    ''' <summary>
    ''' Only reorders the arguments for the overload that does the work.
    ''' </summary>
    Private Function IBTAccount_SpotOptionSummary(ByVal Txns As Dictionary(Of String, List(Of IBTPosition)), ByVal Product As String, ByVal TxnType As BridgeTraderTxnTypes) As List(Of IBTAccountProductSummary)
        Return IBTAccount_SpotOptionSummary(Product, TxnType, Txns)
    End Function

    Private Function IBTAccount_SpotOptionSummary(ByVal product As String, ByVal TxnType As BridgeTraderTxnTypes, ByVal Txns As Dictionary(Of String, List(Of IBTPosition))) As List(Of IBTAccountProductSummary)
        ' Metodo rivisitato, 30/10/2009
        Dim ret As List(Of IBTAccountProductSummary) = New List(Of IBTAccountProductSummary)
        ' A Nothing or empty dictionary yields an empty list. Otherwise each currency key produces
        ' exactly one summary built from that key's positions.
        If Txns IsNot Nothing Then
            If Txns.Count > 0 Then
                For Each item As KeyValuePair(Of String, List(Of IBTPosition)) In Txns
                    ret.Add(New CBTAccountProductSummary(item.Value, item.Key, product, TxnType))
                Next
            End If
        End If
        IBTAccount_SpotOptionSummary = ret
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no open-position container, and otherwise looks the order up
    ''' while holding the container's lock.
    ''' </summary>
    Private Function IBTAccount_OpenPosition(ByVal OrderNumber As Long) As IBTOpenPosition Implements IBTAccount.OpenPosition
        Dim container As CBTAccountPositionsCollection = Me.OpenPositionsContainer
        If container Is Nothing Then
            Return Nothing
        End If
        SyncLock container.SyncRoot
            Return container.GetOpenPosition(OrderNumber)
        End SyncLock
    End Function

    Private Function IBTAccount_OpenPositions() As System.Collections.ArrayList Implements IBTAccount.OpenPositions
        Dim container As CBTAccountPositionsCollection = Me.OpenPositionsContainer
        If container Is Nothing Then
            Return Nothing
        End If
        SyncLock container.SyncRoot
            ' The positions are copied into a new ArrayList while the lock is held, so callers can
            ' enumerate the result after the lock is released.
            Return New ArrayList(container.GetPositions())
        End SyncLock
    End Function

End Class
