' Holds one hedge quote (amount, its currency, delivery date, hedge type, rate and buy indicator)
' that is set in the constructor and read back only through ILPHedgeQuote. Each field carries a
' DataMember name, so a DataContract serializer writes and reads it under that short lowercase key
' rather than the field name. No member of the class writes a field after construction, so the
' values change only through deserialization.
Imports System.Runtime.Serialization
Imports IxroLor
Imports BridgeTraderInterfaces

<DataContract()> Public Class CLPHedgeQuote
    Implements ILPHedgeQuote

    ''' <summary>
    ''' The DataMember names, not the field names, are the serialized keys: a field can be renamed
    ''' freely, but changing a name string stops older serialized quotes from filling that field.
    ''' </summary>
    <DataMember(name:="amount")> Private m_amount As Double
    <DataMember(name:="amountcur")> private m_currency As String
    <DataMember(name:="delivery")> Private m_delivery As DateTime
    <DataMember(name:="hedgetype")> Private m_hedgetype As HedgeType
    <DataMember(name:="rate")> private m_rate As Double
    <DataMember(name:="buyind")> private m_buyind As BridgeTraderBuyIndicator

    ''' <summary>
    ''' Arguments are stored as given with no checks, so a null Currency or a zero Rate passes
    ''' straight through to readers of the interface.
    ''' </summary>
    Public Sub New(Type As HedgeType, Amount As Double, Currency As String, Rate As Double, Delivery As DateTime, Buyind As BridgeTraderBuyIndicator)
        m_hedgetype = Type
        m_amount = Amount
        m_currency = Currency
        m_rate = Rate
        m_delivery = Delivery
        m_buyind = Buyind
    End Sub

    ''' <summary>
    ''' The properties are Private, so they can be read only through an ILPHedgeQuote reference,
    ''' never through a CLPHedgeQuote variable.
    ''' </summary>
    Private ReadOnly Property Amount() As Double Implements ILPHedgeQuote.Amount
        Get
            Return m_amount
        End Get
    End Property

    Private ReadOnly Property AmountCurrency() As String Implements ILPHedgeQuote.AmountCurrency
        Get
            Return m_currency
        End Get
    End Property

    Private ReadOnly Property Delivery() As DateTime Implements ILPHedgeQuote.Delivery
        Get
            Return m_delivery
        End Get
    End Property

    Private ReadOnly Property HedgeTradeType() As HedgeType Implements ILPHedgeQuote.HedgeTradeType
        Get
            Return m_hedgetype
        End Get
    End Property

    Private ReadOnly Property Rate As Double Implements ILPHedgeQuote.Rate
        Get
            Return m_rate
        End Get
    End Property

    Private ReadOnly Property BuyIndicator As BridgeTraderBuyIndicator Implements ILPHedgeQuote.BuyIndicator
        Get
            Return m_buyind
        End Get
    End Property
End Class
