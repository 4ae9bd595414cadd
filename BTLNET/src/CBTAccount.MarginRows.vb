' Defines nested helper types that gather per-scenario margin rows for an account and turn them
' into a DataTable, plus a short-lived cache of option margin amounts. A
' MarginScenarioDataRowCollection is built for one calculation style. It hands out rows of the
' matching kind through its New...Row methods and sums each SPAN row's profit/loss and long-option
' impact per scenario as rows are added. ToDataTable then filters the stored rows and writes one
' table row per kept row, reading the per-scenario totals back. MarginValue and
' LowestScenarioIndex are plain fields that callers set before ToDataTable for them to appear in
' the output.
Imports BridgeTraderInterfaces
Imports IxroLor

Partial Public Class CBTAccount
    Implements BridgeTraderInterfaces.IBTAccount

    Partial Private Class CBTCoverageSnapshot
        ''' <summary>
        ''' Stores the report time and coverages as given and starts with a new, empty positions
        ''' collection built from the bridge trader; the trader is passed ByRef but only read here.
        ''' </summary>
        Public Sub New(ByVal pReportTime As Date, ByVal pCoverages As BridgeTraderInterfaces.BridgeTraderReportCoverages, ByRef pBridgeTrader As BridgeTraderInterfaces.IBridgeTrader)
            Time = pReportTime
            Coverages = pCoverages
            Positions = New CBTAccountPositionsCollection(pBridgeTrader)
        End Sub
    End Class

    ''' <summary>
    ''' Immutable pairing of a validity flag with a message; both are fixed at construction.
    ''' </summary>
    Private Class MarginValidationResult
        Public ReadOnly IsValid As Boolean
        Public ReadOnly Message As String

        Public Sub New(ByVal pIsValid As Boolean, ByVal pMessage As String)
            IsValid = pIsValid
            Message = pMessage
        End Sub
    End Class

    ''' <summary>
    ''' Caches reported margin per option position and scenario index, each entry valid for thirty
    ''' seconds after it was written. Non-option positions are never stored: reads return Nothing
    ''' and writes are ignored.
    ''' </summary>
    Private Class OptionMarginCache
        ''' <summary>
        ''' Outer key is the position object, inner key the scenario index; each DatedAmount's
        ''' EntryDate holds the expiry time, not the time it was written.
        ''' </summary>
        Private _positionScenarios As Dictionary(Of BridgeTraderInterfaces.IBTPosition, Dictionary(Of Integer, DatedAmount))

        Public Sub New()
            _positionScenarios = New Dictionary(Of BridgeTraderInterfaces.IBTPosition, Dictionary(Of Integer, DatedAmount))
        End Sub

        ''' <summary>
        ''' Reads and writes are keyed by position and scenario index; assigning Nothing deletes the
        ''' entry instead of storing it.
        ''' </summary>
        Default Public Property MarginReported(ByVal symbol As BridgeTraderInterfaces.IBTPosition, ByVal scenarioIndex As Integer) As Double?
            Get
                Dim result As Double? = Nothing
                If symbol.isOption Then
                    If _positionScenarios.ContainsKey(symbol) Then
                        Dim symbolScenarioDictionary As Dictionary(Of Integer, DatedAmount) = _positionScenarios(symbol)
                        If symbolScenarioDictionary.ContainsKey(scenarioIndex) Then
                            Dim MarginReportedDetails As DatedAmount = symbolScenarioDictionary(scenarioIndex)

                            ' Expiry check: an entry written at 10:00:00 UTC carries 10:00:30, so
                            ' a read at 10:00:30 still returns it and one at 10:00:31 gets
                            ' Nothing. Expired entries stay in the dictionary until overwritten or
                            ' cleared.
                            If Date.UtcNow <= MarginReportedDetails.EntryDate Then
                                result = MarginReportedDetails.Amount
                            End If
                        End If
                    End If
                End If
                Return result
            End Get
            Set(ByVal value As Double?)
                If symbol.isOption Then
                    Dim symbolScenarioDictionary As Dictionary(Of Integer, DatedAmount) = Nothing
                    ' Creates the inner dictionary on the first write for a position, including a
                    ' write of Nothing, so a position can end up with an empty inner dictionary.
                    If Not _positionScenarios.TryGetValue(symbol, symbolScenarioDictionary) Then
                        symbolScenarioDictionary = New Dictionary(Of Integer, DatedAmount)
                        _positionScenarios.Add(symbol, symbolScenarioDictionary)
                    End If
                    If symbolScenarioDictionary IsNot Nothing Then
                        If value.HasValue Then
                            Dim MarginReportedDetails As DatedAmount
                            If Not symbolScenarioDictionary.TryGetValue(scenarioIndex, MarginReportedDetails) Then
                                MarginReportedDetails = New DatedAmount
                                symbolScenarioDictionary.Add(scenarioIndex, MarginReportedDetails)
                            End If
                            MarginReportedDetails.Amount = value.GetValueOrDefault
                            ' Every write restarts the thirty-second lifetime, whether the entry
                            ' is new or already existed.
                            MarginReportedDetails.EntryDate = Date.UtcNow.AddSeconds(30)
                            ' Stores the updated entry back under its index so the dictionary
                            ' holds the new amount and expiry.
                            symbolScenarioDictionary(scenarioIndex) = MarginReportedDetails
                        Else
                            ' Clearing an index that was never set does nothing.
                            If symbolScenarioDictionary.ContainsKey(scenarioIndex) Then symbolScenarioDictionary.Remove(scenarioIndex)
                        End If
                    End If
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Collects margin scenario rows for one account, currency and calculation style, keeping
    ''' running per-scenario totals for SPAN so ToDataTable can show each scenario's combined
    ''' figures beside each order row.
    ''' </summary>
    Protected Class MarginScenarioDataRowCollection
        ''' <summary>
        ''' Filled only by AddScenarioRow under SPAN; under NFA this and the impact dictionary stay
        ''' empty, so every total lookup returns 0.
        ''' </summary>
        Private ReadOnly _profitLossByScenario As New Dictionary(Of Integer, Double)
        Private ReadOnly _longOptionImpactByScenario As New Dictionary(Of Integer, Double)
        Private ReadOnly _rows As New List(Of MarginScenarioDataRow)
        Private ReadOnly _calcStyle As MarginCalcStyle
        Public ReadOnly SessionID As String
        Public ReadOnly AccountNumber As Integer
        Public ReadOnly CurrencyNumber As Integer
        Public ReadOnly Product As String
        Public ReadOnly MarginIndex As Integer
        Public ReadOnly RunDate As Date
        Public ReadOnly CalcDate As Date
        ''' <summary>
        ''' Collection-wide margin written into every non-exception row of ToDataTable; callers set
        ''' it before building the table.
        ''' </summary>
        Public MarginValue As Double
        ''' <summary>
        ''' Scenario index whose rows are flagged IsLowestScenario in SPAN output; stays 0 unless a
        ''' caller sets it.
        ''' </summary>
        Public LowestScenarioIndex As Integer = 0
        ''' <summary>
        ''' Filter applied in ToDataTable; bound to IncludeRow when the collection is constructed.
        ''' </summary>
        Private _rowFilter As Func(Of MarginScenarioDataRow, Boolean) = AddressOf IncludeRow

        ''' <summary>
        ''' Takes the currency number and product name from the symbol. MarginIndex becomes 3 for
        ''' SPAN and 0 for NFA; any other style leaves the default 0. RunDate is the construction
        ''' time in UTC.
        ''' </summary>
        Public Sub New(ByVal pSessionID As String, ByVal pAccountNumber As Integer, ByRef pSymbol As IxroLor.ISymbol, ByVal pCalcStyle As MarginCalcStyle, Optional ByVal pCalcDate As Date = #9/9/9999#)
            SessionID = pSessionID
            AccountNumber = pAccountNumber
            CurrencyNumber = pSymbol.ID
            Product = pSymbol.SymbolLongName
            _calcStyle = pCalcStyle
            RunDate = Date.UtcNow
            CalcDate = pCalcDate
            Select Case pCalcStyle
                Case MarginCalcStyle.SPAN
                    MarginIndex = 3
                Case MarginCalcStyle.NFA
                    MarginIndex = 0
            End Select
        End Sub

        ''' <summary>
        ''' Throws unless the collection was built for NFA, so rows of the other style cannot be
        ''' made here; the row is not stored until it is passed to AddScenarioRow.
        ''' </summary>
        Public Function NewNFARow() As MarginScenarioDataRow
            If _calcStyle <> MarginCalcStyle.NFA Then
                Throw New InvalidOperationException("NFA rows can only be created for an NFA margin calculation.")
            End If
            Return MarginScenarioDataRow.CreateNFARow()
        End Function

        ''' <summary>
        ''' SPAN counterpart: the row carries the scenario index and the order whose transaction
        ''' number becomes OrderNumber; it too must be passed to AddScenarioRow.
        ''' </summary>
        Public Function NewSPANRow(ByVal scenarioIndex As Integer, ByVal order As BridgeTraderInterfaces.IOrder) As MarginScenarioDataRow
            If _calcStyle <> MarginCalcStyle.SPAN Then
                Throw New InvalidOperationException("SPAN rows can only be created for a SPAN margin calculation.")
            End If
            Return MarginScenarioDataRow.CreateSPANRow(scenarioIndex, order)
        End Function

        ''' <summary>
        ''' Every row is stored, but only SPAN rows feed the totals. Example: two SPAN rows for
        ''' scenario 5 with OrderProfitLoss -100 and 40 leave a scenario total of -60, and their
        ''' long-option impacts add the same way. Rows that ToDataTable later filters out, such as
        ''' SPAN rows with OrderNumber 0, still count toward these totals.
        ''' </summary>
        Public Sub AddScenarioRow(ByVal scenarioRow As MarginScenarioDataRow)
            Dim profitLoss As Double
            _rows.Add(scenarioRow)
            If _calcStyle = MarginCalcStyle.SPAN Then
                If _profitLossByScenario.TryGetValue(scenarioRow.ScenarioIndex, profitLoss) Then
                    profitLoss += scenarioRow.OrderProfitLoss
                Else
                    profitLoss = scenarioRow.OrderProfitLoss
                End If
                _profitLossByScenario(scenarioRow.ScenarioIndex) = profitLoss
                If _longOptionImpactByScenario.ContainsKey(scenarioRow.ScenarioIndex) Then
                    _longOptionImpactByScenario(scenarioRow.ScenarioIndex) += scenarioRow.OrderLongOptionImpact
                Else
                    _longOptionImpactByScenario(scenarioRow.ScenarioIndex) = scenarioRow.OrderLongOptionImpact
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds an 18-column table with one row per stored row that passes the filter, in
        ''' insertion order. With no rows, or none passing, the table has its columns and no rows.
        ''' </summary>
        Public Function ToDataTable() As DataTable
            Dim dataRow As DataRow
            Dim totalProfitLoss As Double
            Dim longOptionImpact As Double
            Dim table As New DataTable("MarginScenarios")
            With table
                .Columns.Add("MarginIndex", GetType(Integer))
                .Columns.Add("MarginPercent", GetType(Double))
                .Columns.Add("UseFixedMargin", GetType(Boolean))
                .Columns.Add("OrderNumber", GetType(Integer))
                .Columns.Add("MarginValue", GetType(Double))
                .Columns.Add("DomesticInterest", GetType(Double))
                .Columns.Add("ForeignInterest", GetType(Double))
                .Columns.Add("ScenarioIndex", GetType(Integer))
                .Columns.Add("IsLowestScenario", GetType(Boolean))
                .Columns.Add("BaseVolatility", GetType(Double))
                .Columns.Add("RangeValue", GetType(Double))
                .Columns.Add("OrderProfitLoss", GetType(Double))
                .Columns.Add("ScenarioProfitLoss", GetType(Double))
                .Columns.Add("UnderlyingBasis", GetType(Double))
                .Columns.Add("RangeMultiplier", GetType(Double))
                .Columns.Add("LongOptionImpact", GetType(Double))
                .Columns.Add("ScenarioVolatility", GetType(Double))
                .Columns.Add("Message", GetType(String))
            End With
            ' Local memo of totals already looked up, so each scenario's totals are read once per
            ' call.
            Dim profitLossByScenario As New Dictionary(Of Integer, Double)
            Dim longOptionImpactByScenario As New Dictionary(Of Integer, Double)
            If _rows.Count > 0 Then
                For Each row As MarginScenarioDataRow In _rows.Where(_rowFilter)
                    dataRow = table.NewRow()
                    ' Rows carrying an exception get only this message; every other column stays
                    ' DBNull.
                    dataRow("Message") = If(row.Exception Is Nothing, String.Format("{0} margin scenario", _calcStyle.ToString()), row.Exception.Message)
                    If row.Exception Is Nothing Then
                        dataRow("MarginIndex") = MarginIndex
                        dataRow("MarginPercent") = row.MarginPercent
                        dataRow("MarginValue") = MarginValue
                        dataRow("OrderNumber") = row.OrderNumber
                        dataRow("ScenarioIndex") = row.ScenarioIndex
                        dataRow("RangeValue") = row.RangeValue
                        dataRow("ScenarioVolatility") = row.ScenarioVolatility
                        dataRow("OrderProfitLoss") = row.OrderProfitLoss
                        If Not profitLossByScenario.TryGetValue(row.ScenarioIndex, totalProfitLoss) Then
                            ' Unknown scenario indexes yield 0, as do all NFA rows, since NFA adds
                            ' no totals.
                            totalProfitLoss = GetScenarioProfitLoss(row.ScenarioIndex)
                            profitLossByScenario(row.ScenarioIndex) = totalProfitLoss
                        End If
                        dataRow("ScenarioProfitLoss") = totalProfitLoss
                        dataRow("UnderlyingBasis") = row.UnderlyingBasis
                        dataRow("RangeMultiplier") = row.RangeMultiplier
                        ' SPAN-only columns; for NFA rows UseFixedMargin, both interest columns,
                        ' BaseVolatility, IsLowestScenario and LongOptionImpact stay DBNull.
                        Select Case _calcStyle
                            Case MarginCalcStyle.SPAN
                                dataRow("UseFixedMargin") = row.UseFixedMargin
                                dataRow("DomesticInterest") = row.DomesticInterest
                                dataRow("ForeignInterest") = row.ForeignInterest
                                dataRow("BaseVolatility") = row.BaseVolatility
                                ' True for every row whose scenario matches LowestScenarioIndex,
                                ' so several order rows can be flagged at once.
                                dataRow("IsLowestScenario") = (row.ScenarioIndex = LowestScenarioIndex)
                                dataRow("RangeValue") = row.RangeValue
                                dataRow("ScenarioVolatility") = row.ScenarioVolatility
                                If Not longOptionImpactByScenario.TryGetValue(row.ScenarioIndex, longOptionImpact) Then
                                    longOptionImpact = GetLongOptionImpact(row.ScenarioIndex)
                                    longOptionImpactByScenario(row.ScenarioIndex) = longOptionImpact
                                End If
                                dataRow("LongOptionImpact") = longOptionImpact
                        End Select
                    End If
                    table.Rows.Add(dataRow)
                Next
            End If
            Return table
        End Function

        ''' <summary>
        ''' Returns the accumulated SPAN profit/loss for a scenario, or 0 when no row was added for
        ''' it.
        ''' </summary>
        Friend Function GetScenarioProfitLoss(ByVal scenarioIndex As Integer) As Double
            Dim profitLoss As Double
            If Not _profitLossByScenario.TryGetValue(scenarioIndex, profitLoss) Then
                Return 0
            End If
            Return profitLoss
        End Function

        ''' <summary>
        ''' Same lookup for long-option impact, giving 0 when the scenario has no entry.
        ''' </summary>
        Private Function GetLongOptionImpact(ByVal scenarioIndex As Integer) As Double
            Dim impact As Double
            If Not _longOptionImpactByScenario.TryGetValue(scenarioIndex, impact) Then
                Return 0
            End If
            Return impact
        End Function

        ''' <summary>
        ''' Keeps rows with an exception under any style, all NFA rows, and SPAN rows only when
        ''' OrderNumber is positive; rows of any other style are dropped.
        ''' </summary>
        Private Function IncludeRow(ByVal row As MarginScenarioDataRow) As Boolean
            Dim include As Boolean
            If row.Exception IsNot Nothing Then
                include = True
            ElseIf _calcStyle = MarginCalcStyle.NFA Then
                include = True
            ElseIf _calcStyle = MarginCalcStyle.SPAN Then
                If row.OrderNumber > 0 Then
                    include = True
                Else
                    include = False
                End If
            Else
                include = False
            End If
            Return include
        End Function
    End Class

    ''' <summary>
    ''' One scenario line for one order, built only through the shared factories, so NFA rows always
    ''' have scenario 0 and no order.
    ''' </summary>
    Protected Class MarginScenarioDataRow
        Private ReadOnly _order As BridgeTraderInterfaces.IOrder
        Public ReadOnly ScenarioIndex As Integer
        Public MarginPercent As Double
        Public UseFixedMargin As Boolean
        Public DomesticInterest As Double
        Public ForeignInterest As Double
        Public BaseVolatility As Double
        Public RangeValue As Double
        Public ScenarioVolatility As Double
        Public OrderProfitLoss As Double
        Public UnderlyingBasis As Double
        Public OrderLongOptionImpact As Double = 0
        Public RangeMultiplier As Double
        ''' <summary>
        ''' When set, ToDataTable keeps the row whatever the style and writes only this exception's
        ''' message.
        ''' </summary>
        Public Exception As System.Exception

        Friend Shared Function CreateNFARow() As MarginScenarioDataRow
            Return New MarginScenarioDataRow(0, Nothing)
        End Function

        Friend Shared Function CreateSPANRow(ByVal pScenarioIndex As Integer, ByVal pOrder As BridgeTraderInterfaces.IOrder) As MarginScenarioDataRow
            Return New MarginScenarioDataRow(pScenarioIndex, pOrder)
        End Function

        Private Sub New(ByVal pScenarioIndex As Integer, ByVal pOrder As BridgeTraderInterfaces.IOrder)
            ScenarioIndex = pScenarioIndex
            _order = pOrder
        End Sub

        ''' <summary>
        ''' Reads the order's execution transaction number. If the order, its execution result or
        ''' the number is missing, the fallback "0" gives 0, so NFA rows and unexecuted SPAN rows
        ''' report 0 and those SPAN rows are then filtered out of the table.
        ''' </summary>
        Public ReadOnly Property OrderNumber As Integer
            Get
                Return CInt(If(_order?.ExecutionResult?.TransactionNumber, "0"))
            End Get
        End Property
    End Class
End Class
