''' <summary>
''' The kinds of quote grid, and the symbols (codes) a new spot or CFD grid starts with, in their
''' order; a symbol the company does not trade gets no row.
''' </summary>
Public NotInheritable Class PTDefaultQuotes

    Public Enum QuoteGridTypes
        ''' <summary>A grid the user fills in: it starts empty.</summary>
        CreateNew
        Spot
        CFD
    End Enum

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property SpotQuoteList As New List(Of String) From {"EURUSD", "USDJPY", "GBPUSD", "USDCHF", "AUDUSD", "USDCAD", "NZDUSD"}

    Public Shared ReadOnly Property DCFDQuoteList As New List(Of String) From {"XAUUSD", "XAGUSD"}

End Class
