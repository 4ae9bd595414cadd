Imports ProTrader.Controls
Imports ProTrader.Forms
Imports ProgramMain = ProTrader.Main.Main

''' <summary>The spot and CFD quote grids, opened from the main window against the stand-in server's moving prices.</summary>
Public Class QuoteGridTests
    Inherits MainWindowTests

    ''' <summary>Logs in, opens the main window and, from its menu, the screen titled by the key.</summary>
    Private Shared Function OpenGrid(ByVal user As String, ByVal password As String, ByVal titleKey As String) As PTFormCashQuoteExp
        LogIn(user, password)
        Menu(ProgramMain.Strings.GetValue(titleKey))
        Return ProgramMain.mainForm.MdiChildren.OfType(Of PTFormCashQuoteExp)().Last()
    End Function

    Private Shared Function Grid(ByVal form As Windows.Forms.Form) As PTGridDE
        Return form.Controls.OfType(Of PTGridDE)().Single()
    End Function

    Private Shared Function View(ByVal form As Windows.Forms.Form) As PTGridDEView
        Return DirectCast(Grid(form).MainView, PTGridDEView)
    End Function

    Private Shared Function Cell(ByVal form As Windows.Forms.Form, ByVal row As Integer, ByVal field As String) As String
        Return View(form).GetRowCellDisplayText(row, field)
    End Function

    Private Shared Function MenuEntry(ByVal form As Windows.Forms.Form, ByVal key As String) As Windows.Forms.MenuItem
        Return View(form).ContextMenu.MenuItems.Cast(Of Windows.Forms.MenuItem)().FirstOrDefault(Function(i) i.Text = ProgramMain.Strings.GetValue(key))
    End Function

    Private Shared Function AllPriced(ByVal form As Windows.Forms.Form) As Boolean
        Return Enumerable.Range(0, View(form).RowCount).All(Function(r) Cell(form, r, "col.bid") <> "" AndAlso Cell(form, r, "col.ask") <> "")
    End Function

    ''' <summary>The user picks the symbol in the row's combo box.</summary>
    Private Shared Sub PickSymbol(ByVal form As Windows.Forms.Form, ByVal row As Integer, ByVal symbol As String)
        Dim table As Windows.Forms.DataGridView = Grid(form).Controls.OfType(Of Windows.Forms.DataGridView)().Single()
        table.CurrentCell = table.Rows(row).Cells("col.cross.rate")
        table.BeginEdit(False)
        DirectCast(table.EditingControl, Windows.Forms.ComboBox).SelectedItem = symbol
        table.EndEdit()
    End Sub

    <Fact>
    Public Sub SpotAndCfdGrids_OpenWithTheirDefaultSymbols_BidAndAskFollowThePrices()
        Dim spot As PTFormCashQuoteExp = OpenGrid("trader", "trader1", "title.cash.quotes.spot")
        Dim traded = ProgramMain.ptApplication.companySymbols
        Dim expected = PTDefaultQuotes.SpotQuoteList.SelectMany(Function(code) traded.Where(Function(s) s.value = code).Select(Function(s) s.display).Take(1)).ToList()
        Assert.NotEmpty(expected)
        Assert.Equal(expected, Enumerable.Range(0, View(spot).RowCount).Select(Function(r) Cell(spot, r, "col.cross.rate")).ToList())
        Assert.Equal("Spot Quotes", spot.Text)

        WaitUntil(Function() AllPriced(spot))
        For r As Integer = 0 To View(spot).RowCount - 1
            Assert.True(CDbl(View(spot).GetRowCellValue(r, "col.bid")) < CDbl(View(spot).GetRowCellValue(r, "col.ask")))
        Next
        ' Each price has its symbol's decimals (USD/JPY 3, EUR/USD 5).
        Dim yen As Integer = expected.IndexOf("USD/JPY")
        Assert.Matches("^\d+\.\d{3}$", Cell(spot, yen, "col.ask"))
        Assert.Matches("^\d+\.\d{5}$", Cell(spot, expected.IndexOf("EUR/USD"), "col.ask"))
        Dim firstAsks As String = String.Join(" ", Enumerable.Range(0, View(spot).RowCount).Select(Function(r) Cell(spot, r, "col.ask")))
        WaitUntil(Function() String.Join(" ", Enumerable.Range(0, View(spot).RowCount).Select(Function(r) Cell(spot, r, "col.ask"))) <> firstAsks)

        ProgramMain.mainForm.MainMenuStrip.Items.OfType(Of Windows.Forms.ToolStripMenuItem)().SelectMany(Function(m) m.DropDownItems.OfType(Of Windows.Forms.ToolStripItem)()) _
            .First(Function(i) i.Text = ProgramMain.Strings.GetValue("title.cash.quotes.cfd")).PerformClick()
        Dim cfd As PTFormCashQuoteExp = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormCashQuoteExp)().Last()
        Dim expectedCfd = PTDefaultQuotes.DCFDQuoteList.SelectMany(Function(code) traded.Where(Function(s) s.value = code).Select(Function(s) s.display).Take(1)).ToList()
        Assert.Equal("CFD Quotes", cfd.Text)
        Assert.Equal(expectedCfd, Enumerable.Range(0, View(cfd).RowCount).Select(Function(r) Cell(cfd, r, "col.cross.rate")).ToList())
        WaitUntil(Function() AllPriced(cfd))
    End Sub

    <Fact>
    Public Sub Rows_SymbolPickedInTheCombo_AddedAndDeletedFromTheMenu_NoChartItemWithoutPremiumCharts()
        Dim form As PTFormCashQuoteExp = OpenGrid("client", "client1", "title.cash.quotes.spot")
        Dim quotes As PTGridDEView = View(form)
        Assert.False(ProgramMain.ptApplication.CanViewPremiumCharts)
        Assert.Null(MenuEntry(form, "menu.grid.show.chart"))
        WaitUntil(Function() AllPriced(form))
        Dim rows As Integer = quotes.RowCount
        Dim other As String = Cell(form, 1, "col.cross.rate")

        ' The row takes the picked symbol's prices at once, the same as the row already showing it.
        PickSymbol(form, 0, other)
        Assert.Equal(other, Cell(form, 0, "col.cross.rate"))
        Assert.Equal(quotes.GetRowCellValue(1, "symID"), quotes.GetRowCellValue(0, "symID"))
        Assert.Equal(Cell(form, 1, "col.ask"), Cell(form, 0, "col.ask"))

        MenuEntry(form, "menu.grid.add.row").PerformClick()
        Assert.Equal(rows + 1, quotes.RowCount)
        Assert.Equal("", Cell(form, rows, "col.cross.rate"))
        PickSymbol(form, rows, "EUR/USD")
        Assert.NotEqual("", Cell(form, rows, "col.ask"))

        ' Delete works on the row the menu was opened over.
        quotes.MenuShownForRowHandle = 0
        MenuEntry(form, "menu.grid.delete.row").PerformClick()
        Assert.Equal(rows, quotes.RowCount)
        Assert.Equal(other, Cell(form, 0, "col.cross.rate"))
        Assert.Equal("EUR/USD", Cell(form, rows - 1, "col.cross.rate"))
    End Sub

    <Fact>
    Public Sub RowMenu_AlertBuysAtTheAskSellsAtTheBid_ChartItemForPremiumCharts()
        Dim form As PTFormCashQuoteExp = OpenGrid("trader", "trader1", "title.cash.quotes.spot")
        Dim quotes As PTGridDEView = View(form)
        WaitUntil(Function() AllPriced(form))
        Assert.True(ProgramMain.ptApplication.CanViewPremiumCharts)
        Assert.NotNull(MenuEntry(form, "menu.grid.show.chart"))

        ' What the right button does over a cell: focus it and remember its row.
        quotes.FocusedRowHandle = 1
        quotes.FocusedColumn = quotes.Columns("col.ask")
        quotes.MenuShownForRowHandle = 1
        MenuEntry(form, "menu.grid.set.alert").PerformClick()
        Dim buy As Base.PTPriceAlert = Base.PTPriceAlert.Alerts.Last()
        Assert.True(buy.isBuy)
        Assert.True(buy.isCash)
        Assert.Equal(Cell(form, 1, "col.cross.rate"), buy.productLongName)
        Assert.Equal(Models.Application.ApplicationModel.SymbolShortName(buy.productLongName), buy.productShortName)
        Assert.Equal(CDbl(quotes.GetRowCellValue(1, "col.ask")), buy.price)

        quotes.FocusedColumn = quotes.Columns("col.cross.rate")
        MenuEntry(form, "menu.grid.set.alert").PerformClick()
        Dim sell As Base.PTPriceAlert = Base.PTPriceAlert.Alerts.Last()
        Assert.False(sell.isBuy)
        Assert.Equal(CDbl(quotes.GetRowCellValue(1, "col.bid")), sell.price)

    End Sub

End Class
