' Keeps one set of in-memory indexes over trading positions: order-numbered positions, positions
' by product and by account, open positions by group order, per-product spot/option counts,
' per-account/product values, and per-account load state and balance info. ClearAll empties every
' one of these collections at once. RemoveAccounts drops only what belongs to the given accounts,
' so all the indexes stay consistent with the Positions and OpenPositions lists. SyncRoot is
' exposed for callers to lock around these calls, since the methods shown take no lock themselves.
Imports System.Collections.Concurrent
Imports BridgeTraderInterfaces
Imports BridgeTraderInterfaces.BridgeTraderExtensions
Imports System.Linq
Imports ElsymLogger
Imports IxroLor
Imports Newtonsoft.Json

Partial Public Class CBTAccount
    Implements IBTAccount


    Partial Private Class CBTAccountPositionsCollection
        ''' <summary>
        ''' Lock object for callers. These methods never lock it, so concurrent callers must hold it
        ''' before calling in.
        ''' </summary>
        Public ReadOnly SyncRoot As New Object()
        Private m_BridgeTrader As IBridgeTrader

        ''' <summary>
        ''' Holds only positions whose OrderNumber is non-zero. RemoveAccounts relies on this when
        ''' it removes from here and from OrderPositions.
        ''' </summary>
        Private PositionsByOrderNumber As New Dictionary(Of Long, IBTPosition)
        Private OrderPositions As New List(Of IBTPosition)
        Private Positions As New List(Of IBTPosition)
        Private OpenPositionsByGroupOrder As New Dictionary(Of Long, IBTOpenPosition)
        Private OpenPositions As New List(Of IBTOpenPosition)
        Private PositionsByAccount As New Dictionary(Of String, List(Of IBTPosition))
        Private PositionsByProduct As New Dictionary(Of String, List(Of IBTPosition))
        Private OptionCountByProduct As New Dictionary(Of String, Integer)()
        Private SpotCountByProduct As New Dictionary(Of String, Integer)()
        Private SpotPositionCountByProduct As New Dictionary(Of String, Integer)()
        Private AccountStates As New Dictionary(Of String, PositionStats)()
        Private LoadedAccounts As New HashSet(Of String)()

        Private PendingAccounts As New HashSet(Of String)()
        Private ValuesByAccountProduct As New Dictionary(Of CBTCompoundKey, Double)()
        Private BalanceInfoByAccount As New Dictionary(Of String, IBTAccountBalanceInfo)()

        Private m_CurrentAccount As String = Nothing

        Public Sub New(ByRef bridgeTrader As IBridgeTrader)
            m_BridgeTrader = bridgeTrader
        End Sub

        ''' <summary>
        ''' Empties all fifteen collections but leaves m_CurrentAccount as it is.
        ''' </summary>
        Public Sub ClearAll()
            PositionsByOrderNumber.Clear()
            OptionCountByProduct.Clear()
            SpotCountByProduct.Clear()
            PositionsByProduct.Clear()
            Positions.Clear()
            OpenPositionsByGroupOrder.Clear()
            OpenPositions.Clear()
            PositionsByAccount.Clear()
            OrderPositions.Clear()
            PendingAccounts.Clear()
            LoadedAccounts.Clear()
            ValuesByAccountProduct.Clear()
            SpotPositionCountByProduct.Clear()
            AccountStates.Clear()
            BalanceInfoByAccount.Clear()
        End Sub

        Public Sub RemoveAccounts(accountNumbers As IEnumerable(Of String), Optional benchmark As Benchmarker = Nothing)
            If accountNumbers Is Nothing Then Exit Sub


            ' Clears the entries keyed directly by account number first. Entries keyed by product,
            ' order or group order need the position itself, so the loops below handle them.
            For Each accountNumber As String In accountNumbers
                PendingAccounts.Remove(accountNumber)
                LoadedAccounts.Remove(accountNumber)
                BalanceInfoByAccount.Remove(accountNumber)
                AccountStates.Remove(accountNumber)
                PositionsByAccount.Remove(accountNumber)
            Next
            Dim removedPositions As New List(Of IBTPosition)()

            Dim removedKeys As New HashSet(Of CBTCompoundKey)

            ' Matches are gathered into removedPositions and taken out after the loop. Removing
            ' from Positions inside this For Each would make the enumerator throw.
            For Each position In Positions
                Dim positionAccount As String = position.AccountNumber
                ' Contains is the LINQ extension, so it re-enumerates accountNumbers for every
                ' position; a lazy query passed in is evaluated again each time.
                If accountNumbers Is Nothing OrElse Not accountNumbers.Contains(positionAccount) Then Continue For
                If benchmark IsNot Nothing Then _
                    benchmark.Mark("on édite pos")
                ' The Finally records the end mark even when a step throws, for example Trim on a
                ' Nothing product. The exception then leaves the method, and the removals already
                ' made stay in place.
                Try

                    ' The trimmed product is the key for every per-product dictionary and for
                    ' CBTCompoundKey.
                    Dim product As String = position.Product.Trim()
                    removedPositions.Add(position)
                    ' An OrderNumber of 0 means the position was never indexed by order, so there
                    ' is nothing to remove there.
                    If position.OrderNumber <> 0 Then

                        PositionsByOrderNumber.Remove(position.OrderNumber)
                        OrderPositions.Remove(position)
                    End If


                    removedKeys.Add(New CBTCompoundKey(positionAccount, product))

                    Dim productPositions As List(Of IBTPosition) = Nothing
                    ' Example: positions A/"ES" and B/"ES", removing account A. A's position
                    ' leaves the "ES" list, but the list still holds B's, so the "ES" key stays.
                    ' It is removed only when the list becomes empty.
                    If PositionsByProduct.TryGetValue(product, productPositions) Then
                        productPositions.Remove(position)
                        If productPositions.Count = 0 Then
                            PositionsByProduct.Remove(product)
                        End If
                    End If
                    ' A spot position lowers both spot counters and an option lowers only the
                    ' option counter. A position that is neither changes no count.
                    If position.isSpot Then
                        modBridgeTraderHelper.Decrement(SpotCountByProduct, product)
                        modBridgeTraderHelper.Decrement(SpotPositionCountByProduct, product)
                    ElseIf position.isOption Then
                        modBridgeTraderHelper.Decrement(OptionCountByProduct, product)
                    End If
                Finally
                    If benchmark IsNot Nothing Then
                        benchmark.Mark("fin édite pos")
                    End If
                End Try
            Next
            For Each removedPosition In removedPositions
                Positions.Remove(removedPosition)
            Next
            ' Values are removed per account/product key after the loop, once every matching
            ' position has contributed its key.
            For Each removedKey In removedKeys



                ValuesByAccountProduct.Remove(removedKey)

            Next

            Dim removedOpenPositions As New List(Of IBTOpenPosition)()
            ' Same collect-then-remove pattern as for Positions, for the open-position list and
            ' its group-order index.
            For Each openPosition In OpenPositions
                If accountNumbers Is Nothing OrElse Not accountNumbers.Contains(openPosition.AccountNumber) Then Continue For
                removedOpenPositions.Add(openPosition)
                OpenPositionsByGroupOrder.Remove(openPosition.GroupOrderNumber)
            Next
            For Each removedOpenPosition In removedOpenPositions
                OpenPositions.Remove(removedOpenPosition)
            Next
        End Sub


        Public Sub RemoveAccount(accountNumber As String, Optional ByVal benchmark As Benchmarker = Nothing)
            ' Wraps the single account in an array so it follows the same removal path as
            ' RemoveAccounts.
            RemoveAccounts(New String() {accountNumber}, benchmark)
        End Sub

    End Class


End Class
