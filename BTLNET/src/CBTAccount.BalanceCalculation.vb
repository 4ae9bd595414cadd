' Builds an account's balance snapshot from the orders passed in and the account's open positions,
' grouped by product. GetBalanceInfo turns open orders into positions and collects close orders by
' the transaction they close, then merges positions from the shared positions container while
' holding its lock. Prices and per-product coefficients live in dictionaries created for each call
' and passed to SetAccountCoefficients, GetIntentsCurrencyPair and GetMidCoefficient, so each
' product's prices are fetched at most once per call. AddOpenPosition adds to running cost and
' value totals, and the result is a copy of the account's balance info updated with those totals
' and the floating profit and loss.
Imports BridgeTraderInterfaces
Imports IxroLor
Imports MelneVio

Partial Public Class CBTAccount
    Implements IBTAccount

    Private Function GetBalanceInfo(ByVal accountCurrency As String, ByVal account As String, ByVal position As ArrayList, _
                                    ByVal useOnlyFundsInTBO As Boolean, ByVal product As String, ByVal CommissionData As Object) As IBTAccountBalanceInfo

        Dim balanceInfoCalculator As IBTAccountBalanceInfo = Nothing

        ' A failed lookup is treated the same as a missing one.
        Try
            balanceInfoCalculator = Me.IBTAccount_BalanceInfo(account)
        Catch
        End Try
        If balanceInfoCalculator Is Nothing Then
            ' With no existing balance info, a result is built only when the caller wants funds
            ' only and names no product; otherwise Nothing is returned.
            If Not useOnlyFundsInTBO Or product.Length > 0 Then
                Return Nothing
            End If
            balanceInfoCalculator = New CBTAccountBalanceInfo(Me.m_btl, account)
        End If

        Dim closeOrders As New Dictionary(Of Long, IOrderClose)

        ' These caches are keyed by product (intent) name and are filled together by
        ' SetAccountCoefficients, so the lookups by intent further down find their keys.
        Dim prices As New Dictionary(Of String, ICompanyPrices)
        Dim curCoeff As New Dictionary(Of String, Double)
        Dim curSym As New Dictionary(Of String, String)
        Dim prevCoeff As New Dictionary(Of String, Double)
        Dim nextCoeff As New Dictionary(Of String, Double)

        Dim curNYTime As Date = Me.m_btl.ServerDateTime

        Dim BalanceLow As Double = 0
        Dim BalanceHi As Double = 0

        Dim slippage As Double = 0


        Dim collPos As New Dictionary(Of String, List(Of IBTOpenPosition))

        ' Pre-creating the named product's list matters because the container merge below only
        ' adds positions to products that already have a list.
        If product.Length > 0 Then
            collPos(product) = New List(Of IBTOpenPosition)
        End If

        If position Is Nothing = False Then

            For Each order As IOrder In position

                If TypeOf order Is IOrderClose Then

                    Dim com As IOrderClose = CType(order, IOrderClose)

                    If com.OrderType <> BridgeTraderOrderType.Cancelled Then

                        ' Any live close order forces the container merge below, even if the
                        ' caller asked for funds only.
                        useOnlyFundsInTBO = False

                        If product.Length = 0 Then
                            ' Keyed by the transaction being closed, so a later close order for
                            ' the same transaction replaces the earlier one.
                            closeOrders(CLng(com.OpenTransactionNumber)) = com
                        End If

                    End If

                ElseIf TypeOf order Is IOrderOpen Then

                    Dim op As IOrderOpen = CType(order, IOrderOpen)

                    Dim intent As String = CType(Me.m_btl, CBridgeTrader).SymbolLongName(op.Symbol)

                    ' Orders whose symbol has no long name are skipped entirely.
                    If intent.Length > 0 Then

                        Dim cp As ICompanyPrices = SetAccountCoefficients(account, intent, prices, curCoeff, curSym, prevCoeff)

                        ' A numeric CommissionData overrides the price midpoint: passing "0.5"
                        ' gives a slippage of 0.5.
                        If CommissionData IsNot Nothing AndAlso IsNumeric(CommissionData) Then
                            slippage = CDbl(CommissionData)
                        Else
                            ' Midpoint of bid and ask, e.g. bid 1.10 and ask 1.12 give 1.11.
                            slippage = GetMidCoefficient(intent, cp.Prices, nextCoeff)
                        End If

                        ' When a product is named, open orders only load prices and coefficients
                        ' and add no positions.
                        If product.Length = 0 Then

                            Dim ps As New CBTOpenPosition

                            ps.ImportOpenOrderCore(op, Me.m_btl, intent, curNYTime, curCoeff(intent), curSym(intent), prevCoeff(intent), slippage)

                            AddOpenPosition(collPos, ps, BalanceLow, BalanceHi)

                        End If

                    End If

                End If
            Next

        End If

        Dim closedPL As Double = 0
        Dim realizedPL As Double = 0

        If Not useOnlyFundsInTBO Then

            Dim container As CBTAccountPositionsCollection = OpenPositionsContainer

            If container IsNot Nothing Then

                Dim processedProducts As New HashSet(Of String)

                SyncLock container.SyncRoot

                    ' Each close order becomes a closing position built from the open position it
                    ' references; close orders whose transaction is not in the container are
                    ' dropped.
                    For Each kvClose As KeyValuePair(Of Long, IOrderClose) In closeOrders

                        Dim openPos As IBTOpenPosition = container.GetOpenPosition(kvClose.Key)

                        If openPos IsNot Nothing Then

                            Dim closedProduct As String = openPos.Product
                            SetAccountCoefficients(account, closedProduct, prices, curCoeff, curSym, prevCoeff)

                            Dim closedPos As IBTOpenPosition = New CBTOpenPosition
                            Dim closeOrder As IOrderClose = kvClose.Value

                            CType(closedPos, CBTOpenPosition).ImportCloseOrder(closeOrder, openPos, Me.m_btl, curNYTime, curCoeff(closedProduct), curSym(closedProduct))

                            AddOpenPosition(collPos, closedPos, BalanceLow, BalanceHi)

                        End If

                    Next

                    ' Positions that a close order targets are left out because their closing
                    ' version was added above; products with no list in collPos are ignored.
                    For Each pos As IBTOpenPosition In container.GetPositions().Where(Function(p) p.AccountNumber = account)

                        Dim orderNumber As Long = pos.OrderNumber

                        If Not closeOrders.ContainsKey(orderNumber) Then

                            Dim posProduct As String = pos.Product
                            Dim productPositions As List(Of IBTOpenPosition) = Nothing

                            If collPos.TryGetValue(posProduct, productPositions) Then

                                productPositions.Add(pos)

                                ' HashSet.Add returns False for a product already seen, so each
                                ' product's stored margin is added to closedPL only once.
                                If processedProducts.Add(posProduct) Then
                                    Try
                                        container.ProductMargins().TryGetValue(New CBTCompoundKey(account, posProduct), realizedPL)
                                        closedPL += realizedPL
                                    Catch ex As Exception
                                    End Try
                                End If

                            End If

                        End If

                    Next

                End SyncLock

            End If

        End If

        Dim fltPL As Double = 0

        Dim fltLastClosedPL As New Dictionary(Of String, Double)

        Dim c As Double = 0
        Dim intentPL As Double = 0

        For Each kvPair As KeyValuePair(Of String, List(Of IBTOpenPosition)) In collPos

            Dim intentPositions As IEnumerable(Of IBTOpenPosition) = kvPair.Value

            Dim cp As ICompanyPrices
            ' Served from the prices cache when the product was already seen above.
            cp = GetIntentsCurrencyPair(kvPair.Key, account, prices)

            If CommissionData IsNot Nothing AndAlso IsNumeric(CommissionData) Then
                c = CDbl(CommissionData)
            Else
                c = GetMidCoefficient(kvPair.Key, cp.Prices, nextCoeff)
            End If

            intentPL = GetFloatingPLForIntent(accountCurrency, intentPositions, cp, c)

            fltPL = fltPL + intentPL
            ' Records each product's floating result separately alongside the total.
            fltLastClosedPL(kvPair.Key) = intentPL

        Next

        ' The margins gathered from the container are subtracted from the floating total: a
        ' floating 250 with margins of 40 gives 210. The calculator must be a
        ' CBTAccountBalanceInfo or the cast throws.
        balanceInfoCalculator = CType(balanceInfoCalculator, CBTAccountBalanceInfo).CopyUpdatedWith(BalanceLow, BalanceHi, fltPL - closedPL, fltLastClosedPL)

        Return balanceInfoCalculator

    End Function


    ''' <summary>
    ''' Files the position under its product and adds its cost to the low balance and its value to
    ''' the high balance through the ByRef totals.
    ''' </summary>
    Private Shared Sub AddOpenPosition(ByVal collPositionsBuySell As Dictionary(Of String, List(Of IBTOpenPosition)), ByVal ps As IBTOpenPosition, ByRef BalLow As Double, ByRef balHi As Double)

        AddToCollection(Of String, IBTOpenPosition)(collPositionsBuySell, ps.Product, ps)

        BalLow = BalLow + ps.Cost
        balHi = balHi + ps.Value

    End Sub

    ''' <summary>
    ''' Returns the cached prices when the product is already known; otherwise it fetches them and
    ''' fills all three coefficient caches. A product placed in prices by another route first would
    ''' therefore get no coefficients.
    ''' </summary>
    Private Function SetAccountCoefficients(ByVal mxacctName As String, ByVal intent As String, _
                                       ByVal prices As Dictionary(Of String, ICompanyPrices), ByVal curCoeff As Dictionary(Of String, Double), ByVal curSym As Dictionary(Of String, String), ByVal prevCoeff As Dictionary(Of String, Double)) As ICompanyPrices

        Dim cmp As ICompanyPrices = Nothing
        Dim curSym1 As String

        If prices.TryGetValue(intent, cmp) = True Then Return cmp

        cmp = GetIntentsCurrencyPair(intent, mxacctName, prices)
        ' The account name is converted with CInt, so a non-numeric name throws here.
        curSym1 = Me.m_btl.RemotingClient.Configuration.GetConfigurationString(CInt(mxacctName), intent, st1655, st598, "")

        curCoeff(intent) = GetCurrencyCoefficient(intent, curSym1)
        curSym(intent) = curSym1
        ' The previous close price becomes the product's previous coefficient.
        prevCoeff(intent) = cmp.Settings.GetSAMData(SAMDataValues.PreviousClosePrice)

        Return cmp

    End Function


    ''' <summary>
    ''' Returns Nothing for an empty product or a missing cache; otherwise fetches the account's
    ''' prices for the product once, wraps connector failures in a new exception, throws when the
    ''' connector returns Nothing, and caches the result.
    ''' </summary>
    Private Function GetIntentsCurrencyPair(ByVal intent As String, ByVal account As String, ByVal prices As Dictionary(Of String, ICompanyPrices)) As ICompanyPrices

        Dim accpr As ICompanyPrices = Nothing

        If String.IsNullOrEmpty(intent) = True OrElse prices Is Nothing Then Return accpr

        If prices.TryGetValue(intent, accpr) = False Then

            Try

                accpr = CType(m_btl, CBridgeTrader).BTConnector.AccountCompanyPrices(account, intent)

            Catch ex As Exception

                Throw New Exception(st1842, ex)

            End Try

            If accpr Is Nothing = True Then

                Throw New Exception(st2436 & account)

            End If

            prices(intent) = accpr

        End If

        Return accpr

    End Function

    ''' <summary>
    ''' Double.MinValue is the result when the product is empty or no cache is given; otherwise the
    ''' bid/ask midpoint is computed once per product and cached.
    ''' </summary>
    Private Shared Function GetMidCoefficient(ByVal intent As String, ByVal prices As IPrices, ByVal Cache As Dictionary(Of String, Double)) As Double

        Dim TheCoefficient As Double = Double.MinValue
        Dim resPrices As CPrices = Nothing

        If String.IsNullOrEmpty(intent) Then Return TheCoefficient

        If Cache Is Nothing Then Return TheCoefficient

        If Cache.TryGetValue(intent, TheCoefficient) = False Then

            Try

                ' The prices must be a CPrices instance; a failed cast or read is rethrown with
                ' the product name appended.
                resPrices = CType(prices, CPrices)

                TheCoefficient = (resPrices.gpd(PriceValueTypes.Bid, True, True, False) + resPrices.gpd(PriceValueTypes.Ask, True, True, False)) / 2

            Catch ex As Exception

                Throw New Exception(st616 & intent, ex)

            End Try

            Cache(intent) = TheCoefficient

        End If

        Return TheCoefficient

    End Function


End Class
