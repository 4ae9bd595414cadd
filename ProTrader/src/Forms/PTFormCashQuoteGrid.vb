Namespace Forms
''' <summary>A window with a grid of spot quotes.</summary>
Public Class PTFormCashQuoteGrid
    Inherits PTFormPrices

    ''' <summary>True when the grid shows past prices rather than live ones.</summary>
    Protected mIsHistoricalData As Boolean

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean, ByVal handleConfigurationEvents As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow, handleConfigurationEvents)
    End Sub

End Class
End Namespace
