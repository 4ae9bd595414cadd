Imports BridgeTraderInterfaces

Partial Public Class CBTPerson

    ''' <summary>
    ''' The person's default commission for spot or option trades, from the person record's
    ''' commission elements; 0 when the record has none.
    ''' </summary>
    Private Function DefaultCommission(ByVal commType As BridgeTraderCommissionType) As Double Implements IBridgeTraderPerson.DefaultCommission
        If commType = BridgeTraderCommissionType.Option Then
            Return GetNodeDouble(myXmlDoc, NAME_COMMISSION_OPTION, 0.0#)
        End If
        Return GetNodeDouble(myXmlDoc, NAME_COMMISSION_SPOT, 0.0#)
    End Function

End Class
