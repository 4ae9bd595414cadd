' Indexes an account's positions as they are added and answers lookups over them. Add sends each
' position into lookups by order number, account, product and group order, and into per-product
' counters. It also clears fields on the position once their values have been captured, so a
' position passed through Add a second time reads emptied fields. Query methods return the
' internal lists and dictionaries themselves, and GetBalanceInfo caches one result per account.
' CreateCollection builds a new collection by adding the positions again, then copies the product
' margins from this collection.
Imports BridgeTraderInterfaces


Imports btHelpers = BTLNET.modBridgeTraderHelper

Partial Public Class CBTAccount
    Implements IBTAccount


#Region "private classes"


    ''' <summary>
    ''' Class that manage position for an account
    ''' </summary>
    Partial Private Class CBTAccountPositionsCollection

        ''' <summary>
        ''' The argument must be a CBTPosition, or the DirectCast throws. Add changes the position,
        ''' so the caller's object is altered afterwards.
        ''' </summary>
        Public Sub Add(ByRef s As IBTPosition)
            Dim position As CBTPosition = DirectCast(s, CBTPosition)
            position.BTL = m_BridgeTrader

            ' base currency
            If m_CurrentAccount IsNot Nothing Then
                If m_CurrentAccount <> s.BaseCurrency Then
                    m_CurrentAccount = ""
                End If
            Else
                m_CurrentAccount = s.BaseCurrency
            End If

            ' Only positions with a non-zero order number enter the order, group, product and
            ' margin indexes. Every position enters the account indexes and Positions.
            If s.OrderNumber <> 0 Then
                Dim b As String = s.Product.Trim

                OrderPositions.Add(s)
                ' A repeated order number replaces the dictionary entry, but OrderPositions keeps
                ' both positions.
                PositionsByOrderNumber(s.OrderNumber) = s

                ' grouped open positions
                If s.GroupOrderNumber > 0 Then
                    Dim op As IBTOpenPosition = Nothing
                    If Not OpenPositionsByGroupOrder.TryGetValue(s.GroupOrderNumber, op) Then
                        ' The first member of a group is copied through an XML round trip into a
                        ' new CBTOpenPosition, so summing quantities later never changes s. Every
                        ' other field comes from that first member, and the order number becomes
                        ' the group number.
                        op = CType(DeserializeXmlSerializer(SerializeXmlSerializer(s, GetType(CBTOpenPosition), Nothing), GetType(CBTOpenPosition)), IBTOpenPosition)
                        DirectCast(op, CBTOpenPosition).BTL = m_BridgeTrader
                        op.OrderNumber = s.GroupOrderNumber
                        OpenPositions.Add(op)
                        OpenPositionsByGroupOrder(s.GroupOrderNumber) = op
                    Else
                        ' Later members only add their quantities: members with quantities 5 and 3
                        ' give a grouped quantity of 8.
                        op.Quantity += s.Quantity
                        op.StopQuantityAvailable += s.StopQuantityAvailable
                        op.LimitQuantityAvailable += s.LimitQuantityAvailable
                    End If
                End If

                ' products
                Increment(SpotPositionCountByProduct, b)
                If s.isSpot Then
                    Increment(SpotCountByProduct, b)
                    ' Spot positions lose any expiry. Options without one take the alternate
                    ' value, and the alternate is then cleared for every position.
                    position.expireDateStr = String.Empty
                ElseIf s.isOption Then
                    Increment(OptionCountByProduct, b)
                    If String.IsNullOrEmpty(position.expireDateStr) Then
                        position.expireDateStr = position.alt_expireDateStr
                    End If
                End If
                position.alt_expireDateStr = String.Empty

                AddToCollection(PositionsByProduct, b, s)

                ' product margin
                Dim bStatsKey As New CBTCompoundKey(s.AccountNumber, b)
                ' The first position seen for an account and product pair supplies that pair's
                ' margin. Clearing the field afterwards is why a rebuilt collection must copy
                ' margins from here.
                If Not ValuesByAccountProduct.ContainsKey(bStatsKey) Then
                    ValuesByAccountProduct.Add(bStatsKey, ParseDouble(position.product_margin, 0))
                End If
                position.product_margin = String.Empty
            End If

            ' accounts
            If Not AccountStates.ContainsKey(s.AccountNumber) Then
                AccountStates.Add(s.AccountNumber, New PositionStats(position))
                If position.isDemo Then
                    PendingAccounts.Add(s.AccountNumber)
                Else
                    LoadedAccounts.Add(s.AccountNumber)
                End If
            Else
                position.isDemoInt = 0
                position.TotalInitialMargin = 0
                position.CreditLine = 0
                position.multiplierStr = String.Empty
                position.EndBalance = 0
            End If

            AddByAccount(PositionsByAccount, s)
            Positions.Add(s)
        End Sub

        ''' <summary>
        ''' Results are cached only when the account has positions. An unknown account gets a new
        ''' empty info on each call, and a cached info does not change when positions are added to
        ''' the account later.
        ''' </summary>
        Public Function GetBalanceInfo(account As String) As IBTAccountBalanceInfo
            Dim info As IBTAccountBalanceInfo = Nothing
            If Not BalanceInfoByAccount.TryGetValue(account, info) Then
                Dim positions As IEnumerable(Of IBTPosition) = GetBySearch(account)
                If positions IsNot Nothing Then
                    If positions.Any Then
                        Dim subAccount As PositionStats = GetSubAccount(account)
                        info = New CBTAccountBalanceInfo(m_BridgeTrader, positions, subAccount)
                        BalanceInfoByAccount(account) = info
                    Else
                        info = New CBTAccountBalanceInfo(m_BridgeTrader, account)
                    End If
                End If
            End If
            Return info
        End Function

        ''' <summary>
        ''' Rebuilds a collection holding only this account's positions, including those with a zero
        ''' order number.
        ''' </summary>
        Public Function CreateCollection(account As String) As CBTAccountPositionsCollection
            Return CreateCollection(GetBySearch(account))
        End Function

        ''' <summary>
        ''' Builds from OrderPositions, so positions with a zero order number are left out.
        ''' </summary>
        Public Function CreateCollection() As CBTAccountPositionsCollection
            Return CreateCollection(CType(OrderPositions, IEnumerable(Of IBTPosition)))
        End Function

        ''' <summary>
        ''' Add changes the positions it receives, so a second collection built from the same
        ''' positions reads fields the first Add already cleared. The product margins, read from
        ''' a cleared field there, are taken from this collection.
        ''' </summary>
        Private Function CreateCollection(positions As IEnumerable(Of IBTPosition)) As CBTAccountPositionsCollection
            Dim result As New CBTAccountPositionsCollection(m_BridgeTrader)
            If positions IsNot Nothing Then
                For Each p As IBTPosition In positions
                    result.Add(p)
                Next
            End If
            ' The keys are copied to a list before the loop so that assigning values does not
            ' change the dictionary while it is being enumerated.
            For Each key As CBTCompoundKey In result.ValuesByAccountProduct.Keys.ToList()
                result.ValuesByAccountProduct(key) = ValuesByAccountProduct(key)
            Next
            Return result
        End Function

        ''' <summary>
        ''' An empty value here means mixed or missing currencies, and the bridge's currency is used
        ''' instead.
        ''' </summary>
        Public ReadOnly Property BaseCurrency() As String
            Get
                If String.IsNullOrEmpty(m_CurrentAccount) Then
                    Return m_BridgeTrader.BaseCurrency
                Else
                    Return m_CurrentAccount
                End If
            End Get
        End Property

        ''' <summary>
        ''' These getters hand out the live internal collections, so a caller that changes them
        ''' changes this index.
        ''' </summary>
        Public Function GetIndex() As Dictionary(Of Long, IBTPosition)
            Return PositionsByOrderNumber
        End Function

        Public Function GetPositions() As List(Of IBTPosition)
            Return OrderPositions
        End Function

        Public Function GetAccount() As Dictionary(Of String, List(Of IBTPosition))
            Return PositionsByAccount
        End Function

        Public Function GetAllPositions() As List(Of IBTPosition)
            Return Positions
        End Function

        Public Function GetOpens() As List(Of IBTOpenPosition)
            Return OpenPositions
        End Function

        Public Function GetBySearch(search As String) As IEnumerable(Of IBTPosition)
            Return GetBySearch(search, PositionsFilter.Account)
        End Function

        Public Function GetBySearch(search As IEnumerable(Of String)) As IEnumerable(Of IBTPosition)
            Return GetBySearch(search, PositionsFilter.Account)
        End Function

        Public Function GetByProduct(search As String) As IEnumerable(Of IBTPosition)
            Return GetBySearch(search, PositionsFilter.Product)
        End Function

        Public Function GetByProduct(search As IEnumerable(Of String)) As IEnumerable(Of IBTPosition)
            Return GetBySearch(search, PositionsFilter.Product)
        End Function

        ''' <summary>
        ''' A Nothing or empty search, or a key that is not indexed, yields an empty sequence, never
        ''' Nothing.
        ''' </summary>
        Private Function GetBySearch(search As String, indexType As PositionsFilter) As IEnumerable(Of IBTPosition)
            Dim result As List(Of IBTPosition) = Nothing
            If Not String.IsNullOrEmpty(search) Then
                Select Case indexType
                    Case PositionsFilter.Account
                        PositionsByAccount.TryGetValue(search, result)
                    Case PositionsFilter.Product
                        PositionsByProduct.TryGetValue(search, result)
                End Select
            End If
            Return If(result, Enumerable.Empty(Of IBTPosition)())
        End Function

        ''' <summary>
        ''' One term goes to the dictionary lookup, several terms scan the lists, and Nothing or no
        ''' terms returns everything. For example, {"A"} uses the index while {"A","B"} scans. The
        ''' Where results are lazy, so positions added before they are enumerated are included.
        ''' </summary>
        Private Function GetBySearch(search As IEnumerable(Of String), indexType As PositionsFilter) As IEnumerable(Of IBTPosition)
            Dim result As IEnumerable(Of IBTPosition) = Nothing
            If search IsNot Nothing AndAlso search.Any Then
                If search.Count = 1 Then
                    result = GetBySearch(search.First, indexType)
                Else
                    Select Case indexType
                        Case PositionsFilter.Account
                            result = Positions.Where(Function(p) search.Contains(p.AccountNumber))
                        Case PositionsFilter.Product
                            ' Product lookups see only positions with a non-zero order number,
                            ' while account lookups see all of them. The scan compares the trimmed
                            ' name, as the product index is keyed.
                            result = OrderPositions.Where(Function(p) search.Contains(p.Product.Trim))
                        Case Else
                            result = Enumerable.Empty(Of IBTPosition)()
                    End Select
                End If
            Else
                Select Case indexType
                    Case PositionsFilter.Account
                        result = Positions
                    Case PositionsFilter.Product
                        result = OrderPositions
                    Case Else
                        result = Enumerable.Empty(Of IBTPosition)()
                End Select
            End If
            Return result
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty or unknown account.
        ''' </summary>
        Public Function GetSubAccount(account As String) As PositionStats
            Dim result As PositionStats = Nothing
            If Not String.IsNullOrEmpty(account) Then
                AccountStates.TryGetValue(account, result)
            End If
            Return result
        End Function

        Public Function Products() As IEnumerable(Of String)
            Return SpotPositionCountByProduct.Keys
        End Function

        Public Function SpotProducts() As IEnumerable(Of String)
            Return SpotCountByProduct.Keys
        End Function

        Public Function OptionProducts() As IEnumerable(Of String)
            Return OptionCountByProduct.Keys
        End Function

        Public Function Accounts() As IEnumerable(Of String)
            Return AccountStates.Keys
        End Function

        ''' <summary>
        ''' A Nothing account makes Dictionary.ContainsKey throw ArgumentNullException.
        ''' </summary>
        Public Function ContainsAccount(account As String) As Boolean
            Return AccountStates.ContainsKey(account)
        End Function

        ''' <summary>
        ''' Filled by Add from each account's first position whose isDemo is set; RealAccounts holds
        ''' the rest.
        ''' </summary>
        Public Function DemoAccounts() As HashSet(Of String)
            Return PendingAccounts
        End Function

        Public Function RealAccounts() As HashSet(Of String)
            Return LoadedAccounts
        End Function

        Public Function ProductMargins() As Dictionary(Of CBTCompoundKey, Double)
            Return ValuesByAccountProduct
        End Function

        ''' <summary>
        ''' Looks up the added positions by their own order number, not the grouped entries in
        ''' OpenPositionsByGroupOrder. It returns Nothing unless the stored position itself
        ''' implements IBTOpenPosition.
        ''' </summary>
        Public Function GetOpenPosition(orderNumber As Long) As IBTOpenPosition
            Dim position As IBTPosition = Nothing
            PositionsByOrderNumber.TryGetValue(orderNumber, position)
            Return TryCast(position, IBTOpenPosition)
        End Function

    End Class

    Partial Private Class CBTCoverageSnapshot
        ''' <summary>
        ''' The ReadOnly fields can be set only while the snapshot is being constructed, which pairs
        ''' the coverages with their time and a positions collection.
        ''' </summary>
        Public ReadOnly Coverages As BridgeTraderReportCoverages
        Public ReadOnly Time As DateTime
        Public ReadOnly Positions As CBTAccountPositionsCollection
    End Class

#End Region

End Class
