' Models one trade record, either an opening or a closing order for a spot, option or forward
' instrument. The record is either loaded through XmlSerializer into raw text fields or built in
' memory by ImportOpenOrderCore or ImportCloseOrder. The is* and enum properties decode those text
' fields (openind, txn_type, buyInd, processedind, trade_type), and those flags then choose the
' branches of the money calculations. NewOrder splits the behaviour. When it is set, Cost, Fees
' and PositionValue are worked out live from account and product configuration read through BTL's
' remoting client; otherwise the stored figures are returned. BTL must be assigned before Cost,
' Fees, CashRoundingLength or PnL are read, because both the configuration and the rounding
' precision come from it.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports BridgeTraderInterfaces

<Serializable()> Partial Public Class CBTPosition : Implements IBTPosition

    ''' <summary>
    ''' A new instance starts as a stored record with no commission override, and with empty
    ''' liquidity provider name and order ID, so a fresh object reports BBook from Book.
    ''' </summary>
    Public Sub New()
        m_blnCommissionOverride = False
        m_strLPname = ""
        m_strLPorderID = ""
        NewOrder = False
    End Sub

    ''' <summary>
    ''' Excluded from XML, so after deserialization this is Nothing until a caller assigns it, and
    ''' every member that reaches through m_btl fails until then.
    ''' </summary>
    <XmlIgnore()> Public Property BTL As IBridgeTrader Implements IBTPosition.BTL
        Get
            Return Me.m_btl
        End Get
        Set(value As IBridgeTrader)
            Me.m_btl = value
        End Set
    End Property
    Public Property AccountNumber As String Implements IBTPosition.AccountNumber
        Get
            Return Me.m_strAccountNumber
        End Get
        Set(Value As String)
            Me.m_strAccountNumber = Value
        End Set
    End Property
    Public ReadOnly Property isDemo As Boolean Implements IBTPosition.isDemo
        Get
            ' Any nonzero value counts as demo, not just 1.
            Return Me.isDemoInt <> 0
        End Get
    End Property
    <XmlIgnore()> Public ReadOnly Property MaxAccountLastUpdated As Date Implements IBTPosition.MaxAccountLastUpdated
        Get
            ' An empty or missing text field yields the fixed placeholder date built below instead
            ' of a parse failure.
            If String.IsNullOrEmpty(Me.maxAccountLastUpdatedStr) Then
                Return New Date(1900, 1, 1)
            Else
                Return modBridgeTraderHelper.ParseEnglishDate(Me.maxAccountLastUpdatedStr)
            End If
        End Get
    End Property
    Public Property ContractSize As Double Implements IBTPosition.ContractSize
        Get
            Return Me.m_dblContractSize
        End Get
        Set(Value As Double)
            Me.m_dblContractSize = Value
        End Set
    End Property
    Public Property Cost As Double Implements IBTPosition.Cost
        Get
            ' Rounds once, to the decimal count of the record's currency; reading it needs m_btl
            ' to be a CBridgeTrader.
            Return modBridgeTraderHelper.Round(CostRaw, CashRoundingLength)
        End Get
        Set(value As Double)
            Me.m_dblCost = value
        End Set
    End Property
    Protected ReadOnly Property CostRaw() As Double
        Get
            ' For a new order, cost is the position value less the unrounded fees, so rounding
            ' happens only once, in Cost. For example, a PositionValue of -1000 and FeesRaw of 5
            ' give a raw cost of -1005.
            If Me.NewOrder Then
                Return PositionValue - Me.FeesRaw
            Else
                Return m_dblCost
            End If
        End Get
    End Property
    Public Property OpenExchangeRate As Double Implements IBTPosition.OpenExchangeRate
        Get
            Return Me.m_dblExchRate
        End Get
        Set(Value As Double)
            Me.m_dblExchRate = Value
        End Set
    End Property
    Public Property CloseExchangeRate As Double Implements IBTPosition.CloseExchangeRate
        Get
            Return Me.m_dblCloseExchRate
        End Get
        Set(Value As Double)
            Me.m_dblCloseExchRate = Value
        End Set
    End Property
    <XmlIgnore()> Public Property ExpirationDate As Date Implements IBTPosition.ExpirationDate
        Get
            ' Only a FormatException from parsing is caught. It is logged when a trader is
            ' attached and always rethrown, wrapped with the property name, so callers still see
            ' the failure.
            Try
                If String.IsNullOrEmpty(expireDateStr) Then
                    Return New Date(1900, 1, 1)
                Else
                    Return modBridgeTraderHelper.ParseEnglishDate(Me.expireDateStr)
                End If
            Catch ex As FormatException
                If Me.m_btl IsNot Nothing Then
                    DirectCast(Me.m_btl, CBridgeTrader).LogException("GetExpirationDate", ex, ElsymLogger.LogLevel.Error)
                End If
                Throw New FormatException("GetExpirationDate", ex)
            End Try
        End Get
        Set(value As Date)
            ' The setter writes the text field, which is what gets serialized; the Date itself is
            ' never stored.
            Me.expireDateStr = modBridgeTraderHelper.DateToText(value)
        End Set
    End Property
    ''' <summary>
    ''' Reads the commission mode and the per-quantity commission for this account and product. Mode
    ''' 1 charges only opening orders, mode 2 charges opening and closing orders alike, and any
    ''' other mode gives 0. AccountNumber and Product must be set first, because they key the
    ''' lookup.
    ''' </summary>
    Private Function SpecificCommission() As Double
        Dim mv As Integer = Me.m_btl.RemotingClient.Configuration().GetConfigurationInt(Me.AccountNumber, Me.Product, cfg_name_default_commission_method, cfg_SpecificCommissionMode_perQty, 0)
        Dim dblGeneralCommission As Double = Me.m_btl.RemotingClient.Configuration().GetConfigurationDouble(Me.AccountNumber, Me.Product, cfg_name_commission, cfg_default_commission_per_qty, 0)
        Dim dblCommission As Double = 0
        If (mv = 1) Then
            If Me.isOpen Then
                dblCommission = dblGeneralCommission
            End If
        ElseIf (mv = 2) Then
            dblCommission = dblGeneralCommission
        End If
        Return dblCommission
    End Function
    ''' <summary>
    ''' Builds the configuration key for the transaction spread from the order's state. Spot orders
    ''' use only the open or close key; option and forward orders append a buy or sell suffix, so
    ''' each direction can have its own setting.
    ''' </summary>
    Private Function TransactionSpread() As Double
        Dim dblSpread As Double = 0
        Dim strSpreadConfg As String
        Dim intSpreadMethod As Integer
        Dim dblSpreadMarkup As Double
        Dim dblSpreadMin As Double
        Dim dblSpreadMax As Double
        If Me.isSpot Then
            If Me.isOpen Then
                strSpreadConfg = cfg_name_open_transaction_spread
            Else
                strSpreadConfg = cfg_name_close_transaction_spread
            End If
        Else
            If Me.isOpen Then
                If (Me.isBuy) Then
                    strSpreadConfg = cfg_name_open_transaction_spread & cfg_name_buy
                Else
                    strSpreadConfg = cfg_name_open_transaction_spread & cfg_name_sell
                End If
            Else
                If (Me.isBuy) Then
                    strSpreadConfg = cfg_name_close_transaction_spread & cfg_name_buy
                Else
                    strSpreadConfg = cfg_name_close_transaction_spread & cfg_name_sell
                End If
            End If
        End If
        ' The method defaults to 1 when configuration has no value, and the markup, minimum and
        ' maximum each default to 0.
        intSpreadMethod = Me.m_btl.RemotingClient.Configuration().GetConfigurationInt(Me.AccountNumber, Me.Product, cfg_name_spread_transaction_method, strSpreadConfg, 1)
        dblSpreadMarkup = Me.m_btl.RemotingClient.Configuration().GetConfigurationDouble(Me.AccountNumber, Me.Product, cfg_name_spread_markup, strSpreadConfg, 0)
        dblSpreadMin = Me.m_btl.RemotingClient.Configuration().GetConfigurationDouble(Me.AccountNumber, Me.Product, cfg_name_spread_transaction_min, strSpreadConfg, 0)
        dblSpreadMax = Me.m_btl.RemotingClient.Configuration().GetConfigurationDouble(Me.AccountNumber, Me.Product, cfg_name_spread_transaction_max, strSpreadConfg, 0)
        ' Method 1 returns the configured markup as a per-quantity amount; any method other than 1
        ' or 2 leaves the spread at 0.
        If (intSpreadMethod = 1) Then
            dblSpread = dblSpreadMarkup
        ElseIf (intSpreadMethod = 2) Then
            dblSpread = Me.ContractSize * Me.Filled * dblSpreadMin
            If dblSpread < dblSpreadMax Then
                dblSpread = dblSpreadMax
            End If
            dblSpread *= Me.OpenExchangeRate
        End If
        Return dblSpread
    End Function
    ''' <summary>
    ''' Serialized under the element name commission. DefaultValue(0) lets XmlSerializer leave the
    ''' element out when the value is zero.
    ''' </summary>
    <DefaultValue(0)>
    <XmlElement(ElementName:="commission")>
    Public Property ComissionPerQty As Double
        Get
            Return Me.m_dblCommissionPerQty
        End Get
        Set(value As Double)
            Me.m_dblCommissionPerQty = value
        End Set
    End Property
    Public Property Fees As Double Implements IBTPosition.Fees
        Get
            Return modBridgeTraderHelper.Round(FeesRaw, CashRoundingLength)
        End Get
        Set(value As Double)
            Me.m_dblOrderFees = value
        End Set
    End Property
    ''' <summary>
    ''' For a stored record this returns the saved fee unchanged. For a new order it sums a
    ''' per-quantity charge and multiplies by Quantity.
    ''' </summary>
    Private ReadOnly Property FeesRaw() As Double
        Get
            Dim dblFees As Double = 0
            If Me.NewOrder Then
                ' An override replaces the transaction spread but still adds the specific
                ' commission. For example, an override of 2 plus a commission of 1 at quantity 10
                ' gives 30; without an override, a spread of 0.5 plus 1 at quantity 10 gives 15.
                If (Me.m_blnCommissionOverride) Then
                    dblFees = (Me.m_dblCommissionPerQty + SpecificCommission()) * Me.Quantity
                Else
                    dblFees = (TransactionSpread() + SpecificCommission()) * Me.Quantity
                End If
            Else
                dblFees = Me.m_dblOrderFees
            End If
            Return dblFees
        End Get
    End Property
    Public Property Filled As Double Implements IBTPosition.Filled
        Get
            Return Me.m_dblFilled
        End Get
        Set(Value As Double)
            Me.m_dblFilled = Value
        End Set
    End Property
    Public Property OpenFilled As Double Implements IBTPosition.OpenFilled
        Get
            Return Me.m_dblOpenFilled
        End Get
        Set(Value As Double)
            Me.m_dblOpenFilled = Value
        End Set
    End Property
    ''' <summary>
    ''' Kept as text in the serialized field and parsed on each read; the setter relies on VB's
    ''' implicit Long-to-String conversion.
    ''' </summary>
    <XmlIgnore()> Public Property GroupLimitOrderNumber As Long Implements IBTPosition.GroupLimitOrderNumber
        Get
            Return modBridgeTraderHelper.ParseLong(Me.grpLimitOrderNumber)
        End Get
        Set(Value As Long)
            Me.grpLimitOrderNumber = Value
        End Set
    End Property
    Public Property GroupOrderNumber As Long Implements IBTPosition.GroupOrderNumber
        Get
            Return Me.m_lngGroupOrderNumber
        End Get
        Set(Value As Long)
            Me.m_lngGroupOrderNumber = Value
        End Set
    End Property
    <XmlIgnore()> Public Property GroupStopOrderNumber As Long Implements IBTPosition.GroupStopOrderNumber
        Get
            Return modBridgeTraderHelper.ParseLong(Me.grpStpOrderNumber)
        End Get
        Set(value As Long)
            Me.grpStpOrderNumber = value
        End Set
    End Property
    Public ReadOnly Property isBuy As Boolean Implements IBTPosition.isBuy
        Get
            ' The comparison ignores case and surrounding spaces, so " b " counts as a buy.
            Return (Me.buyInd.ToUpper.Trim = "B")
        End Get
    End Property
    Public ReadOnly Property isCall As Boolean Implements IBTPosition.isCall
        Get
            ' Non-options always report False, whatever putInd holds.
            If (Me.isOption) Then
                Return (Me.putInd.ToUpper.Trim = "C")
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isCancelled As Boolean Implements IBTPosition.isCancelled
        Get
            '1 = Open, partially filled
            '2 = Fully filled
            '3 = Canceled by user while partially filled*
            '4 = Canceled by user while not filled*
            '5 = Canceled by server while partially filled*
            '6 = Canceled by server while not filled**
            '* - “canceled” only applies to the unfilled portion of the order
            If (IsNumeric(Me.processedind)) Then
                Return CLng(Me.processedind) > 2
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isClose As Boolean Implements IBTPosition.isClose
        Get
            ' An openind of "2" marks a closing order; any other value, including a non-numeric
            ' one, is not a close.
            If (IsNumeric(Me.openind)) Then
                Return CLng(Me.openind) = 2
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isOpen As Boolean Implements IBTPosition.isOpen
        Get
            ' Only "1" marks an opening order, so a record with a blank openind is neither open
            ' nor close. TransactionSpread and SpecificCommission then treat it as the closing
            ' case.
            If (IsNumeric(Me.openind)) Then
                Return CLng(Me.openind) = 1
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isOption As Boolean Implements IBTPosition.isOption
        Get
            ' txn_type "1" is an option, "2" a forward and "0" a spot (see isSpot).
            If (IsNumeric(Me.txn_type)) Then
                Return CLng(Me.txn_type) = 1
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isForward As Boolean Implements IBTPosition.isForward
        Get
            If (IsNumeric(Me.txn_type)) Then
                Return CLng(Me.txn_type) = 2
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isFilled As Boolean Implements IBTPosition.isFilled
        Get
            '1 = Open, partially filled
            '2 = Fully filled
            '3 = Canceled by user while partially filled*
            '4 = Canceled by user while not filled*
            '5 = Canceled by server while partially filled*
            '6 = Canceled by server while not filled**
            '* - “canceled” only applies to the unfilled portion of the order
            If (IsNumeric(Me.processedind)) Then
                ' Fully filled (code 2) counts only for a real transaction, so a filled code on a
                ' record without an order number or product still reports False.
                If CLng(Me.processedind) = 2 Then
                    Return Me.isTransaction
                End If
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isPending As Boolean
        Get
            If (IsNumeric(Me.processedind)) Then
                ' Code 0, which is not in the list above, is the pending state, and like isFilled
                ' it also requires isTransaction.
                If CLng(Me.processedind) = 0 Then
                    Return Me.isTransaction
                End If
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isPut As Boolean Implements IBTPosition.isPut
        Get
            If (Me.isOption) Then
                Return (Me.putInd.ToUpper.Trim = "P")
            End If
            Return False
        End Get
    End Property
    Public ReadOnly Property isSell As Boolean Implements IBTPosition.isSell
        Get
            Return (Me.buyInd.ToUpper.Trim = "S")
        End Get
    End Property
    Public ReadOnly Property isSpot As Boolean Implements IBTPosition.isSpot
        Get
            If (IsNumeric(Me.txn_type)) Then
                ' Unlike isOption and isForward, a spot also requires isTransaction, so an empty
                ' record with txn_type "0" does not count as spot.
                If CLng(Me.txn_type) = 0 Then
                    Return Me.isTransaction
                End If
            End If
            Return False
        End Get
    End Property
    Protected ReadOnly Property isTransaction() As Boolean
        Get
            Dim blnResult As Boolean = False
            Try
                ' A record qualifies when it has an order number or is a new order, and its
                ' product is not blank. VB's Or and And evaluate both sides, and any exception
                ' yields False.
                blnResult = (Me.OrderNumber <> 0 Or Me.NewOrder) And Not modBridgeTraderHelper.IsNullOrWhiteSpace(Me.Product)
            Catch ex As Exception
            End Try
            Return blnResult
        End Get
    End Property
    <XmlIgnore()> Public Property LimitOrderNumber As Long Implements IBTPosition.LimitOrderNumber
        Get
            Return modBridgeTraderHelper.ParseLong(Me.lmtOrderNumber)
        End Get
        Set(value As Long)
            Me.lmtOrderNumber = value
        End Set
    End Property
    Public Property LimitQuantityAvailable As Long Implements IBTPosition.LimitQuantityAvailable
        Get
            Return Me.m_lngLimitQuantityAvailable
        End Get
        Set(Value As Long)
            Me.m_lngLimitQuantityAvailable = Value
        End Set
    End Property
    <XmlIgnore()> Public Property LimitRequestedPrice As Double Implements IBTPosition.LimitRequestedPrice
        Get
            ' A missing or unparsable text field reads as 0.
            Return modBridgeTraderHelper.ParseDouble(Me.lmtRequestedPrice, 0)
        End Get
        Set(value As Double)
            Me.lmtRequestedPrice = modBridgeTraderHelper.FormatNullableDouble(value, 0)
        End Set
    End Property
    <XmlIgnore()> Public Property LimitTimeInForce As BridgeTraderInterfaces.BridgeTraderTimeInForce
        Get
            ' A numeric string is cast to a position type. Anything else goes to the string
            ' overload. The setter stores the enum's ToString form (its name), so values written
            ' here come back through that string branch.
            If (IsNumeric(Me.lmtPosType)) Then
                Return modBridgeTraderHelper.PositionTypeToTimeInForce(CType(CInt(Me.lmtPosType), BridgeTraderPositionType))
            End If
            Return modBridgeTraderHelper.PositionTypeToTimeInForce(Me.lmtPosType)
        End Get
        Set(value As BridgeTraderInterfaces.BridgeTraderTimeInForce)
            Me.lmtPosType = modBridgeTraderHelper.ToPositionType(BridgeTraderOrderType.Limit, value).ToString
        End Set
    End Property
    <XmlIgnore()> Public Property OrderDate As Date Implements IBTPosition.OrderDate
        Get
            Try
                ' Unlike ExpirationDate, an empty string is not special-cased here, so it reaches
                ' ParseEnglishDate and is logged and rethrown if that throws a FormatException.
                Return modBridgeTraderHelper.ParseEnglishDate(Me.orderDateStr)
            Catch ex As FormatException
                If Me.m_btl IsNot Nothing Then
                    DirectCast(Me.m_btl, CBridgeTrader).LogException("GetOrderDate", ex, ElsymLogger.LogLevel.Error)
                End If
                Throw New FormatException("GetOrderDate", ex)
            End Try
        End Get
        Set(value As Date)
            Me.orderDateStr = modBridgeTraderHelper.DateToText(value)
        End Set
    End Property
    Public Property OrderNumber As Long Implements IBTPosition.OrderNumber
        Get
            Return Me.m_lngOrderNumber
        End Get
        Set(Value As Long)
            Me.m_lngOrderNumber = Value
        End Set
    End Property
    Public Property ClientOrderID As String Implements IBTPosition.ClientOrderID
        Get
            Return Me.m_clientOrderID
        End Get
        Set(value As String)
            Me.m_clientOrderID = value
        End Set
    End Property
    <XmlIgnore()> Public Property OrderType As BridgeTraderOrderType Implements IBTPosition.OrderType
        Get
            ' trade_type holds the position type minus one, so the getter adds 1 back; for
            ' example, "0" decodes as position type 1. A non-numeric trade_type makes CInt throw.
            Return modBridgeTraderHelper.PositionTypeToOrderType(CType(CInt(Me.trade_type) + 1, BridgeTraderPositionType))
        End Get
        Set(value As BridgeTraderOrderType)
            ' Combines the new order type with the current TimeInForce; the TimeInForce setter
            ' does the reverse, so each setter keeps the other half of the encoded pair.
            Me.trade_type = (CInt(modBridgeTraderHelper.ToPositionType(value, Me.TimeInForce)) - 1).ToString
        End Set
    End Property
    Public Property PositionNumber As Long Implements IBTPosition.PositionNumber
        Get
            Return Me.m_lngPositionNumber
        End Get
        Set(Value As Long)
            Me.m_lngPositionNumber = Value
        End Set
    End Property
    Public Property Product As String Implements IBTPosition.Product
        Get
            Return Me.m_strProduct
        End Get
        Set(Value As String)
            Me.m_strProduct = Value
        End Set
    End Property
    Public Property Quantity As Long Implements IBTPosition.Quantity
        Get
            Return Me.m_lngQuantity
        End Get
        Set(Value As Long)
            Me.m_lngQuantity = Value
        End Set
    End Property
    <XmlIgnore()> Public Property RequestedPrice As Double? Implements IBTPosition.RequestedPrice
        Get
            ' An empty field gives Nothing, which keeps "no price given" apart from a price of 0.
            If String.IsNullOrEmpty(Me.reqPriceStr) Then
                Return Nothing
            End If
            Return modBridgeTraderHelper.ParseDouble(Me.reqPriceStr, 0)
        End Get
        Set(value As Double?)
            Me.reqPriceStr = modBridgeTraderHelper.FormatNullableDouble(value, 0)
        End Set
    End Property
    <XmlIgnore()> Public Property StopOrderNumber As Long Implements IBTPosition.StopOrderNumber
        Get
            Return modBridgeTraderHelper.ParseLong(Me.stpOrderNumber)
        End Get
        Set(value As Long)
            Me.stpOrderNumber = value
        End Set
    End Property
    Public Property StopQuantityAvailable As Long Implements IBTPosition.StopQuantityAvailable
        Get
            Return Me.m_lngStopQuantityAvailable
        End Get
        Set(Value As Long)
            Me.m_lngStopQuantityAvailable = Value
        End Set
    End Property
    <XmlIgnore()> Public Property StopRequestedPrice As Double Implements IBTPosition.StopRequestedPrice
        Get
            Return modBridgeTraderHelper.ParseDouble(Me.stpRequestedPrice, 0)
        End Get
        Set(value As Double)
            Me.stpRequestedPrice = modBridgeTraderHelper.FormatNullableDouble(value, 0)
        End Set
    End Property
    <XmlIgnore()> Public Property StopTimeInForce As BridgeTraderInterfaces.BridgeTraderTimeInForce
        Get
            If (IsNumeric(Me.stopPosType)) Then
                Return modBridgeTraderHelper.PositionTypeToTimeInForce(CType(CInt(Me.stopPosType), BridgeTraderPositionType))
            End If
            Return modBridgeTraderHelper.PositionTypeToTimeInForce(Me.stopPosType)
        End Get
        Set(value As BridgeTraderInterfaces.BridgeTraderTimeInForce)
            Me.stopPosType = modBridgeTraderHelper.ToPositionType(BridgeTraderOrderType.Stop, value).ToString
        End Set
    End Property
    Public Property Strike As Double Implements IBTPosition.Strike
        Get
            Return Me.m_dblStrike
        End Get
        Set(Value As Double)
            Me.m_dblStrike = Value
        End Set
    End Property
    <XmlIgnore()> Public Property TimeInForce As BridgeTraderInterfaces.BridgeTraderTimeInForce Implements IBTPosition.TimeInForce
        Get
            If (IsNumeric(Me.trade_type)) Then
                ' Decodes with the same plus-one offset as OrderType, and returns -1 as the enum
                ' when trade_type is not numeric.
                Return modBridgeTraderHelper.PositionTypeToTimeInForce(CType(CInt(Me.trade_type) + 1, BridgeTraderPositionType))
            End If
            Return CType(-1, BridgeTraderTimeInForce)
        End Get
        Set(value As BridgeTraderInterfaces.BridgeTraderTimeInForce)
            Me.trade_type = (CInt(modBridgeTraderHelper.ToPositionType(Me.OrderType, value)) - 1).ToString
        End Set
    End Property
    Public ReadOnly Property TransactionType As BridgeTraderInterfaces.BridgeTraderTxnTypes Implements IBTPosition.TransactionType
        Get
            If (IsNumeric(Me.txn_type)) Then
                ' The numeric txn_type maps directly onto the enum, with -1 standing for a blank
                ' or non-numeric field.
                Return CType(CInt(Me.txn_type), BridgeTraderTxnTypes)
            End If
            Return CType(-1, BridgeTraderTxnTypes)
        End Get
    End Property
    Public ReadOnly Property Multiplier() As Double
        Get
            ' A missing or non-numeric multiplier is treated as 1, so multiplying by it leaves the
            ' value unchanged.
            If (IsNumeric(Me.multiplierStr)) Then
                Return modBridgeTraderHelper.ParseDouble(Me.multiplierStr, 0)
            End If
            Return 1
        End Get
    End Property
    Friend ReadOnly Property PositionValue() As Double
        Get
            Dim dblResult As Double = 0
            ' Stored records use the saved opening value. A blank, non-numeric or missing-text
            ' value gives 0; Nothing is not accepted, because Length is read first.
            If (Not (Me.NewOrder)) Then
                If Me.opening_value_raw.Length > 0 Then
                    If IsNumeric(Me.opening_value_raw) Then
                        ' Val reads only a period as the decimal separator, whatever the current
                        ' culture.
                        dblResult = Val(Me.opening_value_raw)
                    End If
                End If
            Else
                ' New option orders are valued from the filled price at the opening rate, with a
                ' sign for the direction. New opening non-option orders carry no position value,
                ' and new closing ones take the value of the position interface.
                If Me.isOption Then
                    dblResult = Me.DirectionalSpotValue(Me.Filled, Me.OpenExchangeRate, Me.Quantity)
                ElseIf Me.isOpen Then
                    dblResult = 0
                Else
                    ' The cast succeeds only when the runtime object implements IBTOpenPosition;
                    ' otherwise DirectCast throws InvalidCastException.
                    dblResult = DirectCast(Me, BridgeTraderInterfaces.IBTOpenPosition).Value
                End If
            End If
            Return dblResult
        End Get
    End Property
    ''' <summary>
    ''' Turns a close request on an open position into a new closing order. It copies the instrument
    ''' details, rates, account and product from the position, flips the side and marks openind as a
    ''' close. NewOrder and BTL are set first, so the fee and cost properties compute live from then
    ''' on.
    ''' </summary>
    Friend Sub ImportCloseOrder(ByRef OrderClose As BridgeTraderInterfaces.IOrderClose, ByRef OpenPosition As BridgeTraderInterfaces.IBTOpenPosition, ByRef BTL As BridgeTraderInterfaces.IBridgeTrader, ByVal CloseDate As Date, ByVal CloseExchangeRate As Double, ByVal objCurr As String)
        Me.NewOrder = True
        Me.BTL = BTL
        Me.OrderDate = CloseDate
        Me.OpenExchangeRate = OpenPosition.OpenExchangeRate
        Me.CloseExchangeRate = CloseExchangeRate
        Me.value_currency = objCurr
        Me.PositionBeingClosed = OpenPosition
        Me.ReferenceOrder = OrderClose
        ' Both casts require the open position to be a CBTOpenPosition that derives from
        ' CBTPosition, since the raw text fields are copied directly.
        Me.txn_type = DirectCast(OpenPosition, CBTPosition).txn_type
        Me.putInd = DirectCast(OpenPosition, CBTOpenPosition).putInd
        Me.ContractSize = OpenPosition.ContractSize
        If (OpenPosition.isBuy) Then
            Me.buyInd = "S"
        Else
            Me.buyInd = "B"
        End If
        Me.openind = "2"
        Me.ExpirationDate = OpenPosition.ExpirationDate
        Me.Strike = OpenPosition.Strike
        Me.RequestedPrice = OrderClose.RequestedPrice
        ' The fill starts at the requested price, or 0 when the request has no price.
        Me.Filled = Me.RequestedPrice.GetValueOrDefault
        ' A positive requested quantity closes part of the position, and zero or Nothing closes
        ' all of it. For example, a position of 10 with a request of 4 closes 4; with no quantity
        ' it closes 10.
        If (OrderClose.Quantity.GetValueOrDefault > 0) Then
            Me.Quantity = OrderClose.Quantity.Value
        Else
            Me.Quantity = OpenPosition.Quantity
        End If
        Me.AccountNumber = OpenPosition.AccountNumber
        ' Here an override takes effect only when it is above zero, whereas opening imports accept
        ' any value that is present.
        If (OrderClose.CommissionOverride.GetValueOrDefault > 0.0) Then
            Me.ComissionPerQty = Val(OrderClose.CommissionOverride)
            Me.m_blnCommissionOverride = True
        End If
        Me.Product = OpenPosition.Product
        Me.trade_type = modBridgeTraderHelper.ToPositionType(OrderClose.OrderType, OrderClose.TimeInForce).ToString
    End Sub
    ''' <summary>
    ''' Resolves the order's symbol to its long product name through CBridgeTrader, so BTL must be
    ''' that concrete type, then delegates the rest.
    ''' </summary>
    Public Sub ImportOpenOrder(ByRef OpenOrder As BridgeTraderInterfaces.IOrderOpen, ByRef BTL As BridgeTraderInterfaces.IBridgeTrader, ByVal OrderDate As Date, ByVal ExchangeRate As Double, ByVal TransactionCurrency As String, ByVal ContractSize As Double, ByVal UnderlyingSpotPrice As Double)
        Dim str As String = DirectCast(BTL, CBridgeTrader).SymbolLongName(OpenOrder.Symbol)
        Me.ImportOpenOrderCore(OpenOrder, BTL, str, OrderDate, ExchangeRate, TransactionCurrency, ContractSize, UnderlyingSpotPrice)
    End Sub
    Friend Sub ImportOpenOrderCore(ByVal OpenOrder As BridgeTraderInterfaces.IOrderOpen, ByVal BTL As BridgeTraderInterfaces.IBridgeTrader, ByVal ProductName As String, ByVal OrderDate As Date, ByVal ExchangeRate As Double, ByVal TransactionCurrency As String, ByVal ContractSize As Double, ByVal UnderlyingSpotPrice As Double)
        Dim dblCmsnOverride As Double? = Nothing
        Me.NewOrder = True
        Me.BTL = BTL
        Me.OrderDate = OrderDate
        Me.OpenExchangeRate = ExchangeRate
        Me.value_currency = TransactionCurrency
        Me.ContractSize = ContractSize
        Me.openind = "1"
        Me.ReferenceOrder = OpenOrder
        ' Spot orders get txn_type "0" and options "1"; any other order interface leaves txn_type
        ' as it was. Only options fill in the put/call flag, expiry, strike and underlying spot
        ' price.
        If (TypeOf OpenOrder Is BridgeTraderInterfaces.IOrderOpenSpot) Then
            Me.txn_type = "0"
        ElseIf (TypeOf OpenOrder Is BridgeTraderInterfaces.IOrderOpenOption) Then
            Me.txn_type = "1"
            If (DirectCast(OpenOrder, BridgeTraderInterfaces.IOrderOpenOption).OptionType = BridgeTraderOptionType.Put) Then
                Me.putInd = "P"
            Else
                Me.putInd = "C"
            End If
            Me.ExpirationDate = DirectCast(OpenOrder, BridgeTraderInterfaces.IOrderOpenOption).ExpireDate
            Me.Strike = DirectCast(OpenOrder, BridgeTraderInterfaces.IOrderOpenOption).Strike
            Me.underlying_spot_price = UnderlyingSpotPrice
        End If
        Me.RequestedPrice = OpenOrder.RequestedPrice
        Me.Filled = OpenOrder.RequestedPrice.GetValueOrDefault
        Me.Quantity = OpenOrder.Quantity
        Me.AccountNumber = OpenOrder.PersonNumber
        If (OpenOrder.BuyIndicator = BridgeTraderBuyIndicator.Buy) Then
            Me.buyInd = "B"
        Else
            Me.buyInd = "S"
        End If
        dblCmsnOverride = OpenOrder.CommissionOverride
        ' Any override that is present, including 0, sets the flag, and FeesRaw then uses it in
        ' place of the transaction spread.
        If (dblCmsnOverride.HasValue) Then
            Me.ComissionPerQty = OpenOrder.CommissionOverride.GetValueOrDefault
            Me.m_blnCommissionOverride = True
        End If
        Me.Product = ProductName
        Me.trade_type = modBridgeTraderHelper.ToPositionType(OpenOrder.OrderType, OpenOrder.TimeInForce).ToString
    End Sub
    ''' <summary>
    ''' Default property computing the price times the contract size times the rate. Contracts under
    ''' 1000 multiply by quantity before rounding; larger contracts round the per-contract amount
    ''' and then multiply. For example, with 2 decimals, a size of 1000, a fill of 1.234567 and
    ''' quantity 3, 1234.567 rounds to 1234.57 and gives 3703.71, where rounding the total would
    ''' give 3703.70.
    ''' </summary>
    Default Friend ReadOnly Property SpotValue(ByVal Filled As Double, ByVal Rate As Double, ByVal Quantity As Long) As Double
        Get
            Dim dblResult As Double = Filled * Me.ContractSize * Rate
            Dim dblFactor As Double = 1.0R
            If Me.ContractSize < 1000 Then
                dblResult *= Quantity
            Else
                dblFactor = Quantity
            End If
            Return modBridgeTraderHelper.Round(dblResult, Me.CashRoundingLength) * dblFactor
        End Get
    End Property
    ''' <summary>
    ''' Buys are negative (cash paid) and sells positive, so a buy whose SpotValue is 500 gives
    ''' -500.
    ''' </summary>
    Friend Function DirectionalSpotValue(ByVal Filled As Double, ByVal Rate As Double, ByVal Quantity As Long) As Double
        Dim intDirection As Integer
        If (Me.isBuy) Then
            intDirection = -1
        Else
            intDirection = 1
        End If
        Return (intDirection * Me.SpotValue(Filled, Rate, Quantity))
    End Function
    Public ReadOnly Property BaseCurrency As String Implements IBTPosition.BaseCurrency
        Get
            ' Set by the import methods; used as the currency for rounding precision.
            Return Me.value_currency
        End Get
    End Property
    Public Property LP As String Implements IBTPosition.LP
        Get
            Return Me.m_strLPname
        End Get
        Set(value As String)
            Me.m_strLPname = value
        End Set
    End Property
    <XmlIgnore()> Public Property LPFilled As Double
        Get
            ' Reads as NaN when lp_filled is blank or non-numeric, and conversion errors are
            ' swallowed, so callers must test for NaN rather than 0.
            Dim dblRet As Double = Double.NaN
            Try
                If (IsNumeric(Me.lp_filled)) Then
                    dblRet = CDbl(Me.lp_filled)
                End If
            Catch ex As Exception
            End Try
            Return dblRet
        End Get
        Set(value As Double)
            Me.lp_filled = modBridgeTraderHelper.FormatNullableDouble(value, 0)
        End Set
    End Property
    Public Property LPOrderId As String Implements IBTPosition.LPOrderId
        Get
            Return Me.m_strLPorderID
        End Get
        Set(value As String)
            Me.m_strLPorderID = value
        End Set
    End Property
    Public ReadOnly Property TotalQuantity As Double Implements IBTPosition.TotalQuantity
        Get
            Return Me.ContractSize * Me.Quantity
        End Get
    End Property
    Public ReadOnly Property CashRoundingLength As Integer Implements IBTPosition.CashRoundingLength
        Get
            ' The rounding length is the decimal count that CBridgeTrader reports for
            ' BaseCurrency; m_btl must be set to that concrete type.
            Return DirectCast(Me.m_btl, CBridgeTrader).GetCurrencyDecimals(Me.BaseCurrency)
        End Get
    End Property
    Protected Overridable ReadOnly Property PnL() As Double
        Get
            Dim dblPnL As Double = 0
            ' For spot orders, profit is the directional price difference valued at the closing
            ' rate. For options, the opening value at the opening rate is reversed before the
            ' closing leg is added.
            If Me.isSpot Then
                dblPnL = Me.SpotValue(Me.DirectionalPriceDifference(Me.Filled, Me.OpenFilled), Me.CloseExchangeRate, Me.Quantity)
            ElseIf Me.isOption Then
                dblPnL = -1.0R * Me.DirectionalSpotValue(Me.OpenFilled, Me.OpenExchangeRate, Me.Quantity)
                If Not (Me.trade_type = "S") Then
                    dblPnL += Me.DirectionalSpotValue(Me.Filled, Me.CloseExchangeRate, Me.Quantity)
                ElseIf Me.isPut And Me.Strike > Me.Filled Then
                    dblPnL += Me.DirectionalSpotValue(Me.Strike - Me.Filled, Me.CloseExchangeRate, Me.Quantity)
                ElseIf Me.isCall And Me.Strike < Me.Filled Then
                    dblPnL += Me.DirectionalSpotValue(Me.Filled - Me.Strike, Me.CloseExchangeRate, Me.Quantity)
                End If
            End If
            ' Subtracts this order's fees from the profit plus closing adjustments, then rounds.
            ' It then subtracts the opening fees and adjustments in proportion to the quantity
            ' closed, and rounds again. For example, opening costs of 10 on an original quantity
            ' of 10 charge 4 when 4 are closed.
            Return modBridgeTraderHelper.Round(modBridgeTraderHelper.Round(((dblPnL + Me.CloseAdjustments) - Me.Fees), Me.CashRoundingLength) - ((Me.OpenFees + Me.OpenAdjustments) * CDbl((CDbl(Me.Quantity) / CDbl(Me.OriginalOpenQuantity)))), Me.CashRoundingLength)
        End Get
    End Property
    Friend Function DirectionalPriceDifference(ByVal Filled As Double, ByVal OpenFilled As Double) As Double
        Dim intDirection As Integer
        ' An unfilled price (zero, negative or NaN) gives no difference, so an unfilled close adds
        ' nothing to profit.
        If Not (Filled > 0) Then
            Return 0
        End If
        intDirection = 1
        If Me.isSell Then
            intDirection = -1
        End If
        ' The result is the open price minus the fill, negated for sells. For example, an open
        ' price of 1.10 and a fill of 1.12 give -0.02 for a buy and 0.02 for a sell.
        Return (intDirection * (OpenFilled - Filled))
    End Function
    Private ReadOnly Property Book() As BridgeTraderBookType Implements IBTPosition.Book
        Get
            ' A liquidity provider order ID marks the order as A-book; an empty one means B-book.
            ' Because this member is Private, it is reachable only through IBTPosition.
            If Not String.IsNullOrEmpty(Me.LPOrderId) Then
                Return BridgeTraderBookType.ABook
            End If
            Return BridgeTraderBookType.BBook
        End Get
    End Property
End Class
