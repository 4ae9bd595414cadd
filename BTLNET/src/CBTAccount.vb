' Presents the positions of a bridge trader connection as an account. A root account owns the
' open-positions container and the closed-position snapshots. A child account built from another
' account borrows both from that parent. Only the root constructor subscribes to the remoting
' client's deal, server and margin events, and it reloads when they show its data is stale. Reads
' go through OpenPositionsContainer: on the root it forces a first reload, and on a child it
' builds a collection filtered to the child's account from the parent's container. Results are
' handed out as copies taken while the container's SyncRoot is held.
Imports System.Threading.Thread
Imports BridgeTraderInterfaces
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Collections.Generic


Partial Public Class CBTAccount
    Implements BridgeTraderInterfaces.IBTAccount


    Private m_acct As String
    Protected m_btl As IBridgeTrader
    Protected m_blnReloadedOnce As Boolean

    Private m_scheduler As SynchronizerNS.FxBThreadPoolScheduler
    Private m_persons As Dictionary(Of String, IBridgeTraderPerson)

    Private m_openPositions As CBTAccountPositionsCollection

    Private m_maxAccountLastUpdated As Date

    Private m_closedPositions As Dictionary(Of String, CBTCoverageSnapshot)
    Private m_total As Double

    ''' <summary>
    ''' Nothing for a root account and set for a child; every Nothing check on this field chooses
    ''' between owning state and delegating to the parent.
    ''' </summary>
    Private WithEvents m_parentAcct As CBTAccount
    Private Const BasisPoints As Integer = 30

    Private m_updateInProgress As Boolean

    Public Sub New(ByVal s As String, ByRef btl As IBridgeTrader)

        m_blnReloadedOnce = False

        m_persons = New Dictionary(Of String, IBridgeTraderPerson)

        ' Gives MaxAccountLastUpdated a defined value before any load has run.
        m_maxAccountLastUpdated = New Date(2000, 1, 1)

        m_closedPositions = New Dictionary(Of String, CBTCoverageSnapshot)
        m_total = 0

        m_parentAcct = Nothing

        m_updateInProgress = False

        ' This must run before the handlers below are attached, because they dereference m_btl,
        ' which is only assigned here.
        InitializeAccount(s, btl)

        m_openPositions = New CBTAccountPositionsCollection(btl)
        m_scheduler = New SynchronizerNS.FxBThreadPoolScheduler(t(1377441723), w(2170460381), New ElsymLogger.StatFactory())

        AddHandler m_btl.RemotingClient.DealCreated, AddressOf DealFlowUpdate
        AddHandler m_btl.RemotingClient.ServerEvent, AddressOf OnServerEvent
        AddHandler m_btl.RemotingClient.PersonMarginUpdate, AddressOf OnMarginUpdate
    End Sub

    ''' <summary>
    ''' Only a reconnection triggers a reload; every other server event type is ignored.
    ''' </summary>
    Protected Overridable Sub OnServerEvent(ByVal eventType As BridgeTraderServerEvents)
        Select Case eventType
            Case BridgeTraderServerEvents.ServerReconnected
                Reload()
        End Select
    End Sub

    ''' <summary>
    ''' The person number is compared as a string against the container's accounts, so a margin
    ''' update for an unrelated person costs no reload. The ContainsAccount call can itself cause
    ''' the first reload through OpenPositionsContainer.
    ''' </summary>
    Protected Overridable Sub OnMarginUpdate(ByVal personNumber As Integer)
        If ContainsAccount(CStr(personNumber)) Then
            Reload()
        End If
    End Sub

    ''' <summary>
    ''' Builds a child account. The argument must really be a CBTAccount or the DirectCast throws
    ''' InvalidCastException, and no event handlers are attached here.
    ''' </summary>
    Public Sub New(ByVal s As String, ByRef btl As IBTAccount)
        m_blnReloadedOnce = False
        m_persons = New Dictionary(Of String, IBridgeTraderPerson)
        m_maxAccountLastUpdated = New Date(2000, 1, 1)
        m_closedPositions = New Dictionary(Of String, CBTCoverageSnapshot)
        m_total = 0
        m_parentAcct = Nothing
        m_updateInProgress = False

        m_parentAcct = DirectCast(btl, CBTAccount)
        ' Marks the child as loaded, so flow-update logic never reloads it; loading belongs to the
        ' parent.
        m_blnReloadedOnce = True

        ' The child reuses the parent's IBridgeTrader through the Friend BTL property instead of
        ' receiving its own.
        InitializeAccount(s, m_parentAcct.BTL)

    End Sub

    Private Sub InitializeAccount(ByVal s As String, ByRef btl As IBridgeTrader)
        m_acct = s
        m_btl = btl
    End Sub

    Friend ReadOnly Property BTL() As IBridgeTrader
        Get
            Return Me.m_btl
        End Get
    End Property


#Region "Container references"
    ''' <summary>
    ''' The root returns its own container after at most one automatic reload. A child gets a new
    ''' collection for m_acct on every access, so callers capture it once in a local variable.
    ''' </summary>
    Private ReadOnly Property OpenPositionsContainer() As CBTAccountPositionsCollection
        Get
            If m_parentAcct Is Nothing Then
                If Not m_blnReloadedOnce Then Reload()
                Return m_openPositions
            Else
                Dim parentContainer = m_parentAcct.OpenPositionsContainer
                ' A missing parent container is passed on as Nothing, and every caller below
                ' checks for it.
                If parentContainer Is Nothing Then Return Nothing
                SyncLock parentContainer.SyncRoot
                    Return parentContainer.CreateCollection(m_acct)
                End SyncLock
            End If
        End Get
    End Property
#End Region


#Region "Accounts"
    ''' <summary>
    ''' Returns a copy made under the container lock, so callers can enumerate it without holding
    ''' the lock. It returns Nothing, not an empty set, when there is no container.
    ''' </summary>
    Public ReadOnly Property Accounts() As HashSet(Of String)
        Get
            Dim container = Me.OpenPositionsContainer
            If container IsNot Nothing Then
                SyncLock container.SyncRoot
                    Return New HashSet(Of String)(container.Accounts())
                End SyncLock
            Else
                Return Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property MaxAccountLastUpdated() As Date
        Get
            ' A child account holds no container of its own; the parent's load sets the timestamp.
            If m_parentAcct IsNot Nothing Then Return m_parentAcct.MaxAccountLastUpdated
            ' Root only: a child never assigns m_openPositions, so reading its SyncRoot here would
            ' throw.
            SyncLock m_openPositions.SyncRoot
                Return m_maxAccountLastUpdated
            End SyncLock
        End Get
    End Property

    Protected ReadOnly Property DemoAccounts() As HashSet(Of String)
        Get
            Dim container = Me.OpenPositionsContainer
            If container IsNot Nothing Then
                SyncLock container.SyncRoot
                    Return New HashSet(Of String)(container.DemoAccounts())
                End SyncLock
            Else
                Return Nothing
            End If
        End Get
    End Property

    Protected ReadOnly Property ProdAccounts() As HashSet(Of String)
        Get
            Dim container = Me.OpenPositionsContainer
            If container IsNot Nothing Then
                SyncLock container.SyncRoot
                    Return New HashSet(Of String)(container.RealAccounts())
                End SyncLock
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Closed Positions Buffer"
    ''' <summary>
    ''' A chain of children resolves to the dictionary of the topmost root account.
    ''' </summary>
    Private ReadOnly Property ClosedPositionsHash() As Dictionary(Of String, CBTCoverageSnapshot)
        Get
            If m_parentAcct Is Nothing Then
                Return m_closedPositions
            Else
                Return m_parentAcct.ClosedPositionsHash
            End If
        End Get
    End Property

    ''' <summary>
    ''' The snapshot is looked up under the dictionary's lock, then its positions are read under the
    ''' snapshot's own lock. Returning from inside SyncLock still releases the lock.
    ''' </summary>
    Private ReadOnly Property ClosedPositions_Positions(ByVal accountNumber As String) As List(Of IBTPosition)
        Get
            Dim hash = ClosedPositionsHash
            Dim cp As CBTCoverageSnapshot = Nothing
            SyncLock DirectCast(hash, ICollection).SyncRoot
                hash.TryGetValue(accountNumber, cp)
            End SyncLock
            If cp IsNot Nothing Then
                SyncLock cp.Positions.SyncRoot

                    Dim ienum As IEnumerable(Of IBTPosition)
                    ienum = Nothing


                    'FIX: copy as list so that the caller owns the array if m_parent not set
                    If m_parentAcct Is Nothing Then
                        ienum = cp.Positions.GetPositions
                    Else
                        ' A child filters the shared snapshot down to the account numbers its
                        ' filtered container reports.
                        ienum = cp.Positions.GetBySearch(Accounts())
                    End If
                    If ienum Is Nothing Then Return Nothing
                    ' ToList copies the positions, so the caller's list does not change when the
                    ' snapshot changes later.
                    Return ienum.ToList
                End SyncLock
            Else
                Return Nothing
            End If
        End Get
    End Property

#End Region

#Region "Flow update"
    ''' <summary>
    ''' An empty or whitespace payload is ignored. Any failure while deserializing or checking the
    ''' payload is caught and discarded, so a bad message leaves the account unchanged.
    ''' </summary>
    Protected Overridable Sub DealFlowUpdate(ByVal xmlData As String)
        Dim blnForceReload As Boolean
        If Not modBridgeTraderHelper.IsNullOrWhiteSpace(xmlData) Then
            Dim dt As XmlPositions
            Try
                dt = DirectCast(modBridgeTraderHelper.DeserializeXmlSerializer(xmlData, GetType(XmlPositions)), XmlPositions)

                Dim co = Me.OpenPositionsContainer
                If co Is Nothing Then Exit Sub
                If dt.Rows.Count > 0 Then
                    SyncLock co.SyncRoot
                        ' Example: rows for accounts A and B while the container knows only A. B
                        ' sets the flag, and one Reload follows after the loop, outside the lock.
                        For Each dtr As IBTPosition In dt.Rows
                            If Not co.ContainsAccount(dtr.AccountNumber) Then
                                blnForceReload = True
                            End If
                        Next
                    End SyncLock
                End If

                ' Before the first load nothing is reloaded, because the first access to
                ' OpenPositionsContainer will load everything anyway.
                If m_blnReloadedOnce And blnForceReload Then
                    'NO NEED TO FORMNEEDREFRESH since we refresh from the server
                    Reload()
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns False when no container is available, instead of raising an error.
    ''' </summary>
    Friend Function ContainsAccount(ByVal s As String) As Boolean
        Dim co = OpenPositionsContainer
        If co IsNot Nothing Then
            SyncLock co.SyncRoot
                Return co.ContainsAccount(s)
            End SyncLock
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Private, so callers reach the account number only through the IBTAccount interface.
    ''' </summary>
    Private ReadOnly Property AccountNumber() As String Implements BridgeTraderInterfaces.IBTAccount.AccountNumber
        Get
            Return m_acct
        End Get
    End Property


#Region "AllPositions"

    Protected Function AllPositions() As List(Of IBTPosition)
        Return AllPositionsForAccounts(Nothing)
    End Function

    Protected Function AllPositionsByAccount(ByVal AccountNumber As String) As List(Of IBTPosition)
        Dim choice() As String = New String() {AccountNumber}
        Return AllPositionsForAccounts(choice)
    End Function

    ''' <summary>
    ''' Every account and product helper funnels into GetOpenPositionsImp and differs only in the
    ''' filter kind. The single-value variants wrap their value in a one-element array.
    ''' </summary>
    Protected Function AllPositionsForAccounts(ByVal AccountNumberFilter As IEnumerable(Of String)) As List(Of IBTPosition)
        Return GetOpenPositionsImp(AccountNumberFilter, PositionsFilter.Account)
    End Function

    Private Function AllPositionsByProduct(ByVal s As String) As List(Of IBTPosition)
        Return AllPositionsForProducts(New String() {s})
    End Function

    Protected Function AllPositionsForProducts(ByVal Products As IEnumerable(Of String)) As List(Of IBTPosition)
        Return GetOpenPositionsImp(Products, PositionsFilter.Product)
    End Function

    Private Function PositionsByCurrencyForAccount(ByVal s As String) As Dictionary(Of String, List(Of IBTPosition))
        Return GroupByBaseCurrency(AllPositionsByAccount(s))
    End Function
    Private Function PositionsByCurrencyForProduct(ByVal s As String) As Dictionary(Of String, List(Of IBTPosition))
        Return GroupByBaseCurrency(AllPositionsByProduct(s))
    End Function

    ''' <summary>
    ''' A Nothing input yields an empty dictionary rather than Nothing. Example: positions with base
    ''' currencies EUR, EUR and GBP give two keys, with two positions under EUR and one under GBP.
    ''' </summary>
    Private Function GroupByBaseCurrency(ByVal s As List(Of IBTPosition)) As Dictionary(Of String, List(Of IBTPosition))

        Dim c As New Dictionary(Of String, List(Of IBTPosition))
        If s IsNot Nothing Then

            For Each xp In s
                AddToCollection(Of String, IBTPosition)(c, xp.BaseCurrency, xp)

            Next
        End If
        Return c
    End Function

#End Region


End Class
