' Account lookups, position summaries and balance estimates are answered here from the shared
' open-positions container. Most members read OpenPositionsContainer, return Nothing or an empty
' collection when it is absent, and otherwise hold its SyncRoot lock for the whole scan. This
' keeps the position, product and currency lists from changing mid-iteration. The
' EstimatedBalanceInfo overloads fill in defaults and all end in CalculateEstimatedBalanceInfo.
Option Strict Off
Option Explicit On

Imports BridgeTraderInterfaces

Partial Public Class CBTAccount
	Implements IBTAccount
	
	''' <summary>
	''' Declared Private, so it is reachable only through the IBTAccount.Update interface member.
	''' </summary>
	Private Event Update As AccountUpdateHandler Implements IBTAccount.Update
	
	''' <summary>
	''' Returns the first position from GetPositions whose number matches and whose isOpen is true,
	''' or Nothing. With Option Strict Off and a non-short-circuit And, both conditions are
	''' evaluated for every position.
	''' </summary>
	Private Function OpenPositionByPositionNumber(ByVal PositionNumber As Long) As IBTOpenPosition Implements IBTAccount.OpenPositionByPositionNumber
		Dim pos As IBTOpenPosition
		Dim rtn As IBTOpenPosition
		Dim container As CBTAccountPositionsCollection
		rtn = Nothing
		container = OpenPositionsContainer
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				For Each pos In container.GetPositions()
					If pos.PositionNumber = PositionNumber And pos.isOpen Then
						rtn = pos
						Exit For
					End If
				Next
			End SyncLock
		End If
		
		OpenPositionByPositionNumber = rtn
	End Function
	
	''' <summary>
	''' Returns a new ArrayList built from GetOpens while the lock is held, so callers can enumerate
	''' it after the lock is released. Unlike the summary methods, it returns Nothing rather than an
	''' empty list when there is no container.
	''' </summary>
	Private Function IBTAccount_GroupPositions() As ArrayList Implements IBTAccount.GroupPositions
		Dim rtn As ArrayList
		Dim container As CBTAccountPositionsCollection
		container = OpenPositionsContainer
		
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				rtn = New ArrayList(container.GetOpens())
			End SyncLock
		Else
			rtn = Nothing
		End If
		
		Return rtn
	End Function
	
	''' <summary>
	''' Matches on both group order number and account number. It scans GetPositions without
	''' checking isOpen, so a position that is no longer open can still be returned.
	''' </summary>
	Private Function OpenPositionByGroupOrderNumber(ByVal GroupOrderNumber As Long, ByVal AccountNumber As String) As IBTOpenPosition Implements IBTAccount.OpenPositionByGroupOrderNumber
		Dim pos As IBTOpenPosition
		Dim rtn As IBTOpenPosition
		Dim container As CBTAccountPositionsCollection
		rtn = Nothing
		container = OpenPositionsContainer
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				For Each pos In container.GetPositions()
					If pos.GroupOrderNumber = GroupOrderNumber And pos.AccountNumber = AccountNumber Then
						rtn = pos
						Exit For
					End If
				Next
			End SyncLock
		End If
		OpenPositionByGroupOrderNumber = rtn
	End Function
	
	''' <summary>
	''' Builds a map from product ID to that product's custom-group summaries. Each custom group
	''' becomes a CBTAccountProductSummary filtered by txnType, putOrCall and book. Only groups
	''' whose TotalQuantity is above zero are kept. For example, a product with two custom groups
	''' totalling 5 and 0 gets a one-item list. A product with no positive group gets no key at all.
	''' </summary>
	Private Function CustomSummaries(ByVal txnType As BridgeTraderTxnTypes, ByVal putOrCall As Nullable(Of BridgeTraderOptionType), ByVal book As Nullable(Of BridgeTraderBookType)) As System.Collections.Generic.Dictionary(Of String, List(Of IBTAccountProductSummary)) Implements IBTAccount.CustomSummaries
		Dim ProductID As String
		Dim CustomIDs As Dictionary(Of String, List(Of IBTPosition))
		Dim CustomID As KeyValuePair(Of String, List(Of IBTPosition))
		Dim Summary As IBTAccountProductSummary
		Dim customGroupPositions As List(Of IBTPosition)
		Dim container As CBTAccountPositionsCollection
		
		Dim rtn As New Dictionary(Of String, List(Of IBTAccountProductSummary))
		container = Me.OpenPositionsContainer
		
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				For Each ProductID In container.Products()
					CustomIDs = Nothing
					' Any exception from CustomPositionGroups is treated as the product having no
					' custom groups, so one bad product does not stop the others.
					Try
						CustomIDs = CustomPositionGroups(ProductID)
					Catch ex As Exception
						CustomIDs = Nothing
					End Try
					If Not CustomIDs Is Nothing Then
						If CustomIDs.Count > 0 Then
							For Each CustomID In CustomIDs
								customGroupPositions = CustomID.Value
								Summary = New CBTAccountProductSummary(customGroupPositions, CustomID.Key, ProductID, txnType, putOrCall, book)
								If Summary.TotalQuantity > 0 Then
									modBridgeTraderHelper.AddToCollection(rtn, ProductID, Summary)
								End If
							Next
						End If
					End If
				Next
			End SyncLock
		End If
		
		Return rtn
	End Function
	
	''' <summary>
	''' Concatenates, in OptionProducts order, the per-product lists from IBTAccount_OptionSummary.
	''' That method must return a list rather than Nothing, because Count is read directly. Empty
	''' lists are skipped.
	''' </summary>
	Private Function OptionSummaries() As System.Collections.Generic.List(Of IBTAccountProductSummary) Implements IBTAccount.OptionSummaries
		Dim optionProductIDs As IEnumerator(Of String)
		Dim productID As String
		Dim summaries As List(Of IBTAccountProductSummary)
		Dim rtn As New List(Of IBTAccountProductSummary)
		If Not Me.OpenPositionsContainer Is Nothing Then
			SyncLock Me.OpenPositionsContainer.SyncRoot
				optionProductIDs = Me.OpenPositionsContainer.OptionProducts().GetEnumerator
				While optionProductIDs.MoveNext
					productID = optionProductIDs.Current
					summaries = Me.IBTAccount_OptionSummary(productID)
					If summaries.Count > 0 Then
						rtn.AddRange(summaries)
					End If
				End While
			End SyncLock
		End If
		
		Return rtn
	End Function
	
	''' <summary>
	''' Same pattern as OptionSummaries, but over SpotProducts and IBTAccount_SpotSummary.
	''' </summary>
	Private Function SpotSummaries() As System.Collections.Generic.List(Of IBTAccountProductSummary) Implements IBTAccount.SpotSummaries
		Dim container As CBTAccountPositionsCollection
		Dim spotProductIDs As IEnumerator(Of String)
		Dim productID As String
		Dim summaries As List(Of IBTAccountProductSummary)
		Dim rtn As New List(Of IBTAccountProductSummary)
		container = Me.OpenPositionsContainer
		If Not container Is Nothing Then
			SyncLock Me.OpenPositionsContainer.SyncRoot
				spotProductIDs = Me.OpenPositionsContainer.SpotProducts().GetEnumerator
				While spotProductIDs.MoveNext
					productID = spotProductIDs.Current
					summaries = Me.IBTAccount_SpotSummary(productID)
					If summaries.Count > 0 Then
						rtn.AddRange(summaries)
					End If
				End While
			End SyncLock
		End If
		
		Return rtn
	End Function
	
	''' <summary>
	''' Produces one Balance entry per code in CurrencyCodeList, in list order. The result is an
	''' empty ArrayList when there is no container.
	''' </summary>
	Private Function Balances() As System.Collections.ArrayList Implements IBTAccount.Balances
		Dim rtn As New ArrayList
		Dim currencyCode As String
		Dim container As CBTAccountPositionsCollection
		container = Me.OpenPositionsContainer
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				For Each currencyCode In container.CurrencyCodeList
					rtn.Add(container.Balance(currencyCode))
				Next
			End SyncLock
		End If
		
		Return rtn
	End Function
	
	''' <summary>
	''' Searches only GetOpens and returns the first position with the given group order number, or
	''' Nothing.
	''' </summary>
	Private Function GroupOpenPosition(ByVal GroupOrderNumber As Long) As IBTOpenPosition Implements IBTAccount.GroupOpenPosition
		Dim pos As IBTOpenPosition
		Dim rtn As IBTOpenPosition
		Dim container As CBTAccountPositionsCollection
		rtn = Nothing
		container = OpenPositionsContainer
		If Not container Is Nothing Then
			SyncLock container.SyncRoot
				For Each pos In container.GetOpens()
					If pos.GroupOrderNumber = GroupOrderNumber Then
						rtn = pos
						Exit For
					End If
				Next
			End SyncLock
		End If
		
		GroupOpenPosition = rtn
	End Function
	
	''' <summary>
	''' The overloads chain downward: this one sets IsolateToNewOrders to False, and the next
	''' supplies an empty currency filter and no spot-price override.
	''' </summary>
	Private Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As ArrayList) As IBTAccountBalanceInfo Implements IBTAccount.EstimatedBalanceInfo
		Return EstimatedBalanceInfo(AccountNumber, NewOrders, False)
	End Function
	
	Private Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As System.Collections.ArrayList, ByVal IsolateToNewOrders As Boolean) As IBTAccountBalanceInfo Implements IBTAccount.EstimatedBalanceInfo
		Return EstimatedBalanceInfo(AccountNumber, NewOrders, IsolateToNewOrders, "", Nothing)
	End Function
	
	Private Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As System.Collections.ArrayList, ByVal IsolateToNewOrders As Boolean, ByVal OverrideSpotPrice As Object) As IBTAccountBalanceInfo Implements IBTAccount.EstimatedBalanceInfo
		Return EstimatedBalanceInfo(AccountNumber, NewOrders, IsolateToNewOrders, "", OverrideSpotPrice)
	End Function
	
	''' <summary>
	''' The only overload that passes a session ID. It calls CalculateEstimatedBalanceInfo directly
	''' with the same defaults.
	''' </summary>
	Protected Function EstimatedBalanceInfo(ByVal SessionID As String, ByVal AccountNumber As String, ByVal NewOrders As ArrayList) As IBTAccountBalanceInfo
		Return CalculateEstimatedBalanceInfo(SessionID, AccountNumber, NewOrders, False, "", Nothing)
	End Function
	
	''' <summary>
	''' The public entry point used by the interface overloads. It passes an empty session ID.
	''' </summary>
	Public Function EstimatedBalanceInfo(ByVal AccountNumber As String, ByVal NewOrders As System.Collections.ArrayList, ByVal IsolateToNewOrders As Boolean, ByVal IsolateToExistingOrdersCurrency As String, ByVal OverrideSpotPrice As Object) As IBTAccountBalanceInfo
		Return CalculateEstimatedBalanceInfo("", AccountNumber, NewOrders, IsolateToNewOrders, IsolateToExistingOrdersCurrency, OverrideSpotPrice)
	End Function
	
End Class
