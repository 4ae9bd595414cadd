Imports IxroLor

''' <summary>
''' Reads the company prices of a list of symbols from the price service on a pool thread and hands
''' them, in the list's order, to the delegate (on that thread). A symbol whose prices can't be read
''' is left out; without a price service the delegate gets Nothing.
''' </summary>
Public Class PTPricesAsync

    Public Delegate Sub PricesLoadedDelegate(ByVal listSymbols As List(Of ICompanyPrices))

    Private ReadOnly mRemote As MelneVio.CPricesRemote
    Private ReadOnly mSymbols As List(Of String)
    Private ReadOnly mLoaded As PricesLoadedDelegate

    Public Sub New(ByVal remote As MelneVio.CPricesRemote, ByVal listSymbols As List(Of String), ByVal loaded As PricesLoadedDelegate)
        mRemote = remote
        mSymbols = New List(Of String)(listSymbols)
        mLoaded = loaded
    End Sub

    Public Sub Start()
        Threading.ThreadPool.QueueUserWorkItem(Sub() mLoaded(Load()))
    End Sub

    Private Function Load() As List(Of ICompanyPrices)
        If mRemote Is Nothing Then Return Nothing
        Dim prices As New List(Of ICompanyPrices)
        Dim account As String = mRemote.BridgeTraderLink.UserID
        For Each symbol As String In mSymbols
            Try
                Dim symbolPrices As ICompanyPrices = mRemote.AccountCompanyPrices(account, Models.Application.ApplicationModel.SymbolShortName(symbol))
                If symbolPrices IsNot Nothing Then prices.Add(symbolPrices)
            Catch ex As Exception
                Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "PTPricesAsync: prices of " & symbol)
            End Try
        Next
        Return prices
    End Function

End Class
