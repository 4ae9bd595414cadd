' Reloads this account's open-position data on a background scheduler and answers position,
' balance and commission queries from cached data. A reload request from a child account is passed
' up to its parent, so only the top-level account queues the work. The queued worker fetches the
' position XML and imports it. It then marks the account as loaded once, raises the update event
' with any captured exception, and records a timing entry tagged with the account's type. Position
' and balance queries read the cached collection under its SyncRoot lock, and Dispose detaches the
' remoting event handlers and the scheduler.
Option Explicit On
Option Strict On

Imports SynchronizerNS
Imports BridgeTraderInterfaces
Imports ElsymLogger

Partial Public Class CBTAccount
    Implements BridgeTraderInterfaces.IBTAccount

    Private m_thpThreadPool As FxBThreadPoolScheduler

#Region "IBTAccount Members"

    ''' <summary>
    ''' Builds the List while the lock is still held, so the query is enumerated under the lock and
    ''' not later by the caller. Returns Nothing when no container is cached or when the filter type
    ''' is neither Account nor Product.
    ''' </summary>
    Private Function GetOpenPositionsImp(filterValues As IEnumerable(Of String), type As PositionsFilter) As List(Of IBTPosition)
        'считываем акки только из кешированного контейнера
        Dim xmlOpenPositions As CBTAccountPositionsCollection = OpenPositionsContainer
        If xmlOpenPositions IsNot Nothing Then
            SyncLock xmlOpenPositions.SyncRoot
                Dim positions As IEnumerable(Of IBTPosition) = Nothing
                Select Case type
                    Case PositionsFilter.Account
                        positions = xmlOpenPositions.GetBySearch(filterValues)
                    Case PositionsFilter.Product
                        positions = xmlOpenPositions.GetByProduct(filterValues)
                End Select
                If positions IsNot Nothing Then
                    Return positions.ToList()
                Else
                    Return Nothing
                End If
            End SyncLock
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Runs the balance lookup under the same SyncRoot as the position queries. Returns Nothing
    ''' when no positions container is cached.
    ''' </summary>
    Private Function IBTAccount_BalanceInfo(AccountNumber As String) As BridgeTraderInterfaces.IBTAccountBalanceInfo Implements BridgeTraderInterfaces.IBTAccount.BalanceInfo
        Dim xmlOpenPositions As CBTAccountPositionsCollection = OpenPositionsContainer
        If xmlOpenPositions IsNot Nothing Then
            SyncLock xmlOpenPositions.SyncRoot
                Return xmlOpenPositions.GetBalanceInfo(AccountNumber)
            End SyncLock
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Uses this account's number as the person key. The person is fetched from m_btl only on the
    ''' first call and is then kept in m_persons, even when the fetch returns Nothing, in which case
    ''' each later call throws without fetching again.
    ''' </summary>
    Private Function IBTAccount_DefaultCommission(commType As BridgeTraderCommissionType) As Double Implements IBTAccount.DefaultCommission
        Dim personName = AccountNumber

        'Очень медленная свалка!!!
        Dim p As IBridgeTraderPerson
        ' The lookup, fetch and store all run under the dictionary's SyncRoot, so a slow GetPerson
        ' blocks every other commission lookup until it returns.
        SyncLock DirectCast(m_persons, System.Collections.ICollection).SyncRoot
            p = Nothing
            If Not m_persons.TryGetValue(personName, p) Then
                p = m_btl.GetPerson(personName)
                m_persons(personName) = p
            End If
            If p Is Nothing Then
                Throw New Exception("Person not found: " & personName)
            End If
            Return p.DefaultCommission(commType)
        End SyncLock
    End Function

#End Region

#Region "Dispose"

    Protected Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Private m_disposed As Boolean
    ''' <summary>
    ''' m_disposed makes repeat calls do nothing. Unhooking the remoting events, so the client no
    ''' longer keeps a reference to this account, and disposing the scheduler happen only when
    ''' called through Dispose().
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If m_disposed Then Exit Sub

        If disposing Then
            RemoveHandler m_btl.RemotingClient.DealCreated, AddressOf Me.DealFlowUpdate

            RemoveHandler m_btl.RemotingClient.ServerEvent, AddressOf Me.OnServerEvent

            RemoveHandler m_btl.RemotingClient.PersonMarginUpdate, AddressOf Me.OnMarginUpdate

            If m_scheduler IsNot Nothing Then
                m_scheduler.Dispose()
            End If
        End If
        m_disposed = True
    End Sub

#End Region

#Region "Reload"

    ''' <summary>
    ''' Interface entry point; it always asks for all accounts to be reloaded.
    ''' </summary>
    Private Sub Reload() Implements IBTAccount.Reload
        Reload(True)
    End Sub

    ''' <summary>
    ''' Используется для масштабирования. Если этот счет является дочерним (настоящие счета "клиентские", а дочерние - центрального), то перезагрузку выполняет родительский.
    ''' </summary>
    Private Sub Reload(reloadAllAccounts As Boolean)
        Reload(reloadAllAccounts, "Manual call")
    End Sub

    ''' <summary>
    ''' Recurses up through parent accounts, so only the root account queues the reload.
    ''' </summary>
    Protected Sub Reload(reloadAllAccounts As Boolean, reloadReason As String)
        If m_parentAcct IsNot Nothing Then
            m_parentAcct.Reload(reloadAllAccounts, reloadReason)
        Else
            QueueReload(reloadAllAccounts, reloadReason)
        End If
    End Sub

    ''' <summary>
    ''' Неблокирует выполнение, поскольку добавляет в очередь потоков. По окончанию перезагрузки аккаунты обновятся и сгенерится событие изменения аккаунтов.
    ''' </summary>
    Private Sub QueueReload(reloadAllAccounts As Boolean, reloadReason As String)
        ' Returns at once; m_QueueReload runs later on the scheduler with the flag and the reason
        ' packed into ReloadArguments.
        m_scheduler.QueueUserWorkItem(AddressOf m_QueueReload, _
                        New ReloadArguments(reloadAllAccounts, reloadReason), _
                        True)
    End Sub

    Private Sub m_QueueReload(state As Object)
        Dim args As ReloadArguments = DirectCast(state, ReloadArguments)
        ' Checked again at run time: if the account has a parent by now, nothing is reloaded and
        ' no event is raised.
        If m_parentAcct IsNot Nothing Then Exit Sub

        Dim moment0 As DateTime = Date.UtcNow
        Dim reloadException As Exception = Nothing
        ' Starts as an empty set so the update event still carries a non-null set when the fetch
        ' or the import throws.
        Dim updatedAccounts As HashSet(Of String) = New HashSet(Of String)

        Dim bm = New Benchmarker

        Try
            ' Two marks with the same label surround the fetch step.
            bm.Mark("GetOpenPositions")
            Dim xmlText = GetOpenPositions()
            bm.Mark("GetOpenPositions")
            updatedAccounts = ImportXml(xmlText, args.ReloadAllAccounts, bm)
        Catch ex As Exception
            reloadException = ex
        End Try
        ' Set even when the reload failed, so it means an attempt finished, not that it succeeded.
        m_blnReloadedOnce = True

        ' Failures are not rethrown; subscribers see them through the Exception property, together
        ' with the reason and the benchmark.
        Dim update As New accountUpdateEventArgs With {.Account = Me, .UpdatedAccounts = updatedAccounts, .ReloadReason = args.ReloadReason, .Exception = reloadException, .Benchmarker = bm}
        Try
            OnUpdate(update)
        Catch ex As Exception
            ' Errors thrown by event handlers are recorded and swallowed, so the timing record
            ' below is still written.
            DirectCast(m_btl, CBridgeTrader).RecordException("GenNewEvent", ex.Message, False)
        End Try

        Try
            Dim id = 0
            Dim detailType As String = ""
            ' A non-numeric account number leaves id at 0, which is then looked up like any other
            ' id.
            Int32.TryParse(Me.AccountNumber, id)

            If DirectCast(m_btl.RemotingClient, BTRemotingClient).GetAccounts().ContainsKey(id) Then
                Dim person As accountInfoStruct

                person = DirectCast(DirectCast(m_btl.RemotingClient, BTRemotingClient).GetAccounts()(id), accountInfoStruct)

                ' Person type codes 1 to 5 map to fixed labels, and any other code is written as
                ' its number. For example, type 7 with level 2 gives "PersonType:7 PersonLevel:2".
                Select Case person.PersonType
                    Case 1
                        detailType = "Real acc"
                    Case 2
                        detailType = "Demo acc"
                    Case 3
                        detailType = "Group"
                    Case 4
                        detailType = "Person"
                    Case 5
                        detailType = "Contest"
                    Case Else
                        detailType = "PersonType:" & CStr(person.PersonType)
                End Select
                detailType += " PersonLevel:" & CStr(person.PersonLevel)
            Else
                detailType = "Account not found"
            End If
            ' The span starts at moment0, taken before the fetch, so it covers the fetch, the
            ' import and the event handling.
            DirectCast(m_btl, CBridgeTrader).RecordTiming("", "LoadAccount", "Reload", detailType, moment0, Date.UtcNow)
        Catch ex As Exception
            ' Failures here are only logged, because this runs on a scheduler thread with no
            ' caller to report to.
            DirectCast(m_btl, CBridgeTrader).LogException("QueueReload", ex, LogLevel.HIGH)
        End Try
    End Sub

    ''' <summary>
    ''' Overridable, so a subclass can act on the update before it reaches the UpdateEvent
    ''' subscribers.
    ''' </summary>
    Protected Overridable Sub OnUpdate(args As accountUpdateEventArgs)
        ProcessDelegate(UpdateEvent, New Object() {args})
    End Sub

#End Region ' Reload

    ''' <summary>
    ''' Rejects null, whitespace-only and "&lt;Error"-containing text with ArgumentException;
    ''' m_QueueReload passes that exception to the update event. The other overload does the import
    ''' and returns the set that becomes UpdatedAccounts.
    ''' </summary>
    Public Function ImportXml(opXml As String, reloadAllAccounts As Boolean, bm As Benchmarker) As HashSet(Of String)
        If opXml Is Nothing OrElse opXml.Trim().Length = 0 Then
            Throw New ArgumentException("Open positions XML is empty")
        End If
        If opXml.Contains("<Error") Then
            Throw New ArgumentException("Open positions XML contains an error")
        End If
        If bm IsNot Nothing Then
            bm.Mark("Deserialize")
        End If
        Dim openPositions As CBTAccount.XmlOpenPositions
        Try
            openPositions = DirectCast(DeserializeXmlSerializer(opXml, GetType(CBTAccount.XmlOpenPositions)), CBTAccount.XmlOpenPositions)
        Finally
            If bm IsNot Nothing Then
                bm.Mark("ImportXml")
            End If
        End Try
        Return ImportXml(openPositions, reloadAllAccounts, bm)
    End Function

End Class ' CBTAccount
