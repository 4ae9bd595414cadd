' Partial members of CBTAccount that build a read-only balance snapshot for an account, plus the
' helpers around it. CBTAccountBalanceInfo takes its base figures from a PositionStats snapshot
' and its account number, currency and product set from the positions. CopyUpdatedWith then
' derives copies that layer balance, margin and liquidity adjustments over those base figures, and
' CashExcess, EndBalance and InitialMargin are worked out on each read. SumOpenPositions folds
' open and closing positions into a PositionTotals. GetMidExchangeRate, GetExchangeRate and
' GetMarginConfiguration fetch rates and configuration through the CBridgeTrader in m_btl, and
' parent account updates are re-raised with this account as their source.
Imports BridgeTraderInterfaces
Imports IxroLor

Partial Public Class CBTAccount
	Implements IBTAccount

	''' <summary>
	''' Overridable hook that receives margin scenario rows; the base version does nothing.
	''' </summary>
	Protected Overridable Sub OnMarginCalculated(ByVal mgnData As MarginScenarioDataRowCollection)

	End Sub
	Partial Private Class CBTAccountBalanceInfo
		Implements IBTAccountBalanceInfo

		Private ReadOnly m_Top As IBridgeTrader
		Private ReadOnly m_Positions As New List(Of IBTPosition)
		Private ReadOnly m_Products As New HashSet(Of String)
		Private ReadOnly m_CurrentValues As New Dictionary(Of String, Double)
		''' <summary>
		''' Holds the unadjusted end balance, not an excess; EndBalance adds the rounded
		''' BalanceAdjustment to it.
		''' </summary>
		Private ReadOnly m_CashExcess As Double = 0
		Private ReadOnly m_InitialMargin As Double = 0
		Private ReadOnly m_roundDigits As Integer
		Private ReadOnly m_fraction As Double
		Private _MarginAdjustment As Double = 0
		Private _BalanceAdjustment As Double = 0
		Private _LiquidityAdjustment As Double = 0
		Private _AccountNumber As String
		Private _CreditLine As Double = 0
		Private _Multiplier As Double = 0
		Private _BaseCurrency As String
		Public Sub New(ByVal top As IBridgeTrader, ByVal act As String)
			Me.New(top, Nothing, act, Nothing)
		End Sub
		Public Sub New(ByVal top As IBridgeTrader, ByVal positions As IEnumerable(Of IBTPosition), ByVal stats As PositionStats)
			Me.New(top, positions, Nothing, stats)
		End Sub
		''' <summary>
		''' The account number comes from act if it is non-empty, otherwise from top.UserID. If
		''' there are positions, the first one overrides both the account number and the base
		''' currency. Every item must implement IBTOpenPosition, and top must be a CBridgeTrader.
		''' </summary>
		Private Sub New(ByVal top As IBridgeTrader, ByVal positions As IEnumerable(Of IBTPosition), ByVal act As String, ByVal stats As PositionStats)
			m_Top = top
			If Not String.IsNullOrEmpty(act) Then
				Me._AccountNumber = act
			Else
				Me._AccountNumber = top.UserID
			End If
			Me._BaseCurrency = top.BaseCurrency
			m_fraction = top.MarginPercentMaintenance
			If stats IsNot Nothing Then
				Me._CreditLine = stats.CreditLine
				m_CashExcess = stats.EndBalance
				m_InitialMargin = stats.TotalInitialMargin
				Me._Multiplier = stats.Multiplier
			End If
			If positions IsNot Nothing AndAlso positions.Any Then
				Dim f As Boolean = False
				For Each pos As IBTOpenPosition In positions
					m_Positions.Add(pos)
					m_Products.Add(pos.Product)
					' The flag limits the override to the first position; later positions only add
					' to the lists.
					If Not f Then
						Me._AccountNumber = pos.AccountNumber
						Me._BaseCurrency = pos.BaseCurrency
						f = True
					End If
				Next
			End If
			' Runs last so the rounding digits match the base currency after any override by a
			' position.
			m_roundDigits = DirectCast(top, CBridgeTrader).GetCurrencyDecimals(BaseCurrency)
		End Sub
		''' <summary>
		''' The position list and product set are shared by reference, not copied, and
		''' m_CurrentValues starts empty. Because m_CashExcess takes other.EndBalance, the other's
		''' rounded balance adjustment is baked in, so a new BalanceAdjustment stacks on it.
		''' m_InitialMargin copies the raw base, so a new MarginAdjustment replaces the old one.
		''' </summary>
		Private Sub New(ByVal other As CBTAccountBalanceInfo)
			m_Top = other.m_Top
			m_Positions = other.m_Positions
			m_Products = other.m_Products
			Me._AccountNumber = other.AccountNumber
			Me._BaseCurrency = other.BaseCurrency
			m_roundDigits = other.m_roundDigits
			m_fraction = other.m_fraction
			Me._CreditLine = other.CreditLine
			m_CashExcess = other.EndBalance
			m_InitialMargin = other.m_InitialMargin
			Me._Multiplier = other.Multiplier
		End Sub
		''' <summary>
		''' Returns a new snapshot and leaves this one unchanged. For example, with a base balance
		''' of 1000 and a balanceAdjustment of 12.347 at 2 digits, EndBalance is 1012.35. The
		''' entries of curValues are copied one by one, so the caller's dictionary is not kept.
		''' </summary>
		Friend Function CopyUpdatedWith(ByVal balanceAdjustment As Double, ByVal liquidityAdjustment As Double, ByVal marginAdjustment As Double, ByVal curValues As Dictionary(Of String, Double)) As IBTAccountBalanceInfo
			Dim r As New CBTAccountBalanceInfo(Me) With {._BalanceAdjustment = balanceAdjustment,
										._LiquidityAdjustment = liquidityAdjustment,
										._MarginAdjustment = marginAdjustment}
			If curValues IsNot Nothing Then
				For Each e As KeyValuePair(Of String, Double) In curValues
					r.m_CurrentValues.Item(e.Key) = e.Value
				Next
			End If
			Return r

		End Function
		Public ReadOnly Property CashExcess As Double Implements IBTAccountBalanceInfo.CashExcess
			Get
				' Example: with EndBalance 1012.35 and InitialMargin 300, the result is 712.35.
				Return Round(Me.EndBalance - Me.InitialMargin, m_roundDigits)
			End Get
		End Property
		Public ReadOnly Property CreditLine As Double Implements IBTAccountBalanceInfo.CreditLine
			Get
				Return _CreditLine
			End Get
		End Property
		Public ReadOnly Property EndBalance As Double Implements IBTAccountBalanceInfo.EndBalance
			Get
				Return m_CashExcess + Round(Me.BalanceAdjustment, m_roundDigits)
			End Get
		End Property
		Public ReadOnly Property InitialMargin As Double Implements IBTAccountBalanceInfo.InitialMargin
			Get
				' Clamped at zero: a base of 300 with a MarginAdjustment of -400 gives 0, not
				' -100.
				Return Math.Max(0, m_InitialMargin + Me.MarginAdjustment)
			End Get
		End Property

		Public Function ContainsProduct(ByVal Product As String) As Boolean Implements IBTAccountBalanceInfo.ContainsProduct
			Return m_Products.Contains(Product)
		End Function

		Public ReadOnly Property AccountNumber As String Implements IBTAccountBalanceInfo.AccountNumber
			Get
				Return _AccountNumber
			End Get
		End Property


		Public Function GetCurrentLiquidityInfo() As IAccountLiquidityInfo Implements IBTAccountBalanceInfo.GetCurrentLiquidityInfo
			' Each call builds a new liquidity view over this snapshot.
			Return New CBTAccountLiquidityInfo(Me)
		End Function

		Public ReadOnly Property Multiplier As Double Implements IBTAccountBalanceInfo.Multiplier
			Get
				Return _Multiplier
			End Get
		End Property

		Public ReadOnly Property BaseCurrency As String Implements IBTAccountBalanceInfo.BaseCurrency
			Get
				Return _BaseCurrency
			End Get
		End Property

		Public ReadOnly Property MarginAdjustment As Double Implements IBTAccountBalanceInfo.MarginAdjustment
			Get
				Return _MarginAdjustment
			End Get
		End Property

		Public ReadOnly Property BalanceAdjustment As Double Implements IBTAccountBalanceInfo.BalanceAdjustment
			Get
				Return _BalanceAdjustment
			End Get
		End Property

		Public ReadOnly Property LiquidityAdjustment As Double Implements IBTAccountBalanceInfo.LiquidityAdjustment
			Get
				Return _LiquidityAdjustment
			End Get
		End Property
	End Class
	''' <summary>
	''' Copies four figures from a CBTPosition when it is constructed, so later changes to that
	''' position are not seen.
	''' </summary>
	Private Class PositionStats
		Private m_TotalInitialMargin As Double
		Private m_CreditLine As Double
		Private m_Multiplier As Double
		Private m_EndBalance As Double
		Public Sub New(ByVal l As CBTPosition)
			m_TotalInitialMargin = l.TotalInitialMargin
			m_CreditLine = l.CreditLine
			m_Multiplier = l.Multiplier
			m_EndBalance = l.EndBalance
		End Sub
		Public ReadOnly Property TotalInitialMargin() As Double
			Get
				Return m_TotalInitialMargin
			End Get
		End Property
		Public ReadOnly Property CreditLine() As Double
			Get
				Return m_CreditLine
			End Get
		End Property
		Public ReadOnly Property Multiplier() As Double
			Get
				Return m_Multiplier
			End Get
		End Property

		Public ReadOnly Property EndBalance() As Double
			Get
				Return m_EndBalance
			End Get
		End Property
	End Class

	Private Function GetMarginConfiguration(ByVal account As Integer, ByVal product As String) As Double
		' G10 symbols use a different tag and number for the lookup than other symbols.
		Dim symbol As ISymbol = DirectCast(m_btl, CBridgeTrader).Symbol(product), tag As String = "López"
		Dim bpm As Double = 20
		If symbol.IsG10 Then
			tag = "Fgón"
			bpm = 15
		End If
		Return m_btl.RemotingClient.Configuration().GetConfigurationDouble(account, product, "SWT0", tag, bpm)
	End Function


	''' <summary>
	''' Every position must be a CBTOpenPosition and a CBTPosition. An empty sequence yields the
	''' default totals with BuyValue 0.
	''' </summary>
	Private Shared Function SumOpenPositions(ByRef positions As IEnumerable(Of IBTOpenPosition), ByVal BaseCurrency As String) As PositionTotals
		Dim q As PositionTotals = Nothing
		Dim AdjMargin As Double = Nothing, currentAccount As Long = Nothing, openTime As DateTime = #1/1/1000#

		For Each pos As IBTOpenPosition In positions
			Dim qty As Long, fill As CBTPosition
			' A new order sets OpenValue and ClosedValue and pushes openTime to #9/9/9999#. That
			' disables the latest-order tracking below, so the new order's values are the ones
			' kept.
			If DirectCast(pos, CBTOpenPosition).NewOrder Then
				If pos.isSpot Then
					q.OpenValue = pos.RequestedPrice.GetValueOrDefault
				Else
					q.OpenValue = DirectCast(pos, CBTOpenPosition).underlying_spot_price
				End If
				q.ClosedValue = pos.OpenExchangeRate
				openTime = #9/9/9999#
			End If

			qty = pos.Quantity
			' A close counts the quantity left open: closing 3 of 10 gives 7.
			If pos.isClose Then
				qty = DirectCast(pos, CBTPosition).PositionBeingClosed.Quantity - pos.Quantity
			End If

			If pos.isOpen Then
				fill = DirectCast(pos, CBTPosition)
			Else
				fill = DirectCast(DirectCast(pos, CBTPosition).PositionBeingClosed, CBTPosition)
			End If

			If Not pos.isOption Then
				q.NetQuantity += qty
			End If

			If pos.isSpot Then
				q.BuyCount += qty
				' Accumulates quantity times fill, so BuyValue ends as the quantity-weighted
				' average fill. For example, 2 at 100 plus 3 at 110 gives 530 / 5 = 106.
				AdjMargin += qty * fill.Filled
			ElseIf pos.isOption AndAlso pos.isSell Then
				q.SellCount += qty
				q.SellValue += fill.DirectionalSpotValue(fill.Filled, fill.OpenExchangeRate, qty)
			End If

			' Tracks the position whose order date and order number both exceed those seen so far,
			' and takes its rate and price. For options the price is the underlying spot price.
			If openTime < #9/9/9999# And pos.OrderDate > openTime And pos.OrderNumber > currentAccount Then
				openTime = pos.OrderDate
				currentAccount = pos.OrderNumber
				q.ClosedValue = pos.OpenExchangeRate
				If pos.isOption Then
					q.OpenValue = DirectCast(pos, CBTOpenPosition).underlying_spot_price
				Else
					q.OpenValue = pos.Filled
				End If
			End If
		Next

		' The zero check avoids dividing by zero when no spot quantity was summed.
		If q.BuyCount <> 0 Then
			q.BuyValue = AdjMargin / q.BuyCount
		Else
			q.BuyValue = 0
		End If

		Return q
	End Function

	Private Function GetMidExchangeRate(ByVal ccy As String, ByVal BaseCurrency As String) As Double
		Dim pr As IPrices
		' Both a lookup failure and a Nothing result reach the caller as one outer exception that
		' carries the cause as its inner exception.
		Try
			pr = GetExchangeRate(ccy, BaseCurrency)
			If pr Is Nothing Then
				Throw New Exception("HR1")
			End If
		Catch ex As Exception
			Throw New Exception("SPnLdate", ex)
		End Try
		Return pr.PriceData(PriceValueTypes.Mid)
	End Function

	''' <summary>
	''' Overridable, so a derived class can supply rates. The base version queries the connector at
	''' the server's current time.
	''' </summary>
	Protected Overridable Function GetExchangeRate(ByVal Product As String, ByVal BaseCurrency As String) As IxroLor.IPrices
		Return DirectCast(m_btl, CBridgeTrader).BTConnector.GetExchangeRate(Product, BaseCurrency, m_btl.ServerDateTime())
	End Function

	Private Sub ParentAccount_Update(ByVal s As BridgeTraderInterfaces.accountUpdateEventArgs) Handles m_parentAcct.Update
		' The shared event args are changed before OnUpdate, so subscribers see this account as
		' the source.
		s.Account = Me
		OnUpdate(s)
	End Sub
End Class
