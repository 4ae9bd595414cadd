Imports PTPresentation.ViewModels
Imports ProTrader.Forms

''' <summary>
''' The multi-leg tab of the order ticket: two option legs on one expiry, by default a call spread
''' (the first bought at the money, the second sold above it); each leg can be bought or sold, call
''' or put. Its lots are set for both legs in the multiple-order summary.
''' </summary>
Public Class PTMultiLegTicketTabManager
    Inherits PTOptionsTicketTabManager

    Public Sub New(ByRef ticket As TicketViewModel, ByRef view As PTFormOrderTicketView)
        MyBase.New(ticket, TicketViewModel.Tabs.MultiLeg, view)
    End Sub

    Protected Overrides Sub InitializeCore()
        baseViewModel.Legs(1).IsBuy = False
        MyBase.InitializeCore()
    End Sub

End Class
