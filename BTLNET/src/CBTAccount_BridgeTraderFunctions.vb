' Builds an account's risk summary as an XML node and derives the margin figures it reports from
' filled spot and option positions. The balance-info export calls GetCurrentLiquidityInfo, casts
' the result to the nested liquidity class, and uses its deficit check, net liquidity and the
' credit line to choose a call-margin status code. The liquidity constructor totals day cash P/L
' and option value on top of end balance plus liquidity adjustment, rounds them, and then sets
' margin percent, utilization and two deficit flags. NaN marks a figure that could not be
' computed, and every value derived from it is then skipped or left at its default. The file also
' holds a two-part equality key, XML result wrappers that start with empty row lists, and an
' account data holder that indexes positions several ways.
#Region "Option Statements"

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region "Imports Statements"

Imports MelneVio

Imports ElsymLogger
Imports System.Xml
Imports System.Xml.Serialization

Imports BridgeTraderInterfaces

#End Region

Partial Public Class CBTAccount

    Implements IBTAccount

#Region "Classes and Structures"

    Partial Private Class CBTAccountBalanceInfo
        Implements IBTAccountBalanceInfo


#Region "Overridden Methods"

        ''' <summary>
        ''' Status starts at 1 and becomes 16 when a margin deficit coincides with a positive
        ''' MarginAdjustment. Otherwise it becomes 15 when a non-negative credit line cannot cover a
        ''' negative end balance. The rejection test takes precedence, so 15 is never reported
        ''' together with 16.
        ''' </summary>
        Private Function IBTAccountBalanceInfo_ExportXMLNode(xmlDoc As XmlDocument) As XmlNode Implements IBTAccountBalanceInfo.ExportXMLNode

            Dim summaryNode As XmlNode
            Dim adjustmentNode As XmlNode
            Dim liquidityInfo As IAccountLiquidityInfo
            Dim initialMarginAfterDeposit As Double
            Dim marginAdjustmentAfterDeposit As Double
            Dim creditLineValue As Double
            Dim endingBalance As Double
            Dim netLiquidity As Double
            Dim initialMarginRatio As Double
            Dim callMarginStatus As Integer
            Dim rejectDeposit As Boolean

            initialMarginAfterDeposit = InitialMargin
            ' With InitialMargin 1000 and MarginAdjustment 200, this gives 800, and the test below
            ' then sees 1000 > 800. In effect, that test is true exactly when MarginAdjustment is
            ' positive.
            marginAdjustmentAfterDeposit = initialMarginAfterDeposit - MarginAdjustment
            creditLineValue = CreditLine
            endingBalance = EndBalance

            liquidityInfo = GetCurrentLiquidityInfo()

            callMarginStatus = 1
            rejectDeposit = False

            ' The cast throws InvalidCastException unless GetCurrentLiquidityInfo returns this
            ' nested class, because the deficit check exists only here and not on the interface.
            If CType(liquidityInfo, CBTAccountLiquidityInfo).IsInMarginDeficit(creditLineValue, initialMarginAfterDeposit) Then

                If initialMarginAfterDeposit > marginAdjustmentAfterDeposit Then

                    rejectDeposit = True

                End If

            End If

            If rejectDeposit Then

                callMarginStatus = 16

            Else

                ' A negative credit line skips the coverage test. EndBalance -500 with CreditLine
                ' 300 gives -200, so the status becomes 15.
                If creditLineValue >= 0.0 Then

                    If endingBalance + creditLineValue < 0.0 Then

                        callMarginStatus = 15

                    End If

                End If

            End If

            summaryNode = XMLCreateNodeElement(xmlDoc, "TbRiskAccountSummary")
            XMLCreateAttribute(xmlDoc, summaryNode, "AccountNumber", AccountNumber)
            XMLCreateAttribute(xmlDoc, summaryNode, "MarginAdjustment", marginAdjustmentAfterDeposit)
            XMLCreateAttribute(xmlDoc, summaryNode, "InitialMargin", initialMarginAfterDeposit)
            XMLCreateAttribute(xmlDoc, summaryNode, "CreditLine", creditLineValue)
            XMLCreateAttribute(xmlDoc, summaryNode, "EndBalance", endingBalance)

            ' A negative credit line counts as zero here. A NaN net liquidity stays NaN after the
            ' addition and is caught just below.
            netLiquidity = liquidityInfo.NetLiquidity + Math.Max(creditLineValue, 0.0)

            initialMarginRatio = 0.0

            ' When net liquidity is NaN, the NetLiquidity attribute is omitted and the ratio stays
            ' 0.
            If Double.IsNaN(netLiquidity) Then
            Else

                XMLCreateAttribute(xmlDoc, summaryNode, "NetLiquidity", netLiquidity)

                ' A zero initial margin leaves the ratio at 0 rather than letting the Double
                ' division produce Infinity or NaN.
                If initialMarginAfterDeposit = 0.0 Then
                Else

                    initialMarginRatio = netLiquidity / initialMarginAfterDeposit

                End If

            End If

            ' The ratio is written as a percentage string formatted with the current culture. Net
            ' liquidity 1500 over initial margin 1000 is written as "150".
            XMLCreateAttribute(xmlDoc, summaryNode, "InitialMarginRatio", $"{initialMarginRatio * 100.0}")
            XMLCreateAttribute(xmlDoc, summaryNode, "CallMarginStatus", callMarginStatus)

            ' Each entry in m_CurrentValues becomes one LiquidityAdjustment child. Its key is
            ' resolved to a symbol ID, so a key with no matching symbol would fail inside Symbol.
            If m_CurrentValues.Count > 0 Then

                For Each liquidityAdjustment As KeyValuePair(Of String, Double) In m_CurrentValues

                    adjustmentNode = XMLCreateNodeElement(xmlDoc, "LiquidityAdjustment")
                    XMLCreateAttribute(xmlDoc, adjustmentNode, "SymbolID", CType(m_Top, CBridgeTrader).Symbol(liquidityAdjustment.Key).ID)
                    XMLCreateAttribute(xmlDoc, adjustmentNode, "Adjustment", liquidityAdjustment.Value)
                    summaryNode.AppendChild(adjustmentNode)

                Next

            End If

            Return summaryNode

        End Function

#End Region

        Private Class CBTAccountLiquidityInfo
            Implements IAccountLiquidityInfo

            ''' <summary>
            ''' Sentinel margin percent used when no percent applies. Comparisons use &gt;= so any
            ''' value at or above it counts as unlimited leverage.
            ''' </summary>
            Private Const INFINITE_LEVERAGE_SURROGATE_VALUE As Double = 9999999999.0

            Private _dayCashPNL As Double
            Private _optionValue As Double
            Private _netLiquidity As Double
            Private _marginPercentApplicable As Boolean
            Private _marginPercent As Double
            Private _marginUtilizationPercent As Double
            Private _inMarginDeficit As Boolean
            Private _inMaintMarginDeficit As Boolean

            ''' <summary>
            ''' Each field starts at a neutral default, then is overwritten only when its inputs
            ''' were computed without error.
            ''' </summary>
            Public Sub New(accountBalanceInfo As IBTAccountBalanceInfo)

                Dim balanceInfo As CBTAccountBalanceInfo

                Dim dayCashPnLTotal As Double
                Dim optionValueTotal As Double
                Dim netLiquidityTotal As Double
                Dim openPosition As IBTOpenPosition
                Dim tempDouble As Double
                Dim rounding As Integer
                Dim creditLine As Double
                Dim initialMargin As Double
                Dim success As Boolean
                Dim optionSuccess As Boolean

                balanceInfo = CType(accountBalanceInfo, CBTAccountBalanceInfo)

                dayCashPnLTotal = 0.0
                optionValueTotal = 0.0
                ' Net liquidity starts from end balance plus liquidity adjustment, and each filled
                ' position's contribution is added below.
                netLiquidityTotal = accountBalanceInfo.EndBalance + accountBalanceInfo.LiquidityAdjustment

                _dayCashPNL = 0.0
                _optionValue = 0.0
                _netLiquidity = 0.0
                _marginPercentApplicable = False
                _marginPercent = INFINITE_LEVERAGE_SURROGATE_VALUE
                _marginUtilizationPercent = 0.0
                _inMarginDeficit = False
                _inMaintMarginDeficit = False

                success = True
                optionSuccess = True
                ' Only filled positions count. Spot positions add DayCashPnL, option positions add
                ' Value, and any other kind adds nothing. Every filled position is cast to
                ' IBTOpenPosition, including the ones that add nothing.
                For Each position As IBTPosition In balanceInfo.m_Positions.Where(Function(x As IBTPosition) x.isFilled)

                    openPosition = CType(position, IBTOpenPosition)

                    If position.isSpot Then
                        ' After the first spot failure, the remaining spot positions are skipped.
                        ' The NaN already stored in the fields then blocks the rounded totals from
                        ' replacing it.
                        If success Then
                            Try

                                tempDouble = openPosition.DayCashPnL
                                dayCashPnLTotal += tempDouble
                                netLiquidityTotal += tempDouble

                            Catch ex As Exception

                                CType(balanceInfo.m_Top, CBridgeTrader).LogException("Error calculating day cash P/L in CBTAccount_BridgeTraderFunctions.vb", ex, LogLevel.Error)

                                success = False
                                _dayCashPNL = Double.NaN
                                _netLiquidity = Double.NaN

                            End Try
                        End If

                    ElseIf position.isOption Then
                        ' Option failures are tracked separately, so a spot error does not stop
                        ' option values from being summed, and the reverse also holds.
                        If optionSuccess Then
                            Try

                                tempDouble = openPosition.Value
                                optionValueTotal += tempDouble
                                netLiquidityTotal += tempDouble

                            Catch ex As Exception

                                CType(balanceInfo.m_Top, CBridgeTrader).LogException("Error calculating option value in CBTAccount_BridgeTraderFunctions.vb", ex, LogLevel.Error)

                                optionSuccess = False
                                _optionValue = Double.NaN
                                _netLiquidity = Double.NaN

                            End Try
                        End If
                    End If
                Next

                rounding = balanceInfo.m_roundDigits

                ' These checks read the fields through their properties, which can only be NaN
                ' here if a catch block set them.
                If Double.IsNaN(DayCashPNL) Then
                Else
                    _dayCashPNL = modBridgeTraderHelper.Round(dayCashPnLTotal, rounding)
                End If

                If Double.IsNaN(OptionValue) Then

                Else
                    _optionValue = modBridgeTraderHelper.Round(optionValueTotal, rounding)
                End If

                ' With NaN net liquidity, the margin fields keep their defaults: the sentinel
                ' percent, 0 utilization, and both deficit flags False.
                If Double.IsNaN(NetLiquidity) Then

                Else

                    _netLiquidity = modBridgeTraderHelper.Round(netLiquidityTotal, rounding)

                    initialMargin = accountBalanceInfo.InitialMargin
                    creditLine = accountBalanceInfo.CreditLine

                    ' The percent applies only when the credit line is non-negative and initial
                    ' margin is positive, which also keeps the division nonzero.
                    If IsMarginPercentApplicable(creditLine, initialMargin) Then

                        _marginPercentApplicable = True
                        _marginPercent = CalculateMarginPercent(creditLine, initialMargin)

                    End If

                    ' Utilization is the reciprocal of the margin ratio. A ratio of 2.0 gives 0.5,
                    ' and the sentinel gives 0.
                    If MarginPercent >= INFINITE_LEVERAGE_SURROGATE_VALUE Then
                        _marginUtilizationPercent = 0.0
                    Else
                        ' A zero ratio leaves utilization at 0 instead of dividing by zero.
                        If MarginPercent = 0.0 Then
                        Else

                            _marginUtilizationPercent = 1.0 / MarginPercent

                        End If
                    End If

                    If IsBelowThreshold(MarginPercent, 100.0) Then

                        _inMarginDeficit = True

                    End If

                    ' m_fraction is in percent units because IsBelowThreshold divides it by 100.
                    ' For example, 25 flags ratios below 0.25.
                    If IsBelowThreshold(MarginPercent, balanceInfo.m_fraction) Then

                        _inMaintMarginDeficit = True

                    End If

                End If

            End Sub

            Private ReadOnly Property DayCashPNL As Double Implements IAccountLiquidityInfo.DayCashPNL
                Get

                    Return _dayCashPNL

                End Get
            End Property
            Private ReadOnly Property OptionValue As Double Implements IAccountLiquidityInfo.OptionValue
                Get

                    Return _optionValue

                End Get
            End Property
            Private ReadOnly Property NetLiquidity As Double Implements IAccountLiquidityInfo.NetLiquidity
                Get

                    Return _netLiquidity

                End Get
            End Property
            Private ReadOnly Property MarginPercentApplicable As Boolean Implements IAccountLiquidityInfo.MarginPercentApplicable
                Get

                    Return _marginPercentApplicable

                End Get
            End Property
            Private ReadOnly Property MarginPercent As Double Implements IAccountLiquidityInfo.MarginPercent
                Get

                    Return _marginPercent

                End Get
            End Property
            Private ReadOnly Property MarginUtilizationPercent As Double Implements IAccountLiquidityInfo.MarginUtilizationPercent
                Get

                    Return _marginUtilizationPercent

                End Get
            End Property
            Private ReadOnly Property InMarginDeficit As Boolean Implements IAccountLiquidityInfo.InMarginDeficit
                Get

                    Return _inMarginDeficit

                End Get
            End Property
            Private ReadOnly Property InMaintMarginDeficit As Boolean Implements IAccountLiquidityInfo.InMaintMarginDeficit
                Get

                    Return _inMaintMarginDeficit

                End Get
            End Property

#Region "Public Methods"

            ''' <summary>
            ''' Recomputes the deficit test for a proposed constraint and initial margin without
            ''' changing stored state. NaN net liquidity answers False. An inapplicable pair keeps
            ''' the sentinel, which is never below 1.0, so it also answers False.
            ''' </summary>
            Default Public ReadOnly Property IsInMarginDeficit(constraint As Double,
                                                               newInitialMargin As Double) As Boolean
                Get

                    Dim result As Boolean
                    Dim newMarginPercent As Double

                    If Double.IsNaN(NetLiquidity) Then
                        result = False
                    Else

                        newMarginPercent = INFINITE_LEVERAGE_SURROGATE_VALUE

                        If IsMarginPercentApplicable(constraint, newInitialMargin) Then

                            newMarginPercent = CalculateMarginPercent(constraint, newInitialMargin)

                        End If

                        result = IsBelowThreshold(newMarginPercent, 100.0)

                    End If

                    Return result

                End Get
            End Property

#End Region

#Region "Private Methods"

            ''' <summary>
            ''' Adds the constraint to net liquidity before dividing. Callers check applicability
            ''' first, so the divisor is positive. A NaN net liquidity makes the result NaN.
            ''' </summary>
            Private Function CalculateMarginPercent(constraint As Double,
                                                    newInitialMargin As Double) As Double

                Return (NetLiquidity + constraint) / newInitialMargin

            End Function
            Private Shared Function IsMarginPercentApplicable(constraint As Double,
                                                              newInitialMargin As Double) As Boolean

                ' A NaN argument fails either comparison, so the percent is treated as not
                ' applicable.
                If constraint >= 0.0 And newInitialMargin > 0.0 Then

                    Return True

                Else

                    Return False

                End If

            End Function
            ''' <summary>
            ''' The threshold is given in percent and the value as a ratio. For c = 0.99 and the
            ''' default 100, the result is True.
            ''' </summary>
            Private Shared Function IsBelowThreshold(c As Double,
                                                     Optional threshold As Double = 100.0) As Boolean

                Return c < threshold / 100.0

            End Function

#End Region

        End Class

    End Class

#Region "XML Classes"

    <XmlRoot("queryresults")>
    Partial Public Class XmlOpenPositions

        ''' <summary>
        ''' Rows starts as an empty list so it is never Nothing, even when no rows are added.
        ''' </summary>
        Public Sub New()

            Rows = New List(Of CBTOpenPosition)()

        End Sub

    End Class

    <XmlRoot("queryresults")>
    Partial Public Class XmlPositions

        ''' <summary>
        ''' Rows starts as an empty list so it is never Nothing, even when no rows are added.
        ''' </summary>
        Public Sub New()

            Rows = New List(Of CBTPosition)()

        End Sub

    End Class

#End Region

    ''' <summary>
    ''' Equality key made of an account number and a products ID, used as the key of the liquidity
    ''' adjustments dictionary.
    ''' </summary>
    Private Class CBTCompoundKey
        Implements IEquatable(Of CBTCompoundKey)

        Public ReadOnly AccountNumber As String
        Public ReadOnly ProductsID As String

        Public Sub New(pAccountNumber As String,
                       pProductsID As String)

            AccountNumber = pAccountNumber
            ProductsID = pProductsID

        End Sub

#Region "Overridden Methods"

        Public Overrides Function Equals(obj As Object) As Boolean

            Return IEquatable_Equals(TryCast(obj, CBTCompoundKey))

        End Function
        ''' <summary>
        ''' Two keys are equal when both parts compare equal as strings. A Nothing argument,
        ''' including a failed cast from Equals, answers False.
        ''' </summary>
        Private Function IEquatable_Equals(other As CBTCompoundKey) As Boolean Implements IEquatable(Of CBTCompoundKey).Equals

            If other Is Nothing Then

                Return False

            ElseIf ReferenceEquals(Me, other) Then

                Return True

            ElseIf AccountNumber <> other.AccountNumber Then

                Return False

            ElseIf ProductsID <> other.ProductsID Then

                Return False

            Else

                Return True

            End If

        End Function
        ''' <summary>
        ''' Uses Long arithmetic to combine the two string hashes, then narrows the result to
        ''' Integer with the shared helper. If a part is Nothing, its exception is swallowed and the
        ''' hash keeps whatever was accumulated before it, so a Nothing AccountNumber leaves 17.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer

            Dim hashCode As Long = 17

            Try

                hashCode = hashCode * 23 + AccountNumber.GetHashCode()
                hashCode = hashCode * 23 + ProductsID.GetHashCode()

            Catch ex As Exception
            End Try

            Return MelneVio.modSharedFunctions.LongToIntegerNoOverflow(hashCode)

        End Function

#End Region

    End Class

    Partial Private Class CBTAccountData

        Private _bridgeTrader As IBridgeTrader
        ''' <summary>
        ''' Positions are held both by ID and as lists, with separate collections for open and
        ''' closed positions.
        ''' </summary>
        Private _positionsByID As Dictionary(Of Long, IBTPosition)
        Private _positions As List(Of IBTPosition)
        Private _closedPositions As List(Of IBTPosition)
        Private _openPositionsByID As Dictionary(Of Long, IBTOpenPosition)
        Private _openPositions As List(Of IBTOpenPosition)
        ''' <summary>
        ''' Per-symbol lists and per-key counts are held alongside the ID indexes above.
        ''' </summary>
        Private _positionsBySymbol As Dictionary(Of String, List(Of IBTPosition))
        Private _closedPositionsBySymbol As Dictionary(Of String, List(Of IBTPosition))
        Private _positionCounts As Dictionary(Of String, Integer)
        Private _openPositionCounts As Dictionary(Of String, Integer)
        Private _closedPositionCounts As Dictionary(Of String, Integer)
        Private _symbolInfos As Dictionary(Of String, CBTAccount.PositionStats)
        Private _accountNumbers As HashSet(Of String)
        Private _symbols As HashSet(Of String)
        ''' <summary>
        ''' Liquidity adjustments are looked up by the account and products ID pair through
        ''' CBTCompoundKey's equality and hash.
        ''' </summary>
        Private _liquidityAdjustments As Dictionary(Of CBTCompoundKey, Double)
        Private _balanceInfos As Dictionary(Of String, IBTAccountBalanceInfo)
        Private _key As String
        Public ReadOnly SyncRoot As Object

    End Class

#End Region

End Class
