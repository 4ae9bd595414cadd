' Shows a batch of orders in a grid, lets the user optionally set one lot size for every open
' order, then places the whole batch and fills each row with its outcome. The constructor keeps
' the order collection, sizes the open orders and builds the grid through createGrid, whose
' columns depend on the collection type and the order types; every row is keyed by the order's
' client order ID so later merges can find it. Until the batch is placed, price updates from the
' PTFormPrices base rewrite the requested price of each matching order and its grid cell. Clicking
' execute hands the collection to a new PTOrder, whose BTLPlaceOrderStatus event is marshalled to
' the UI thread, merged row by row through AddUpdateRow, and followed by a form reset that brings
' back the OK button.
Imports ProTrader.Base
Imports IxroLor
Imports Models

Namespace Forms
Public Class PTFormOrderResult
    Inherits PTFormPrices

    Private formShown As Boolean = False
    ''' <summary>
    ''' Created only when the batch is placed; WithEvents routes its BTLPlaceOrderStatus event to
    ''' the handler below, and a non-Nothing value also makes HasSymbolForUpdate stop accepting
    ''' price updates.
    ''' </summary>
    Private WithEvents m_order As PTOrder

    ''' <summary>
    ''' Returns the same collection the form was built with, so callers see any quantity and
    ''' requested price the form has written into its orders.
    ''' </summary>
    Public ReadOnly Property ProcessingOrders() As BridgeTraderInterfaces.IOrders
        Get
            Return m_orders
        End Get
    End Property

    Public Sub New()
        ' Parameterless form: with no orders the full constructor closes the form whenever it is
        ' not in design mode.
        MyClass.New(False, False, Nothing, False, PTOrder.orderMethods.unspecified)
    End Sub

    ''' <summary>
    ''' allowLotEditing shows the lots combo and forces every open order to the default lot size;
    ''' orderMethod is kept for placing the batch; AppendTitle is added after the order count in the
    ''' window title.
    ''' </summary>
    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean, ByVal OrdersToProcess As BridgeTraderInterfaces.IOrders, ByVal allowLotEditing As Boolean, ByVal orderMethod As PTOrder.orderMethods, Optional ByVal AppendTitle As String = "")
        MyBase.New(LoadedByWorkspace, dockableWindow, False)

        InitializeComponent()

        ' Workspace language changes rerun UpdateLanguage, which also rewrites the request text of
        ' close and cancel rows once the grid exists.
        If Main.workspace IsNot Nothing Then AddHandler Main.workspace.OnLanguageUpdate, AddressOf UpdateLanguage

        If DesignMode = False Then

            m_orders = OrdersToProcess
            ' An absent or empty batch leaves nothing to show or place, so the form closes itself
            ' before any control is configured.
            If m_orders Is Nothing OrElse m_orders.Count = 0 Then
                Me.Close()
                Exit Sub
            End If

            ' Example: three orders with AppendTitle "EUR" give " (3) - EUR", which DefaultTitle
            ' appends to the localized summary title.
            m_titleAppend = " (" & m_orders.Count & ")"
            If AppendTitle <> "" Then
                m_titleAppend &= " - " & AppendTitle
            End If

            If allowLotEditing Then
                Me.lblLots.Visible = True
                Me.cboLots.Visible = True
                PTListItem(Of Long).SetControl(Me.cboLots, Main.ptApplication.GetLotSizeList(False), -1)
                Dim lotSize = Main.ptApplication.GetDefaultLotSize()
                ' A missing or non-positive default falls back to one lot, so open orders never
                ' start with a zero or negative quantity.
                If lotSize <= 0 Then
                    lotSize = 1
                End If
                Me.cboLots.Text = lotSize.ToString()

                'Update the quantities for all orders to this lot size
                For Each order As BridgeTraderInterfaces.IOrder In m_orders
                    ' Only open orders get the lot size; close and cancel orders keep whatever
                    ' quantity they already carry.
                    If TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then DirectCast(order, BridgeTraderInterfaces.IOrderOpen).Quantity = lotSize
                Next
            Else
                Me.lblLots.Visible = False
                Me.cboLots.Visible = False
            End If

            m_orderMethod = orderMethod
            ' Before placing, the user can only execute or dismiss; OK appears once the batch has
            ' been sent.
            ButtonOK.Visible = False
            btnPlaceOrder.Visible = True
            btnDismiss.Visible = True

            ' Built after the quantities are set, so the first rows already show the chosen lot
            ' size and its total.
            createGrid()
        End If


    End Sub

    ''' <summary>
    ''' Builds the localized request text: close and cancel orders give the action title followed by
    ''' their OpenTransactionNumber, open orders give BUY or SELL in upper case, and anything else,
    ''' including Nothing, gives an empty string.
    ''' </summary>
    Private Function OrderActionString(ByVal order As BridgeTraderInterfaces.IOrder) As String

        OrderActionString = ""

        If order Is Nothing = False Then
            If TypeOf order Is BridgeTraderInterfaces.IOrderClose Then
                OrderActionString = mStrings.GetValue("title.close.order") & " " & DirectCast(order, BridgeTraderInterfaces.IOrderClose).OpenTransactionNumber
            ElseIf TypeOf order Is BridgeTraderInterfaces.IOrderCancel Then
                OrderActionString = mStrings.GetValue("title.cancel.order") & " " & DirectCast(order, BridgeTraderInterfaces.IOrderCancel).OpenTransactionNumber
            ElseIf TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then
                Dim orderopn As BridgeTraderInterfaces.IOrderOpen = order
                If orderopn.BuyIndicator = BridgeTraderInterfaces.BridgeTraderBuyIndicator.Buy Then
                    OrderActionString = mStrings.GetValue("lbl.buy").ToUpper
                Else
                    OrderActionString = mStrings.GetValue("lbl.sell").ToUpper
                End If
            End If
        End If

    End Function

#Region "PROPERTIES"
    ''' <summary>
    ''' The batch shown and placed by this form; set once in the constructor and walked by the grid,
    ''' price, language and lot updates.
    ''' </summary>
    Private m_orders As BridgeTraderInterfaces.IOrders

#End Region

#Region "Create Grid"

    ''' <summary>
    ''' Set after the first fill of the grid; lot and language updates do nothing before that, since
    ''' their MergeData calls need rows to match.
    ''' </summary>
    Dim m_gridInitialized As Boolean = False
    ''' <summary>
    ''' Chooses the columns from the collection type and the order types, defines them in display
    ''' order, then adds one row per order inside a single data update.
    ''' </summary>
    Private Sub createGrid()
        If DesignMode Then Exit Sub

        If PTOrderResultGrid Is Nothing Then Exit Sub

        'Calculate which grid columns need to be filled
        Dim showGroupNumber As Boolean = False
        Dim showContract As Boolean = False
        Dim showOptionDetail As Boolean = False

        ' Group collections add a group order number column, which AddUpdateRow fills only with a
        ' positive group number.
        If TypeOf m_orders Is BridgeTraderInterfaces.IOrdersGroupClose OrElse TypeOf m_orders Is BridgeTraderInterfaces.IOrdersGroupOpen Then
            showGroupNumber = True
        End If

        ' Close collections, or any close or cancel order found below, add the request column that
        ' holds OrderActionString.
        If TypeOf m_orders Is BridgeTraderInterfaces.IOrdersClose OrElse TypeOf m_orders Is BridgeTraderInterfaces.IOrdersGroupClose Then
            showContract = True
        End If

        For Each order As BridgeTraderInterfaces.IOrder In m_orders

            If TypeOf order Is BridgeTraderInterfaces.IOrderClose OrElse TypeOf order Is BridgeTraderInterfaces.IOrderCancel Then
                'Order to close and cancel orders show the contract number
                showContract = True
            End If

            If TypeOf order Is BridgeTraderInterfaces.IOrderOpenOption Then
                'Open option have strike and expiry information
                showOptionDetail = True
            End If
        Next

        '
        'Decide on column settings
        '
        'Create the grid
        PTOrderResultGridView.CreateDataColumn("orderID", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.notShownInGrid, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)

        ' Every row is keyed by the hidden orderID column defined just above; all later MergeData
        ' calls look rows up by it.
        If showContract = True Then PTOrderResultGridView.CreateDataColumn("col.request", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)

        PTOrderResultGridView.CreateDataColumn("col.buy.or.sell", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.ResourceDisplayString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        PTOrderResultGridView.CreateDataColumn("col.product", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        ' The raw lot count stays hidden; the visible quantity is col.qty.total, lots times
        ' contract size, shown with thousands separators and no decimals.
        PTOrderResultGridView.CreateDataColumn("col.quantity", GetType(Int32), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.notShownInGrid, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        PTOrderResultGridView.CreateDataColumn("col.qty.total", GetType(Decimal), Nothing, DevExpress.Utils.HorzAlignment.Center, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.fixedFormatString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, "{0,0:N0}", Nothing, Nothing)

        If showOptionDetail = True Then
            ' strike_precision is a hidden per-row decimal count that the strike column names as
            ' its format source, so each strike is shown with its own precision.
            PTOrderResultGridView.CreateDataColumn("strike_precision", GetType(Object), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.notShownInGrid, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
            PTOrderResultGridView.CreateDataColumn("col.strike", GetType(Decimal), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.strikePriceString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, "strike_precision", Nothing, Nothing)
            PTOrderResultGridView.CreateDataColumn("col.expiry", GetType(Date), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
            PTOrderResultGridView.CreateDataColumn("col.option.type", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.ResourceDisplayString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        End If

        ' Both price columns name col.product as their format source, so each price is formatted
        ' for the row's product; the requested price column also uses the HigherLowerColorStyle
        ' column type.
        PTOrderResultGridView.CreateDataColumn("col.requested.price", GetType(Decimal), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.HigherLowerColorStyle, ProTrader.Controls.ptGridFormatType.productPriceString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, "col.product", Nothing, Nothing)
        PTOrderResultGridView.CreateDataColumn("col.filled", GetType(Decimal), Nothing, DevExpress.Utils.HorzAlignment.Far, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.productPriceString, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, "col.product", Nothing, Nothing)

        If showGroupNumber = True Then PTOrderResultGridView.CreateDataColumn("col.group.order.number", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)

        PTOrderResultGridView.CreateDataColumn("col.order.number", GetType(Int32), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)
        PTOrderResultGridView.CreateDataColumn("col.result", GetType(String), Nothing, DevExpress.Utils.HorzAlignment.Near, ProTrader.Controls.ptGridColumnType.Normal, ProTrader.Controls.ptGridFormatType.normal, False, -1, DevExpress.Utils.FormatType.None, Nothing, -1, Nothing, Nothing, Nothing, Nothing)

        PTOrderResultGridView.CreateLayout(System.Windows.Forms.DockStyle.Fill, DevExpress.Utils.WordWrap.Wrap)

        '
        'Create the data
        '
        If m_orders IsNot Nothing Then
            ' Rows are added between BeginDataUpdate and EndDataUpdate, with columns best-fitted
            ' to the filled data before the grid refreshes.
            PTOrderResultGridView.BeginDataUpdate()

            ' ButtonOK is hidden at this point as well; ResetFormUI enables it again after the
            ' batch result arrives.
            ButtonOK.Enabled = False

            For Each order As BridgeTraderInterfaces.IOrder In m_orders
                setRowData(order)
            Next

            PTOrderResultGridView.BestFitColumns()
            PTOrderResultGridView.EndDataUpdate()

            m_gridInitialized = True
        End If

    End Sub

    '
    'RawData Functions
    '
    Private Function getRowData(ByRef order As BridgeTraderInterfaces.IOrder) As Controls.PTGridRow
        ' Builds the full row for one order. Close orders take their side, product and total from
        ' the open position they close, with the side reversed (a buy position gives a sell row);
        ' open orders take them from the order itself. Cancel orders get only the ID and request
        ' text, and a Nothing order yields just an empty ID and side.
        Dim buyOrSell As String = ""

        Dim result As New Controls.PTGridRow

        result("orderID") = GetOrderID(order)

        If TypeOf order Is BridgeTraderInterfaces.IOrderClose OrElse TypeOf order Is BridgeTraderInterfaces.IOrderCancel Then

            result("col.request") = OrderActionString(order)

            If TypeOf order Is BridgeTraderInterfaces.IOrderClose Then
                Dim closeOrder As BridgeTraderInterfaces.IOrderClose = order
                result("col.quantity") = closeOrder.Quantity

                Dim openPosition As BridgeTraderInterfaces.IBTOpenPosition = Nothing

                ' Each lookup sits in its own Try, so one missing value blanks only its cell; if
                ' GetOpenPosition fails, openPosition stays Nothing and the later blocks leave
                ' their cells empty too.
                Try
                    openPosition = Main.ptApplication.bridgeTrader.Accounts.GetOpenPosition(closeOrder.OpenTransactionNumber)

                    If openPosition.isBuy Then
                        buyOrSell = "lbl.order.sell"
                    Else
                        buyOrSell = "lbl.order.buy"
                    End If
                Catch ex As Exception
                End Try

                Try
                    result("col.product") = Application.ApplicationModel.SymbolLongName(openPosition.Product)
                Catch ex As Exception
                End Try

                Try
                    ' An unset close quantity falls back to the position's full quantity. Example:
                    ' no quantity, a position of 2 lots and contract size 100,000 give 200,000.
                    result("col.qty.total") = closeOrder.Quantity.GetValueOrDefault(openPosition.Quantity) * openPosition.ContractSize
                Catch ex As Exception
                End Try

                Try
                    result("col.requested.price") = closeOrder.RequestedPrice.GetValueOrDefault
                Catch ex As Exception
                End Try

            End If

        ElseIf TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then
            Dim openOrder As BridgeTraderInterfaces.IOrderOpen = order

            result("col.quantity") = openOrder.Quantity
            ' Contract size is looked up per symbol; for example 3 lots at a contract size of
            ' 1,000 show 3,000.
            result("col.qty.total") = openOrder.Quantity * Main.ptApplication.ContractSize(openOrder.Symbol, Nothing)

            If openOrder.BuyIndicator = BridgeTraderInterfaces.BridgeTraderBuyIndicator.Buy Then
                buyOrSell = "lbl.order.buy"
            Else
                buyOrSell = "lbl.order.sell"
            End If

            result("col.product") = Application.ApplicationModel.SymbolLongName(openOrder.Symbol)
            result("col.requested.price") = openOrder.RequestedPrice.GetValueOrDefault

            If TypeOf openOrder Is BridgeTraderInterfaces.IOrderOpenOption Then
                Dim optionOrder As BridgeTraderInterfaces.IOrderOpenOption = openOrder

                ' Strike decimal places are looked up per symbol and expiry and feed the strike
                ' column's format.
                result("strike_precision") = Application.ApplicationModel.GetStrikeDecimalPlaces(optionOrder.Symbol, optionOrder.ExpireDate)
                result("col.strike") = optionOrder.Strike
                result("col.expiry") = optionOrder.ExpireDate

                Dim optionType As String = ""
                ' Option type is stored as a resource key, which the column's
                ' ResourceDisplayString format turns into text.
                If optionOrder.OptionType = BridgeTraderInterfaces.BridgeTraderOptionType.Call Then
                    optionType = "lbl.call"
                Else
                    optionType = "lbl.put"
                End If
                result("col.option.type") = optionType
            End If
        End If

        ' Set after both branches so every row gets a side key, empty when the order type or
        ' position lookup gave none.
        result("col.buy.or.sell") = buyOrSell

        Return result
    End Function

    Private Sub setRowData(ByRef order As BridgeTraderInterfaces.IOrder)
        Dim mydata As Controls.PTGridRow = getRowData(order)
        ' Rows are added without key matching; createGrid is the only caller, once per order.
        PTOrderResultGridView.AddData(mydata, False)
    End Sub


    ''' <summary>
    ''' Receives the batch outcome: each order is merged into its row with its ExecutionResult,
    ''' results not tied to an order are added with no order, and a non-empty ExceptionMessage is
    ''' shown as an error instead.
    ''' </summary>
    Private Sub m_order_BTLPlaceOrderStatus(ByVal sender As Object, ByVal e As PTOrder.BTLPlaceOrderStatusEventArgs) Handles m_order.BTLPlaceOrderStatus
        ' The status comes on the thread that placed the batch; the grid changes on the window's.
        If InvokeRequired Then
            ' Invoke re-enters this handler on the UI thread and waits for it; a disposed form is
            ' skipped because invoking on it would throw.
            If Not IsDisposed Then Invoke(New Action(Of Object, PTOrder.BTLPlaceOrderStatusEventArgs)(AddressOf m_order_BTLPlaceOrderStatus), sender, e)
            Exit Sub
        End If
        Try
            If e.ExceptionMessage = "" Then
                Try
                    'Insert one grid row per order
                    For i = 0 To e.Orders.Count - 1
                        AddUpdateRow(e.Orders(i), e.Orders.Item(i).ExecutionResult)
                    Next

                    If e.Orders.UnknownResults IsNot Nothing Then
                        For Each result In e.Orders.UnknownResults
                            ' With no order, GetOrderID falls back to the result's ClientOrderID
                            ' for the row key.
                            AddUpdateRow(Nothing, result)
                        Next
                    End If

                Catch ex As Exception
                    Me.AlertException(ex)
                End Try
            Else
                Me.AlertException(New Exception(e.ExceptionMessage))
            End If
        Finally
            ' In Finally so the form is reset whether the results were applied, the batch was
            ' rejected, or merging threw.
            Me.ResetForm()
        End Try
    End Sub

    ''' <summary>
    ''' Shows the error in a message box with its status token.
    ''' </summary>
    Protected Overrides Sub AlertExceptionUI(ByVal statusToken As String, ByVal exCaught As System.Exception)
        mMsgBox.ErrorMsg(statusToken, exCaught)
    End Sub

    ''' <summary>
    ''' Stops the wait animation started when the batch was placed and makes the OK button visible
    ''' and usable for closing the form.
    ''' </summary>
    Protected Overrides Sub ResetFormUI()
        MyBase.ResetFormUI()

        WaitingControl1.StopAnimation()
        ButtonOK.Visible = True
        ButtonOK.Enabled = True
    End Sub


#End Region

#Region "Language"

    ''' <summary>
    ''' Relabels the lots caption and buttons, then, once the grid exists, rewrites the request text
    ''' of every close and cancel row in the current language before the base class runs its own
    ''' update.
    ''' </summary>
    Public Overrides Sub UpdateLanguage()

        If DesignMode Then Exit Sub

        lblLots.Text = mStrings.GetValue("lbl.lots.titlecase")

        ButtonOK.Text = mStrings.GetValue("button.ok")
        btnPlaceOrder.Text = mStrings.GetValue("action.execute.titlecase")
        btnDismiss.Text = mStrings.GetValue("button.dismiss")

        'Update the orders grid with the current language
        If m_gridInitialized Then
            If m_orders IsNot Nothing Then
                For Each order As BridgeTraderInterfaces.IOrder In m_orders
                    If TypeOf order Is BridgeTraderInterfaces.IOrderClose OrElse TypeOf order Is BridgeTraderInterfaces.IOrderCancel Then
                        Dim ID As New Controls.PTGridRow
                        Dim language As New Controls.PTGridRow
                        ID("orderID") = GetOrderID(order)
                        language("col.request") = OrderActionString(order)
                        ' Rows are matched on orderID alone, and only the col.request cell is
                        ' replaced.
                        PTOrderResultGridView.MergeData(ID, language, Nothing, True)
                    End If
                Next

            End If

        End If

        MyBase.UpdateLanguage()

    End Sub

#End Region

#Region "Updates"

    Private Sub PTFormOrderResult_Disposed(sender As Object, e As System.EventArgs) Handles Me.Disposed
        ' A PTOrder exists only if the batch was placed, so a dismissed form has nothing to
        ' dispose here.
        If m_order IsNot Nothing Then m_order.Dispose()
    End Sub


    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            ' The localized summary title plus the count and suffix built in the constructor.
            Return mStrings.GetValue("title.multiple.order.summary").Trim & m_titleAppend
        End Get
    End Property

    Private m_titleAppend As String = ""

    ''' <summary>
    ''' Applies the current language and subscribes to style changes; FormClosing removes that
    ''' subscription so a closed form stops restyling.
    ''' </summary>
    Protected Overrides Sub OnLoadCore()

        'Load language
        UpdateLanguage()

        'Register style structure with workspace
        AddHandler Main.workspace.OnStyleChange, AddressOf UpdateStyle

        'Bring window to Focus
        Me.Focus()

    End Sub

    Public Overrides Sub UpdateStyle()
        MyBase.UpdateStyle()

        ' Gives the grid the workspace's current grid style after the base form restyles itself.
        PTOrderResultGridView.Style = Main.workspace.styles.grid
    End Sub

    Private Sub PTFormOrderResult_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        formShown = True
    End Sub

    Private Sub PTFormOrderResult_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Pairs with the AddHandler in OnLoadCore.
        RemoveHandler Main.workspace.OnStyleChange, AddressOf UpdateStyle
    End Sub

    ''' <summary>
    ''' Tells the price base whether a symbol update concerns this form: true if any open order is
    ''' on that symbol, or any close order's position product maps to it. A failing position lookup
    ''' is ignored so the scan goes on to the next order.
    ''' </summary>
    Protected Overrides Function HasSymbolForUpdate(ByVal Symbol As IxroLor.ISymbol) As Boolean
        ' Once the batch is placed (m_order), its requested prices stay as they were sent.
        If m_orders Is Nothing OrElse m_order IsNot Nothing Then Return False

        For Each order As BridgeTraderInterfaces.IOrder In m_orders
            If TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then
                ' A different symbol jumps to Skip, the next order; a match ends the scan with
                ' True.
                If Application.ApplicationModel.SymbolLongName(DirectCast(order, BridgeTraderInterfaces.IOrderOpen).Symbol) <> Symbol.SymbolLongName Then GoTo Skip
                Return True
            ElseIf TypeOf order Is BridgeTraderInterfaces.IOrderClose Then
                'Close orders in this dialog are designed around 1 contracts each
                Try
                    ' Close orders carry no symbol, so the symbol comes from the position they
                    ' close, matched by its trimmed long name.
                    Dim position As BridgeTraderInterfaces.IBTOpenPosition = Main.ptApplication.bridgeTrader.Accounts.GetOpenPosition(DirectCast(order, BridgeTraderInterfaces.IOrderClose).OpenTransactionNumber)
                    If position IsNot Nothing Then
                        If Application.ApplicationModel.SymbolLongName(position.Product.Trim) = Symbol.SymbolLongName Then
                            Return True
                        End If
                    End If
                Catch ex As Exception
                End Try

            End If
Skip:
        Next

        Return False
    End Function

    ''' <summary>
    ''' For each order on the updated symbol, works out a new requested price, writes it into the
    ''' order so placing the batch sends it, and merges it into that row. Open orders take the ask
    ''' for buys and the bid for sells, from the option quotes for options; close orders take their
    ''' position's Offset. Orders on other symbols are left as they are.
    ''' </summary>
    Protected Overrides Sub OnFormUpdatePriceCore(ByVal companyPrice As ICompanyPrices)
        If companyPrice IsNot Nothing Then
            If companyPrice.Prices Is Nothing Then Exit Sub

            Try
                'Loop over each order
                For Each order As BridgeTraderInterfaces.IOrder In m_orders

                    ' Reset per order so a price found for an earlier order never carries into the
                    ' next.
                    Dim newPrice As Double? = Nothing

                    If TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then
                        Dim openOrder As BridgeTraderInterfaces.IOrderOpen = order

                        Dim orderSymbol As String = String.Empty
                        If openOrder IsNot Nothing Then orderSymbol = Application.ApplicationModel.SymbolLongName(openOrder.Symbol.Trim)

                        ' Both sides are trimmed long names, so spacing differences do not stop a
                        ' match.
                        If orderSymbol = companyPrice.Prices.SymbolLongName.Trim Then
                            Dim isBuy As Boolean = False

                            If openOrder.BuyIndicator = BridgeTraderInterfaces.BridgeTraderBuyIndicator.Buy Then isBuy = True

                            Try
                                If TypeOf openOrder Is BridgeTraderInterfaces.IOrderOpenOption Then
                                    Dim optionOrder As BridgeTraderInterfaces.IOrderOpenOption = openOrder

                                    Dim isCall As Boolean = False
                                    If optionOrder.OptionType = BridgeTraderInterfaces.BridgeTraderOptionType.Call Then isCall = True

                                    newPrice = GetCurrentPriceForOrder(companyPrice, isBuy, optionOrder.Strike, optionOrder.ExpireDate, isCall)
                                Else
                                    newPrice = GetCurrentPriceForSpotOrder(companyPrice, isBuy)
                                End If

                            Catch ex As Exception
                                ' A failed price lookup leaves the order and its row untouched
                                ' rather than writing an empty price.
                                newPrice = Nothing
                            End Try


                        End If

                        If newPrice IsNot Nothing Then
                            openOrder.RequestedPrice = newPrice
                        End If

                    ElseIf TypeOf order Is BridgeTraderInterfaces.IOrderClose Then
                        Dim closeOrder As BridgeTraderInterfaces.IOrderClose = order

                        Try
                            Dim position As BridgeTraderInterfaces.IBTOpenPosition = Main.ptApplication.bridgeTrader.Accounts.GetOpenPosition(closeOrder.OpenTransactionNumber)
                            If position IsNot Nothing Then
                                If Application.ApplicationModel.SymbolLongName(position.Product.Trim) = companyPrice.Prices.SymbolLongName.Trim Then
                                    'This close order is for the modified symbol
                                    newPrice = position.Offset
                                End If
                            End If
                        Catch ex As Exception
                            newPrice = Nothing
                        End Try

                        If newPrice IsNot Nothing Then
                            closeOrder.RequestedPrice = newPrice
                        End If

                    End If


                    If newPrice IsNot Nothing Then
                        Dim orderID As New Controls.PTGridRow
                        Dim columnData As New Controls.PTGridRow

                        orderID("orderID") = order.ClientOrderID
                        columnData("col.requested.price") = newPrice

                        ' Only the requested price cell of the matching row changes; the order
                        ' itself was updated just above.
                        PTOrderResultGridView.MergeData(orderID, columnData, Nothing, False)

                    End If

                Next


            Catch ex As Exception
                ' Any failure stops the remaining orders for this update and is only logged as a
                ' debug message.
                Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "") 'we should not get exceptions here....
            End Try
        End If
    End Sub

    Private Function GetCurrentPriceForSpotOrder(ByRef companyPrice As ICompanyPrices, ByVal isBuy As Boolean) As Double?
        ' Spot orders reuse the option path with strike 0, which sends them to the plain symbol
        ' bid/ask branch.
        Return GetCurrentPriceForOrder(companyPrice, isBuy, 0, Nothing, True)
    End Function

    ''' <summary>
    ''' A positive strike selects the option quotes: a quote row built for the expiry and company
    ''' price yields the option with that type and strike, priced at ask for buys and bid for sells,
    ''' or Nothing when no such option is found. A strike of 0 or less uses the symbol's own ask or
    ''' bid.
    ''' </summary>
    Private Function GetCurrentPriceForOrder(ByRef companyPrice As ICompanyPrices, ByVal isBuy As Boolean, ByVal strike As Double, ByVal expiry As Date, ByVal isCall As Boolean) As Double?
        GetCurrentPriceForOrder = Nothing

        If strike > 0 Then
            Dim quote As New Base.PTOptionQuoteRow(Main.ptApplication)
            ' The quote row is initialized for this expiry with the server time, so only that
            ' expiry's options are searched.
            quote.Initialize(expiry.ToString, companyPrice, Main.ptApplication.GetServerTime)

            Dim mibevanOptionType As mibevanOptionType
            If isCall Then
                mibevanOptionType = mibevanOptionType.OptionTypeCall
            Else
                mibevanOptionType = mibevanOptionType.OptionTypePut
            End If

            Dim row As IxroLor.IOptionQuote = quote.GetOptionQuote(mibevanOptionType, strike, False, Date.MinValue)
            If row IsNot Nothing Then
                If isBuy Then
                    GetCurrentPriceForOrder = row.PriceData(PriceValueTypes.Ask)
                Else
                    GetCurrentPriceForOrder = row.PriceData(PriceValueTypes.Bid)
                End If
            End If
        Else
            If isBuy Then
                GetCurrentPriceForOrder = companyPrice.Prices.PriceData(PriceValueTypes.Ask)
            Else
                GetCurrentPriceForOrder = companyPrice.Prices.PriceData(PriceValueTypes.Bid)
            End If
        End If
    End Function

#End Region


#Region "Add and Update Rows"

    ''' <summary>
    ''' Merges one placement result into the row keyed by the order's ID, or the result's ID when
    ''' order is Nothing. Result text and order number always go in, the group number only when
    ''' positive; successful non-cancel results also put the result currency in the product cell and
    ''' the settled price in the filled cell. The full row from getRowData goes to MergeData with
    ''' the changed columns.
    ''' </summary>
    Public Sub AddUpdateRow(ByVal order As BridgeTraderInterfaces.IOrder, ByVal orderResult As BridgeTraderInterfaces.IOrderResult)

        Dim ID As New Controls.PTGridRow
        Dim columndata As New Controls.PTGridRow
        Dim orderData As New Controls.PTGridRow

        ID("orderID") = GetOrderID(order, orderResult)

        Dim resultText As String = ""
        Dim orderNumber As String = ""
        Dim groupOrderNumber As String = ""

        ' Without a result the numbers stay empty and only the unknown-result text is written.
        If orderResult IsNot Nothing Then
            orderNumber = orderResult.TransactionNumber
            groupOrderNumber = orderResult.GroupTransactionNumber

            If orderResult.Success Then
                'Success
                If order IsNot Nothing AndAlso TypeOf order Is BridgeTraderInterfaces.IOrderCancel Then
                    resultText = mStrings.GetValue("status.order.sucess.cancelled")
                Else
                    resultText = mStrings.GetValue("status.order.sucess.processed")
                    columndata("col.product") = orderResult.Currency
                    columndata("col.filled") = orderResult.SettledPrice
                End If

            Else
                'Failure
                Dim failureText As String = mStrings.GetValue("error.order.failed") & ": "
                Dim statusText As String

                ' The first matching check picks the message, in this order: specific success
                ' codes and process indicators map to dedicated texts, and every other code goes
                ' through PTOrder.ResultToString.
                If orderResult.SuccessCode = 85 Then
                    statusText = mStrings.GetValue("error.trading.is.disabled")
                ElseIf orderResult.ProcessIndicator = BridgeTraderInterfaces.BridgeTraderProcessIndicator.PriceChange Then
                    statusText = mStrings.GetValue("error.cannot.cancel.pending.already.filled")
                ElseIf orderResult.ProcessIndicator = BridgeTraderInterfaces.BridgeTraderProcessIndicator.UnMatchedCash Then
                    statusText = mStrings.GetValue("error.cannot.place.unmatched.cash.transaction")
                ElseIf orderResult.SuccessCode = 58 Then
                    statusText = mStrings.GetValue("error.settings.updated")
                ElseIf orderResult.SuccessCode = 2 Then
                    statusText = mStrings.GetValue("title.price.change.alert")
                Else
                    statusText = PTOrder.ResultToString(orderResult.SuccessCode, Me.mStrings)
                End If

                ' Code 77 drops the failed prefix so only the status text shows; code 2 then
                ' appends the settled price formatted for the result's currency.
                If orderResult.SuccessCode = 77 Then
                    failureText = ""
                End If

                resultText = failureText & statusText

                If orderResult.SuccessCode = 2 Then
                    resultText &= ": " & ProTrader.Utilities.Format.FormatPrice(orderResult.SettledPrice, orderResult.Currency, False)
                End If

            End If
        Else
            resultText = mStrings.GetValue("error.unknown.order.result")
        End If

        'Build search filter and update columns
        columndata("col.result") = resultText
        columndata("col.order.number") = orderNumber

        Dim parsedGroupNumber As Integer
        ' Shown only if it parses as a positive integer: "12" is kept, while "0", "" or
        ' non-numeric text leave the column unset.
        If Integer.TryParse(groupOrderNumber, parsedGroupNumber) AndAlso parsedGroupNumber > 0 Then
            columndata("col.group.order.number") = groupOrderNumber
        End If

        orderData = getRowData(order)

        PTOrderResultGridView.MergeData(ID, columndata, orderData, True)

    End Sub

    ''' <summary>
    ''' The order's own client ID wins; the result's is used only when the order is Nothing or has
    ''' no ID; with neither, the key is an empty string.
    ''' </summary>
    Private Function GetOrderID(ByVal order As BridgeTraderInterfaces.IOrder, Optional ByVal orderResult As BridgeTraderInterfaces.IOrderResult = Nothing) As String
        GetOrderID = ""
        If order IsNot Nothing AndAlso order.ClientOrderID IsNot Nothing Then
            GetOrderID = order.ClientOrderID
        ElseIf orderResult IsNot Nothing AndAlso orderResult.ClientOrderID IsNot Nothing Then
            GetOrderID = orderResult.ClientOrderID
        End If
    End Function

#End Region

    ''' <summary>
    ''' Set once in the constructor and passed to PTOrder through extraDataParams when the batch is
    ''' placed.
    ''' </summary>
    Private m_orderMethod As PTOrder.orderMethods = PTOrder.orderMethods.unspecified

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        Me.Close()
    End Sub

    Private Sub btnDismiss_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDismiss.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Marks every row as processing, starts the wait animation and places the whole batch through
    ''' a new PTOrder, then swaps execute and dismiss for OK; results arrive later through
    ''' m_order_BTLPlaceOrderStatus.
    ''' </summary>
    Private Sub btnPlaceOrder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPlaceOrder.Click

        ' Disabled first so another click cannot place the batch again while this runs.
        btnPlaceOrder.Enabled = False
        btnDismiss.Enabled = False

        If m_orders IsNot Nothing Then
            For Each order As BridgeTraderInterfaces.IOrder In m_orders
                Dim ID As New Controls.PTGridRow
                Dim columndata As New Controls.PTGridRow

                ID("orderID") = order.ClientOrderID
                columndata("col.result") = mStrings.GetValue("status.processing.request")
                PTOrderResultGridView.MergeData(ID, columndata, Nothing, False)
            Next

            WaitingControl1.StartAnimation()

            ' Assigning the WithEvents field attaches the status handler before BTLPlaceOrder
            ' runs, so its status event reaches this form.
            m_order = New PTOrder(Main.ptApplication)
            m_order.BTLPlaceOrder(m_orders, New PTOrder.extraDataParams(m_orderMethod), True)

            ButtonOK.Visible = True
            btnPlaceOrder.Visible = False
            btnDismiss.Visible = False

        End If
        btnDismiss.Enabled = True
    End Sub

    ''' <summary>
    ''' Applies a typed or chosen lot count to every open order and its row; text that is not an
    ''' integer is ignored. Values above QuantityLimit are clamped: with a limit of 500, typing 800
    ''' applies 500 and rewrites the combo text, which raises this handler again with 500.
    ''' </summary>
    Private Sub cboLots_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboLots.TextChanged

        Try
            'Don't make changes till the grid is initialized
            If m_gridInitialized = False Then Exit Sub

            Dim newSize As Integer
            If Integer.TryParse(cboLots.Text, newSize) Then
                'Update the quantities for all orders to this lot size
                Dim LOT_SIZE_LIMIT As Integer = Main.ptApplication.QuantityLimit

                If newSize > LOT_SIZE_LIMIT Then
                    newSize = LOT_SIZE_LIMIT
                    cboLots.SelectedIndex = -1
                    cboLots.Text = LOT_SIZE_LIMIT.ToString
                End If

                For Each order As BridgeTraderInterfaces.IOrder In m_orders
                    If TypeOf order Is BridgeTraderInterfaces.IOrderOpen Then
                        Dim myOrder As BridgeTraderInterfaces.IOrderOpen = order
                        myOrder.Quantity = newSize

                        'Update prices grid to reflect change
                        Dim ID As New Controls.PTGridRow
                        Dim columndata As New Controls.PTGridRow

                        ID("orderID") = myOrder.ClientOrderID
                        columndata("col.quantity") = newSize
                        ' The total is recomputed as lots times the symbol's contract size,
                        ' matching how getRowData fills it.
                        columndata("col.qty.total") = newSize * Main.ptApplication.ContractSize(myOrder.Symbol, Nothing)
                        PTOrderResultGridView.MergeData(ID, columndata, Nothing, False)

                    End If
                Next

            End If
        Catch ex As Exception
        End Try


    End Sub

End Class
End Namespace
