Partial Public Class CBTOpenPosition

    ''' <summary>
    ''' The price move of the position from its fill to closeValue, positive when it gains: close
    ''' minus fill for a buy, fill minus close for a sell; 0 while there is no close price.
    ''' </summary>
    Friend Function CalculateChange(ByVal filledValue As Double, ByVal closeValue As Double) As Double
        If Not (closeValue > 0) Then Return 0
        Return If(isSell, filledValue - closeValue, closeValue - filledValue)
    End Function

End Class
