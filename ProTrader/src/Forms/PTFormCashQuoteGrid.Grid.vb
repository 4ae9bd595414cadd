Imports DevExpress.Utils
Imports IxroLor
Imports ProTrader.Controls

Namespace Forms
''' <summary>
''' The quote grid itself: one row a symbol (a combo of the company's symbols) with its bid and
''' ask, each written with the symbol's decimals and coloured by its last move; the hidden symID is
''' the symbol's id once prices have reached the row. Prices are merged into every row of their
''' symbol (UpdateRowsWithPrice). The grid's menu gets the alert item (AddAlertMenuItem: the form
''' fills the alert in OnBeforeAddAlert) and, for premium chart users, the chart item.
''' </summary>
Partial Public Class PTFormCashQuoteGrid

    Protected WithEvents PTQuoteGrid As PTGridDE
    Protected WithEvents PTQuoteGridView As PTGridDEView = CreateQuoteGrid()

    ''' <summary>Raised by the alert item (sender) for the form to fill in the alert; an alert left without a product is not set.</summary>
    Public Event OnBeforeAddAlert(ByVal sender As Object, ByRef alert As Base.PTPriceAlert)

    ''' <summary>The window's symbols or layout changed (the workspace keeps its windows' state).</summary>
    Public Event WorkspaceChanged As EventHandler

    Private Function CreateQuoteGrid() As PTGridDEView
        PTQuoteGrid = New PTGridDE() With {.Name = "PTQuoteGrid"}
        Dim view As New PTGridDEView() With {.Name = "PTQuoteGridView"}
        PTQuoteGrid.MainView = view
        view.OptionsCustomization.AllowFilter = False
        view.OptionsCustomization.AllowGroup = False
        view.OptionsCustomization.AllowQuickHideColumns = False
        view.OptionsCustomization.AllowSort = False
        view.OptionsView.ShowGroupPanel = False
        view.OptionsView.ShowIndicator = False
        view.OptionsSelection.EnableAppearanceFocusedCell = False
        view.OptionsSelection.EnableAppearanceFocusedRow = False
        view.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways
        Dim symbols As New List(Of String)
        If mApplication IsNot Nothing Then
            For Each item As PTListItem(Of String) In mApplication.companySymbols
                symbols.Add(item.display)
            Next
        End If
        view.CreateDataColumn("symID", GetType(Integer), Nothing, HorzAlignment.Far, ptGridColumnType.notShownInGrid, ptGridFormatType.normal, False, -1, FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        view.CreateDataColumn("col.cross.rate", GetType(String), Nothing, HorzAlignment.Near, ptGridColumnType.Normal, ptGridFormatType.normal, True, -1, FormatType.None, Nothing, -1, symbols, Nothing, Nothing, Nothing)
        view.CreateDataColumn("col.bid", GetType(Double), Nothing, HorzAlignment.Far, ptGridColumnType.HigherLowerColorStyle, ptGridFormatType.productPriceString, False, -1, FormatType.None, Nothing, -1, Nothing, "col.cross.rate", Nothing, Nothing)
        view.CreateDataColumn("col.ask", GetType(Double), Nothing, HorzAlignment.Far, ptGridColumnType.HigherLowerColorStyle, ptGridFormatType.productPriceString, False, -1, FormatType.None, Nothing, -1, Nothing, "col.cross.rate", Nothing, Nothing)
        If Main.workspace IsNot Nothing Then view.Style = Main.workspace.styles.grid
        view.CreateLayout(DockStyle.Fill, WordWrap.NoWrap)
        Controls.Add(PTQuoteGrid)
        Return view
    End Function

    ''' <summary>Writes the symbol's id, bid and ask into every row showing the symbol.</summary>
    Protected Sub UpdateRowsWithPrice(ByVal companyPrice As ICompanyPrices)
        Dim spot As Base.PricesDataProvider.SpotPrice = Base.PricesDataProvider.GetUpdatedSpotPrice(companyPrice)
        Dim key As New PTGridRow
        Dim values As New PTGridRow
        key("col.cross.rate") = companyPrice.Prices.SymbolLongName
        values("symID") = companyPrice.Symbol.ID
        values("col.bid") = spot.Bid
        values("col.ask") = spot.Ask
        PTQuoteGridView.MergeData(key, values, Nothing, False)
    End Sub

    ''' <summary>Adds the item that sets a price alert to the grid's menu; handler runs it.</summary>
    Protected Sub AddAlertMenuItem(ByVal view As PTGridDEView, ByVal handler As EventHandler)
        view.ContextMenu.MenuItems.Add(New MenuItem(mStrings.GetValue("menu.grid.set.alert"), handler))
    End Sub

    ''' <summary>Has the form fill in an alert for the row the menu was opened over, and sets it.</summary>
    Protected Sub AlertItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim alert As New Base.PTPriceAlert
        RaiseEvent OnBeforeAddAlert(sender, alert)
        If String.IsNullOrEmpty(alert.productLongName) Then Exit Sub
        Base.PTPriceAlert.Add(alert)
        Models.Application.ApplicationModel.Logger.WriteToLog(String.Format("Price alert set: {0} {1} at {2}", If(alert.isBuy, "buy", "sell"), alert.productLongName, alert.price),
                                                             EvtaTro.ProTrader.Model.Interfaces.LoggerConstants.LogLevel.Info)
    End Sub

    ''' <summary>Adds the item that opens the chart of the row's symbol to the grid's menu.</summary>
    Protected Sub AddShowChartMenuItem()
        PTQuoteGridView.ContextMenu.MenuItems.Add(New MenuItem(mStrings.GetValue("menu.grid.show.chart"), AddressOf ShowChartItem_Click))
    End Sub

    ''' <summary>The chart station of the row's symbol, once the user agrees to the chart disclaimer.</summary>
    Private Sub ShowChartItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim handle As Integer = PTQuoteGridView.MenuShownForRowHandle
        Dim longName As String = If(handle >= 0, TryCast(PTQuoteGridView.GetRowCellValue(handle, "col.cross.rate"), String), Nothing)
        If String.IsNullOrEmpty(longName) Then Exit Sub
        Dim chart As PTFormChartStation = Main.mainForm.ChartStationAfterDisclaimer()
        If chart Is Nothing Then Exit Sub
        chart.symbol = Models.Application.ApplicationModel.SymbolShortName(longName)
        Main.mainForm.OpenScreen(chart, GetType(Workspace.PTWorkspaceWinChartStation))
    End Sub

    ''' <summary>Tells the workspace the window's rows changed.</summary>
    Protected Sub NotifyWorkspaceChanged()
        RaiseEvent WorkspaceChanged(Me, EventArgs.Empty)
    End Sub

End Class
End Namespace
