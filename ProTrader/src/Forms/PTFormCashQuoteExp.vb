' Shows a grid of cash quote rows (spot, CFD or empty) and keeps their bid and ask cells filled
' from price data. The constructor seeds rows from a default symbol list chosen by the quote type.
' Pushed prices run through OnFormUpdatePriceCore, then UpdateData, then BackgroundWork and
' PostBackgroundWork, with each step gated on the form being alive, not closing and having a
' window handle. A symbol change, a language change or the form becoming visible refreshes every
' row by fetching the current price once per distinct symbol under mSyncRoot. Once FormClosing
' sets mClosing, later updates and error messages are suppressed.
#Region " Imports "

Imports System.ComponentModel
Imports ProTrader.Utilities
Imports ProTrader.Custom
Imports ProTrader.Controls

#End Region

Namespace Forms
    Partial Public Class PTFormCashQuoteExp

#Region " Class Members "
        ''' <summary>
        ''' Picks both the default row list in CreateDefaultRows and the title in DefaultTitle, so
        ''' the constructor assigns it before CreateDefaultRows runs.
        ''' </summary>
        Private quoteType As PTDefaultQuotes.QuoteGridTypes = PTDefaultQuotes.QuoteGridTypes.CreateNew
        ''' <summary>
        ''' Set back to True on every live symbol change, inside the same lock as the Guid reset.
        ''' </summary>
        Protected mCenterATMRows As Boolean = True
        ''' <summary>
        ''' Replaced with a fresh Guid each time a row's symbol changes in live mode.
        ''' </summary>
        Protected mParametersGUID As Guid = Guid.NewGuid()
        Protected mFirstOnScroll As Boolean = True
        ''' <summary>
        ''' Guards whole-grid refreshes. SyncLock is reentrant on one thread, so the symbol-change
        ''' handler can hold it while BackgroundWork takes it again without deadlocking.
        ''' </summary>
        Protected mSyncRoot As Object = New Object
        ''' <summary>
        ''' Captured on the constructing thread and reapplied in BackgroundWork, so prices format
        ''' with the application's culture whichever thread runs the update; UpdateLanguage captures
        ''' them again.
        ''' </summary>
        Private currentApplicationCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Private currentApplicationUICulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentUICulture

#End Region

#Region " Class Constructors "

        Public Sub New()
            Me.New(False, True, PTDefaultQuotes.QuoteGridTypes.CreateNew)
        End Sub

        Public Sub New(ByVal dockableWindow As Boolean)
            Me.New(False, dockableWindow, PTDefaultQuotes.QuoteGridTypes.CreateNew)
        End Sub

        Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean, Optional ByVal handleConfigurationEvents As Boolean = False)
            Me.New(LoadedByWorkspace, dockableWindow, PTDefaultQuotes.QuoteGridTypes.CreateNew, handleConfigurationEvents)
        End Sub

        ''' <summary>
        ''' Every other constructor ends up here. Rows are seeded only outside design mode, so the
        ''' designer shows an empty grid.
        ''' </summary>
        Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean, ByVal quoteGridType As PTDefaultQuotes.QuoteGridTypes, Optional ByVal handleConfigurationEvents As Boolean = False)
            MyBase.New(LoadedByWorkspace, dockableWindow, handleConfigurationEvents)

            'This call is required by the Windows Form Designer.
            quoteType = quoteGridType
            InitializeComponent()
            'Add any initialization after the InitializeComponent() call
            If Not DesignMode Then
                CreateDefaultRows()
            End If
        End Sub

#End Region

#Region " Protected Properties "

        ''' <summary>
        ''' Overridable so a derived form can return False and keep the add-row and delete-row menu
        ''' items out of the grid's context menu.
        ''' </summary>
        Protected Overridable ReadOnly Property CanAddRemoveRows() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' For example, a Spot form gets the text for "title.cash.quotes.spot", and a CreateNew
        ''' form falls through to the generic title.
        ''' </summary>
        Protected Overrides ReadOnly Property DefaultTitle() As String
            Get
                Select Case quoteType
                    Case PTDefaultQuotes.QuoteGridTypes.Spot
                        Return mStrings.GetValue("title.cash.quotes.spot")
                    Case PTDefaultQuotes.QuoteGridTypes.CFD
                        Return mStrings.GetValue("title.cash.quotes.cfd")
                    Case Else
                        Return mStrings.GetValue("title.cash.quotes")
                End Select
            End Get
        End Property

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' Builds the grid's context menu: optional add and delete row items, an alert item, and a
        ''' chart item only when premium charts are allowed.
        ''' </summary>
        Protected Overrides Sub OnLoadCore()
            If CanAddRemoveRows Then
                PTQuoteGridView.ContextMenuCreateAddRowItem()
                PTQuoteGridView.ContextMenuCreateDeleteRowItem()
            End If
            AddAlertMenuItem(PTQuoteGridView, AddressOf AlertItem_Click)
            If Main.Main.ptApplication.CanViewPremiumCharts Then AddShowChartMenuItem()
        End Sub

        ''' <summary>
        ''' Drops pushed prices while the application is stopping, the form is closing or disposed,
        ''' or no handle exists yet, because grid updates would fail then.
        ''' </summary>
        Protected Overrides Sub OnFormUpdatePriceCore(ByVal companyPrice As IxroLor.ICompanyPrices)
            If Not DesignMode AndAlso Main.Main.ptApplication.running AndAlso Not Me.IsDisposed AndAlso Not mClosing AndAlso Me.IsHandleCreated Then
                UpdateData(companyPrice, False)
            End If
        End Sub

#End Region

#Region " Private Methods "

        ''' <summary>
        ''' mClosing is set only when the close has not been cancelled at this point; from then on
        ''' the update paths skip all work.
        ''' </summary>
        Private Sub PTFormCashQuoteExp_FormClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
            If Not (e.Cancel) Then mClosing = True
        End Sub

        ''' <summary>
        ''' In live mode the whole grid is refreshed with best-fit. In historical mode only the
        ''' changed row's cells are cleared, matched by its new symbol. Either way the workspace is
        ''' told it changed.
        ''' </summary>
        Private Sub PTQuoteGridView_SymbolComboValueChanged(ByVal sender As Object, ByVal e As PTGridDEView.SymbolComboEventArgs) Handles PTQuoteGridView.SymbolComboValueChanged
            If Not mIsHistoricalData Then
                SyncLock mSyncRoot
                    mParametersGUID = Guid.NewGuid()
                    mCenterATMRows = True
                    UpdateData(Nothing, True)
                End SyncLock
            Else
                ' clear all the values in the row so as to handle dropdown change for History Data tool
                Dim historyRowValues As New PTGridRow
                historyRowValues("col.cross.rate") = e.NewSymbol
                PTQuoteGridView.ClearColumnData(historyRowValues)
            End If
            NotifyWorkspaceChanged()
        End Sub

        ''' <summary>
        ''' Scans every data row's symID and returns on the first integer match. Rows whose symID
        ''' does not parse as an integer are skipped.
        ''' </summary>
        Protected Overrides Function HasSymbolForUpdate(ByVal Symbol As IxroLor.ISymbol) As Boolean
            Dim rowID As Integer
            For rowID = 0 To PTQuoteGridView.DataRowCount - 1
                Dim rowSymbolId As Integer
                If Integer.TryParse(PTQuoteGridView.GetRowCellValue(rowID, "symID").ToString, rowSymbolId) AndAlso _
                    rowSymbolId = Symbol.ID Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Passes the symbol's long name, or an empty string when companyPrice is Nothing, which
        ''' requests a refresh of every row. ClearBeforeMerge is always False from here.
        ''' </summary>
        Protected Overloads Sub UpdateData(ByRef companyPrice As IxroLor.ICompanyPrices, ByVal forceBestFit As Boolean)
            If Not DesignMode AndAlso Main.Main.ptApplication.running AndAlso Not Me.IsDisposed AndAlso Not mClosing AndAlso Me.IsHandleCreated Then
                Dim price As String = ""
                If companyPrice IsNot Nothing Then
                    price = companyPrice.Prices.SymbolLongName()
                End If
                UpdateData(price, companyPrice, False, forceBestFit)
            End If
        End Sub

        ''' <summary>
        ''' Runs the work on the caller's thread, then calls the post hook with the same symbol and
        ''' price reference.
        ''' </summary>
        Protected Overloads Sub UpdateData(ByVal symbol As String,
                                           ByRef companyPrice As IxroLor.ICompanyPrices, ByVal ClearBeforeMerge As Boolean, ByVal forceBestFit As Boolean)
            BackgroundWork(symbol, companyPrice, ClearBeforeMerge, forceBestFit)
            PostBackgroundWork(symbol, companyPrice)
        End Sub

        ''' <summary>
        ''' Empty hook for derived forms. Because companyPrice is ByRef, after a full refresh it
        ''' holds the last price fetched, not Nothing.
        ''' </summary>
        Protected Overridable Sub PostBackgroundWork(ByVal symbol As String, ByRef companyPrices As IxroLor.ICompanyPrices)

        End Sub

        ''' <summary>
        ''' Hidden forms do nothing unless forceBestFit is set. PTFormCashQuoteExp_VisibleChanged
        ''' refreshes the grid again once the form is shown.
        ''' </summary>
        Protected Overridable Sub BackgroundWork(ByVal symbol As String,
                                                    ByRef companyPrice As IxroLor.ICompanyPrices, ByVal ClearBeforeMerge As Boolean, ByVal forceBestFit As Boolean)
            If forceBestFit OrElse Me.Visible Then
                'instances throw Forms to different culture. Reset the culture when woking in the thread
                Threading.Thread.CurrentThread.CurrentCulture = currentApplicationCulture
                Threading.Thread.CurrentThread.CurrentUICulture = currentApplicationUICulture
                Try
                    If companyPrice IsNot Nothing Then
                        UpdateRowsWithPrice(companyPrice)
                    Else
                        SyncLock mSyncRoot
                            ' Each distinct display text is fetched only once. Rows EUR/USD,
                            ' GBP/USD, EUR/USD cause two GetCurrentPrice calls, not three.
                            Dim symbols As New List(Of String)
                            For rowIndex = 0 To PTQuoteGridView.RowCount - 1
                                Dim rowSymbol As String = PTQuoteGridView.GetRowCellDisplayText(rowIndex, "col.cross.rate")
                                If Not symbols.Contains(rowSymbol) Then
                                    symbols.Add(rowSymbol)
                                    ' This assignment writes through the ByRef parameter into the
                                    ' caller's variable. Symbols with no current price are
                                    ' skipped.
                                    companyPrice = mApplication.GetCurrentPrice(rowSymbol)
                                    If companyPrice IsNot Nothing Then UpdateRowsWithPrice(companyPrice)
                                End If
                            Next
                        End SyncLock
                    End If
                    If forceBestFit Then PTQuoteGridView.BestFitColumns()
                Catch ex As Exception
                    ' Failures are reported only as debug messages, and only while the application
                    ' runs and the form is not closing.
                    If mApplication.running And Not mClosing Then Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Fetches prices for the listed symbols through PTPricesAsync, which reports back to
        ''' PricesLoaded through the delegate.
        ''' </summary>
        Private Sub LoadPricesAsync(ByVal listSymbols As List(Of String))
            Dim dlgPricesLoaded As New PTPricesAsync.PricesLoadedDelegate(AddressOf PricesLoaded)
            Dim async As New PTPricesAsync(Models.Application.ApplicationModel.FxbRemoteCurrent, listSymbols, dlgPricesLoaded)
            async.Start()
        End Sub

        ''' <summary>
        ''' Fills only rows whose ask cell is Nothing, DBNull or empty, so rows that already show a
        ''' price keep it. Nothing is done in historical mode or for a null list.
        ''' </summary>
        Private Sub PricesLoaded(ByVal listSymbols As List(Of IxroLor.ICompanyPrices))
            If listSymbols IsNot Nothing AndAlso
                Not mIsHistoricalData Then
                For Each companyPrice As IxroLor.ICompanyPrices In listSymbols
                    Dim quotePrice As IxroLor.ICompanyPrices = companyPrice
                    ' A failure for one price is logged at debug level and the loop moves on to
                    ' the next price.
                    Try
                        For rowID = 0 To PTQuoteGridView.RowCount - 1
                            If PTQuoteGridView.GetRowCellDisplayText(rowID, "col.cross.rate") = quotePrice.Prices.SymbolLongName AndAlso
                                (PTQuoteGridView.GetRowCellValue(rowID, "col.ask") Is Nothing OrElse
                                 DBNull.Equals(DBNull.Value, PTQuoteGridView.GetRowCellValue(rowID, "col.ask")) OrElse
                                 CStr(PTQuoteGridView.GetRowCellValue(rowID, "col.ask")).Length = 0) Then
                                ' Goes straight to BackgroundWork, so the Visible check there
                                ' still applies and no best-fit is done.
                                BackgroundWork(quotePrice.Prices.SymbolLongName, quotePrice, False, False)
                            End If
                        Next
                    Catch ex As Exception
                        If mApplication.running And Not mClosing Then
                            Models.Application.ApplicationModel.Logger.WriteToLog("PTFormCashQuoteExp.PricesLoaded failed" & ex.Message,
                                                               EvtaTro.ProTrader.Model.Interfaces.LoggerConstants.LogLevel.Debug)
                        End If
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' CreateNew and any other type return at once, leaving the grid empty. Each default symbol
        ''' is matched case-insensitively against the application's symbol values. The first match
        ''' adds one row showing its display text, and list entries with no match add no row.
        ''' </summary>
        Private Sub CreateDefaultRows()
            Dim QuoteList As List(Of String)
            Select Case quoteType
                Case PTDefaultQuotes.QuoteGridTypes.Spot
                    QuoteList = PTDefaultQuotes.SpotQuoteList
                Case PTDefaultQuotes.QuoteGridTypes.CFD
                    QuoteList = PTDefaultQuotes.DCFDQuoteList
                Case Else
                    Return
            End Select
            Try
                PTQuoteGrid.SuspendLayout()
                For Each companySymbol In QuoteList
                    For Each symbolItem In mApplication.companySymbols
                        If symbolItem.value.Equals(companySymbol, StringComparison.OrdinalIgnoreCase) Then
                            Dim NewRow As New PTGridRow
                            NewRow("col.cross.rate") = symbolItem.display
                            PTQuoteGridView.AddData(NewRow)
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception
                Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex)
            Finally
                ' In Finally, so layout resumes even when adding rows throws.
                PTQuoteGrid.ResumeLayout()
            End Try
        End Sub

        ''' <summary>
        ''' Cultures are captured again before the forced refresh, so BackgroundWork formats prices
        ''' in the new language. The base update runs afterwards.
        ''' </summary>
        Public Overrides Sub UpdateLanguage()
            currentApplicationCulture = Threading.Thread.CurrentThread.CurrentCulture
            currentApplicationUICulture = Threading.Thread.CurrentThread.CurrentUICulture
            UpdateData(Nothing, True)
            MyBase.UpdateLanguage()
        End Sub

        ''' <summary>
        ''' Registers the short name of each known row symbol for price raising. Unknown long names
        ''' are logged once each through the HashSet and their rows are removed.
        ''' </summary>
        Private Sub UpdateCashGrid()
            Dim pairsWithError As New HashSet(Of String)
            For rowID = 0 To PTQuoteGridView.RowCount - 1
                Try
                    Dim productLongName As String = PTQuoteGridView.GetRowCellDisplayText(rowID, "col.cross.rate")
                    Dim productShortName As String
                    If productLongName.Length > 0 Then
                        If Models.Application.ApplicationModel.SymbolsCompany.Contains(productLongName) Then
                            productShortName = Models.Application.ApplicationModel.SymbolShortName(productLongName)
                        Else
                            'Only log the first time
                            If pairsWithError.Add(productLongName) Then
                                Models.Application.ApplicationModel.Logger.WriteToLog(String.Format("PTFormCashQuoteExp: Symbol '{0}' not in available list, removing row(s)",
                                                                      productLongName), EvtaTro.ProTrader.Model.Interfaces.LoggerConstants.LogLevel.Debug)
                            End If
                        End If
                    End If
                    If Not String.IsNullOrEmpty(productShortName) Then
                        mApplication.AddSymbolToRaise(productShortName)
                    End If
                Catch ex As Exception
                    'Ignore
                End Try
            Next
            ' Rows are removed only after the index loop, because removing them inside it would
            ' shift the row indexes being walked.
            If pairsWithError.Count > 0 Then
                For Each product In pairsWithError
                    Dim rows As New PTGridRow
                    rows("col.cross.rate") = product
                    PTQuoteGridView.RemoveDataRows(rows)
                Next
            End If
        End Sub


#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Runs only when the clicked item belongs to this grid's context menu and a row was
        ''' recorded; Integer.MinValue marks no row. With the ask column focused the alert is a buy
        ''' at the ask, and any other column gives a sell at the bid. For example, focusing bid at
        ''' 1.2345 gives isBuy False and price 1.2345.
        ''' </summary>
        Private Sub PTFormCashQuoteExp_OnBeforeAddAlert(ByVal sender As Object, ByRef alert As Base.PTPriceAlert) Handles Me.OnBeforeAddAlert
            ' avoid a potential for multiple handlers because of some other view instance.
            If Me.PTQuoteGridView.ContextMenu.Equals(CType(sender, MenuItem).Parent) AndAlso Me.PTQuoteGridView.MenuShownForRowHandle <> Integer.MinValue Then
                Dim isBuy As Boolean = (Me.PTQuoteGridView.FocusedColumn.FieldName = "col.ask")
                Dim price As Double
                If isBuy Then
                    price = ProTrader.Utilities.Conversion.StrToDouble(Me.PTQuoteGridView.GetRowCellValue(Me.PTQuoteGridView.MenuShownForRowHandle, "col.ask").ToString)
                Else
                    price = ProTrader.Utilities.Conversion.StrToDouble(Me.PTQuoteGridView.GetRowCellValue(Me.PTQuoteGridView.MenuShownForRowHandle, "col.bid").ToString)
                End If
                With alert
                    .productLongName = TryCast(Me.PTQuoteGridView.GetRowCellValue(Me.PTQuoteGridView.MenuShownForRowHandle, "col.cross.rate"), String)
                    .productShortName = Models.Application.ApplicationModel.SymbolShortName(.productLongName)
                    .isCash = True
                    .isBuy = isBuy
                    .price = price
                End With
            End If
        End Sub


        ''' <summary>
        ''' Hidden forms skip price work in BackgroundWork, so becoming visible triggers a full
        ''' refresh with Nothing.
        ''' </summary>
        Private Sub PTFormCashQuoteExp_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
            If Me.Visible Then OnFormUpdatePrice(Nothing)
        End Sub

#End Region

    End Class
End Namespace
