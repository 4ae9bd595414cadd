Imports System.Xml.Serialization
Imports BridgeTraderInterfaces

''' <summary>
''' The report row: the public fields are the elements of a &lt;row&gt; in the server's
''' &lt;queryresults&gt; (with the public read/write properties), read and written by XmlSerializer.
''' The Friend fields hold what an estimate works out for a new or closing order.
''' </summary>
Partial Public Class CBTPosition

    ' Coded values: txn_type 0 spot, 1 option, 2 forward; openind 1 open, 2 close; buyInd B or S;
    ' putInd P or C; processedind 0 pending, 1 open, 2 filled, 3 to 6 cancelled; trade_type,
    ' stopPosType and lmtPosType are position types (trade_type one less).
    Public txn_type As String = ""
    Public trade_type As String = ""
    Public openind As String = ""
    Public buyInd As String = ""
    Public putInd As String = ""
    Public processedind As String = ""
    Public expireDateStr As String = ""
    Public alt_expireDateStr As String = ""
    Public orderDateStr As String = ""
    Public maxAccountLastUpdatedStr As String = ""
    Public reqPriceStr As String = ""
    Public stpOrderNumber As String = ""
    Public stpRequestedPrice As String = ""
    Public stopPosType As String = ""
    Public lmtOrderNumber As String = ""
    Public lmtRequestedPrice As String = ""
    Public lmtPosType As String = ""
    Public grpStpOrderNumber As String = ""
    Public grpLimitOrderNumber As String = ""
    Public value_currency As String = ""
    Public opening_value_raw As String = ""
    Public lp_filled As String = ""
    Public product_margin As String = ""
    Public underlying_spot_price As Double

    ' Account figures, carried by the account's first row only.
    Public isDemoInt As Integer
    Public multiplierStr As String = ""
    Public TotalInitialMargin As Double
    Public CreditLine As Double
    Public EndBalance As Double

    ' Closed rows: the opening side's fees and adjustments, the closing side's adjustments and
    ' the quantity first opened, over which opening costs are shared.
    Public OpenFees As Double
    Public OpenAdjustments As Double
    Public CloseAdjustments As Double
    Public OriginalOpenQuantity As Double = 1

    <NonSerialized()> Private m_btl As IBridgeTrader
    Private m_strAccountNumber As String
    Private m_strProduct As String
    Private m_strLPname As String
    Private m_strLPorderID As String
    Private m_clientOrderID As String
    Private m_lngOrderNumber As Long
    Private m_lngPositionNumber As Long
    Private m_lngGroupOrderNumber As Long
    Private m_lngQuantity As Long
    Private m_lngStopQuantityAvailable As Long
    Private m_lngLimitQuantityAvailable As Long
    Private m_dblContractSize As Double
    Private m_dblStrike As Double
    Private m_dblFilled As Double
    Private m_dblOpenFilled As Double
    Private m_dblExchRate As Double
    Private m_dblCloseExchRate As Double
    Private m_dblOrderFees As Double
    Private m_dblCost As Double
    Private m_dblCommissionPerQty As Double
    Private m_blnCommissionOverride As Boolean

    ' Set by ImportOpenOrderCore and ImportCloseOrder for an estimate.
    Friend NewOrder As Boolean
    Friend PositionBeingClosed As IBTOpenPosition
    Friend ReferenceOrder As IOrder

End Class
