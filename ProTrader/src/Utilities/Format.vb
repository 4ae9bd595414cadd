Namespace Utilities
''' <summary>How prices and other amounts are rounded and written for the user.</summary>
Public NotInheritable Class Format

    Private Sub New()
    End Sub

    ''' <summary>The price rounded to the decimal places of the product (symbol).</summary>
    Public Shared Function RoundPrice(ByVal price As Double, ByVal product As String) As Double
        Return Math.Round(price, Models.Application.ApplicationModel.GetSymbolDecimalPlaces(product))
    End Function

    ''' <summary>
    ''' The price with the decimal places of the product it is quoted in, for example 1.23456 for
    ''' EUR/USD; with appendProduct the product follows it.
    ''' </summary>
    Public Shared Function FormatPrice(ByVal price As Double, ByVal product As String, ByVal appendProduct As Boolean) As String
        Dim places As Integer = Models.Application.ApplicationModel.GetSymbolDecimalPlaces(product)
        Dim text As String = price.ToString("N" & places)
        If appendProduct Then text &= " " & product
        Return text
    End Function

    ''' <summary>An amount that is not a price (a commission, a cost): two decimals, thousands grouped.</summary>
    Public Shared Function FormatNonPriceValue(ByVal value As Double) As String
        Return value.ToString("N2")
    End Function

End Class

''' <summary>Reading numbers the user sees.</summary>
Public NotInheritable Class Conversion

    Private Sub New()
    End Sub

    ''' <summary>The number written in the current culture (thousands separators allowed); 0 for text that is none.</summary>
    Public Shared Function StrToDouble(ByVal text As String) As Double
        Dim value As Double
        If Double.TryParse(text, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, value) Then Return value
        Return 0
    End Function

End Class
End Namespace
