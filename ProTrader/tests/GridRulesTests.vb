Imports DevExpress.Utils
Imports ProTrader.Controls
Imports ProgramMain = ProTrader.Main.Main

''' <summary>The rules of the program's grid view that the quote grid and the order summary rest on.</summary>
Public Class GridRulesTests
    Implements IDisposable

    Private ReadOnly mCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
    Private ReadOnly mView As New PTGridDEView()

    Public Sub New()
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ProgramMain.Strings = New ProTrader.Strings.PTStrings("en")
        Dim symbols As IxroLor.ISymbolCollection = New MelneVio.CSymbolCollection()
        For Each s In {("EURUSD", "EUR/USD", 5), ("USDJPY", "USD/JPY", 3)}
            Dim symbol As IxroLor.ISymbol = New MelneVio.CSymbol()
            symbol.Symbol = s.Item1
            symbol.SymbolLongName = s.Item2
            symbol.DecimalPlaces = s.Item3
            symbols.Add(symbol)
        Next
        Models.Application.ApplicationModel.SymbolsCompany = symbols

        Dim grid As New PTGridDE()
        grid.MainView = mView
        Column("id", GetType(String), ptGridColumnType.notShownInGrid, ptGridFormatType.normal, Nothing)
        Column("col.product", GetType(String), ptGridColumnType.Normal, ptGridFormatType.normal, Nothing)
        Column("col.requested.price", GetType(Double), ptGridColumnType.HigherLowerColorStyle, ptGridFormatType.productPriceString, "col.product")
        Column("strike_precision", GetType(Integer), ptGridColumnType.notShownInGrid, ptGridFormatType.normal, Nothing)
        Column("col.strike", GetType(Decimal), ptGridColumnType.Normal, ptGridFormatType.strikePriceString, "strike_precision")
        Column("col.qty.total", GetType(Long), ptGridColumnType.Normal, ptGridFormatType.fixedFormatString, "{0,0:N0}")
        Column("col.buy.or.sell", GetType(String), ptGridColumnType.Normal, ptGridFormatType.ResourceDisplayString, Nothing)
        mView.CreateLayout(System.Windows.Forms.DockStyle.Fill, WordWrap.Wrap)
    End Sub

    Private Sub Column(ByVal name As String, ByVal type As Type, ByVal columnType As ptGridColumnType, ByVal format As ptGridFormatType, ByVal parameter As String)
        mView.CreateDataColumn(name, type, Nothing, HorzAlignment.Far, columnType, format, False, -1, FormatType.None, Nothing, -1, Nothing, parameter, Nothing, Nothing)
    End Sub

    Private Sub AddRow(ByVal id As String, ByVal product As String, ByVal price As Double)
        Dim row As New PTGridRow
        row("id") = id
        row("col.product") = product
        row("col.requested.price") = price
        mView.AddData(row, False)
    End Sub

    Private Function Cell(ByVal row As Integer, ByVal field As String) As String
        Return mView.GetRowCellDisplayText(row, field)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Threading.Thread.CurrentThread.CurrentCulture = mCulture
        Models.Application.ApplicationModel.SymbolsCompany = Nothing
    End Sub

    <Fact>
    Public Sub CellTexts_PricesTakeTheirSymbolsDecimals_OtherFormatsByTheirColumn()
        AddRow("1", "EUR/USD", 1.0851)
        AddRow("2", "USD/JPY", 151.2)
        AddRow("3", "USD", 1.5)
        Dim extra As New PTGridRow
        extra("strike_precision") = 4
        extra("col.strike") = 1.1D
        extra("col.qty.total") = 1234567L
        extra("col.buy.or.sell") = "lbl.order.buy"
        mView.MergeData(New PTGridRow From {{"id", "1"}}, extra, Nothing, False)

        Assert.Equal("1.08510", Cell(0, "col.requested.price"))
        Assert.Equal("151.200", Cell(1, "col.requested.price"))
        ' A fill's currency is no symbol: the plain number.
        Assert.Equal("1.5", Cell(2, "col.requested.price"))
        Assert.Equal("1.1000", Cell(0, "col.strike"))
        Assert.Equal("1,234,567", Cell(0, "col.qty.total"))
        Assert.Equal("Buy", Cell(0, "col.buy.or.sell"))
        Assert.Equal("", Cell(1, "col.strike"))
    End Sub

    <Fact>
    Public Sub MergeData_ChangesEveryRowOfTheKey_AddsOnlyWhenAsked_ClearAndRemoveByKey()
        AddRow("1", "EUR/USD", 1.08)
        AddRow("2", "EUR/USD", 1.08)
        AddRow("3", "USD/JPY", 151.2)
        Dim euro As New PTGridRow From {{"col.product", "EUR/USD"}}

        mView.MergeData(euro, New PTGridRow From {{"col.requested.price", 1.09}}, Nothing, False)
        Assert.Equal(1.09, mView.GetRowCellValue(0, "col.requested.price"))
        Assert.Equal(1.09, mView.GetRowCellValue(1, "col.requested.price"))
        Assert.Equal(151.2, mView.GetRowCellValue(2, "col.requested.price"))

        Dim missing As New PTGridRow From {{"id", "9"}}
        mView.MergeData(missing, New PTGridRow From {{"col.requested.price", 1.3}}, Nothing, False)
        Assert.Equal(3, mView.RowCount)
        ' Added from the whole row, the key and the new cells, in that order; "" empties a number.
        mView.MergeData(missing, New PTGridRow From {{"col.requested.price", 1.3}, {"strike_precision", ""}},
                        New PTGridRow From {{"id", "0"}, {"col.product", "GBP/USD"}, {"strike_precision", 2}}, True)
        Assert.Equal(4, mView.RowCount)
        Assert.Equal("9", mView.GetRowCellValue(3, "id"))
        Assert.Equal("GBP/USD", mView.GetRowCellValue(3, "col.product"))
        Assert.Equal(1.3, mView.GetRowCellValue(3, "col.requested.price"))
        Assert.Equal(DBNull.Value, mView.GetRowCellValue(3, "strike_precision"))

        mView.ClearColumnData(New PTGridRow From {{"col.product", "USD/JPY"}})
        Assert.Equal("USD/JPY", mView.GetRowCellValue(2, "col.product"))
        Assert.Equal(DBNull.Value, mView.GetRowCellValue(2, "col.requested.price"))
        Assert.Equal(DBNull.Value, mView.GetRowCellValue(2, "id"))

        mView.RemoveDataRows(euro)
        Assert.Equal(2, mView.RowCount)
        Assert.Equal("USD/JPY", mView.GetRowCellValue(0, "col.product"))
    End Sub

End Class
