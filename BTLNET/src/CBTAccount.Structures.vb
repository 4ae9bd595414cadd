' Holds the private value types that group a dated amount, per-position buy, sell and quantity
' totals, and an option quote with its price, greeks and quantity, plus enums choosing the margin
' calculation style and the commission markup mode.
Partial Public Class CBTAccount
    Implements BridgeTraderInterfaces.IBTAccount


    Private Structure DatedAmount
        Dim EntryDate As Date
        Dim Amount As Double
    End Structure
    ''' <summary>
    ''' As a Structure, this is copied on assignment, so changing fields on a copy read from a
    ''' collection leaves the stored totals unchanged.
    ''' </summary>
    Private Structure PositionTotals
        Dim NetQuantity As Long
        Dim BuyValue As Double
        Dim SellValue As Double
        Dim OpenValue As Double
        Dim ClosedValue As Double
        Dim BuyCount As Long
        Dim SellCount As Long
        Dim LongQuantity As Long
        Dim ShortQuantity As Long
        Dim ExcludedQuantity As Long
        Dim ContractSize As Double
        Dim FixedMargin As Double
    End Structure
    Private Structure OptionQuoteEntry
        Dim Quote As IxroLor.IOptionQuote
        Dim Price As Double
        Dim Delta As Double
        Dim Gamma As Double
        Dim Theta As Double
        Dim Vega As Double
        Dim Quantity As Long
    End Structure

    ''' <summary>
    ''' Protected, unlike the other nested types, so derived classes can also refer to it.
    ''' </summary>
    Protected Enum MarginCalcStyle
        SPAN = 0
        NFA = 1
    End Enum

    Private Enum CommissionMarkupMode
        Account = 0
        Product = 1
    End Enum
End Class
