Namespace Base
''' <summary>
''' A price alert the user set on a product: a buy alert at an ask price, or a sell alert at a bid
''' price. Set alerts are kept in Alerts while the program runs.
''' </summary>
Public Class PTPriceAlert

    Public productLongName As String
    Public productShortName As String
    ''' <summary>True for a spot (cash) product, False for an option.</summary>
    Public isCash As Boolean
    Public isBuy As Boolean
    Public price As Double

    Private Shared ReadOnly mAlerts As New List(Of PTPriceAlert)

    ''' <summary>The alerts set so far, oldest first.</summary>
    Public Shared ReadOnly Property Alerts As IList(Of PTPriceAlert)
        Get
            SyncLock mAlerts
                Return mAlerts.ToArray()
            End SyncLock
        End Get
    End Property

    Public Shared Sub Add(ByVal alert As PTPriceAlert)
        SyncLock mAlerts
            mAlerts.Add(alert)
        End SyncLock
    End Sub

End Class
End Namespace
