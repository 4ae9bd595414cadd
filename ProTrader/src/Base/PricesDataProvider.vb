Imports IxroLor

Namespace Base
''' <summary>Reads the spot bid and ask out of a symbol's company prices.</summary>
Public NotInheritable Class PricesDataProvider

    ''' <summary>A symbol's spot bid and ask.</summary>
    Public Class SpotPrice
        Public Sub New(ByVal bid As Double, ByVal ask As Double)
            Me.Bid = bid
            Me.Ask = ask
        End Sub

        Public ReadOnly Property Bid As Double
        Public ReadOnly Property Ask As Double
    End Class

    Private Sub New()
    End Sub

    ''' <summary>The spot bid and ask the prices hold now.</summary>
    Public Shared Function GetUpdatedSpotPrice(ByVal companyPrices As ICompanyPrices) As SpotPrice
        Return New SpotPrice(companyPrices.Prices.PriceData(PriceValueTypes.Bid), companyPrices.Prices.PriceData(PriceValueTypes.Ask))
    End Function

End Class
End Namespace
