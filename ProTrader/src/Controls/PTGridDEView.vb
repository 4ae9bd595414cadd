Imports DevExpress.Utils
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace Controls

''' <summary>Whether a grid column is shown, and how its numbers are coloured.</summary>
Public Enum ptGridColumnType
    ''' <summary>Kept in the rows (a key, or what another column is formatted by) but not shown.</summary>
    notShownInGrid
    Normal
    ''' <summary>A number shown in the style's higher colour after it rose, the lower colour after it fell.</summary>
    HigherLowerColorStyle
End Enum

''' <summary>How a grid cell's value is written.</summary>
Public Enum ptGridFormatType
    ''' <summary>As it is, or through the column's display format when it has one.</summary>
    normal
    ''' <summary>The value is a string key: its text in the current language is shown.</summary>
    ResourceDisplayString
    ''' <summary>Through the column's format string (String.Format, for example "{0,0:N0}").</summary>
    fixedFormatString
    ''' <summary>With the decimal places held in the row's column the format parameter names.</summary>
    strikePriceString
    ''' <summary>With the decimal places of the product (symbol) held in the row's column the format parameter names.</summary>
    productPriceString
End Enum

''' <summary>
''' The program's grid view. A form declares its columns (CreateDataColumn), builds the grid
''' (CreateLayout), then adds rows (AddData) and changes them by key (MergeData, ClearColumnData,
''' RemoveDataRows): a key is a PTGridRow whose values a row must hold. The right mouse button opens
''' ContextMenu over the cell under it (MenuShownForRowHandle, the focused row and column); the form
''' adds its own items to that menu. A column with combo items raises SymbolComboValueChanged when
''' the user picks another one.
''' </summary>
Public Class PTGridDEView
    Inherits DevExpress.XtraGrid.Views.BandedGrid.BandedGridView

    ''' <summary>The symbol the user picked in a row's combo box.</summary>
    Public Class SymbolComboEventArgs
        Inherits EventArgs

        Public Sub New(ByVal rowHandle As Integer, ByVal newSymbol As String)
            Me.RowHandle = rowHandle
            Me.NewSymbol = newSymbol
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property NewSymbol As String
    End Class

    Public Event SymbolComboValueChanged(ByVal sender As Object, ByVal e As SymbolComboEventArgs)

    ''' <summary>A column as CreateDataColumn declared it.</summary>
    Private Class ColumnSpec
        Public FieldName As String
        Public DataType As Type
        Public Caption As String
        Public Alignment As HorzAlignment
        Public ColumnType As ptGridColumnType
        Public FormatType As ptGridFormatType
        Public AllowEdit As Boolean
        Public Width As Integer
        Public DisplayFormatType As FormatType
        Public DisplayFormatString As String
        Public ComboItems As IEnumerable
        Public FormatParameter As String
        Public ToolTip As String
        Public DefaultValue As Object
    End Class

    Private ReadOnly mSpecs As New List(Of ColumnSpec)
    Private ReadOnly mTable As New DataTable()
    ''' <summary>Per row and HigherLowerColorStyle column: 1 after the value rose, -1 after it fell.</summary>
    Private ReadOnly mDirections As New Dictionary(Of DataRow, Dictionary(Of String, Integer))
    Private mStyle As New PTGridStyle()
    Private mDeleteRowItem As MenuItem

    Public Sub New()
        AddHandler ContextMenu.Popup, AddressOf ContextMenu_Popup
    End Sub

    ''' <summary>The menu the right mouse button opens over the grid.</summary>
    Public ReadOnly Property ContextMenu As New ContextMenu()

    ''' <summary>The row the menu was last opened over; Integer.MinValue when it was opened over no row.</summary>
    Public Property MenuShownForRowHandle As Integer = Integer.MinValue

    ''' <summary>The font and the rise and fall colours the grid is drawn with.</summary>
    Public Property Style As PTGridStyle
        Get
            Return mStyle
        End Get
        Set(ByVal value As PTGridStyle)
            mStyle = value
            If value Is Nothing Then Exit Property
            Appearance.Row.Font = value.Font
            Appearance.Row.Options.UseFont = True
            If mTable.Columns.Count > 0 Then LayoutChanged()
        End Set
    End Property

#Region "Columns and layout"

    ''' <summary>
    ''' Declares a column: its field (and caption key, when caption is Nothing), its data type, and how
    ''' it is shown (see ptGridColumnType and ptGridFormatType). width -1 fits the column to its
    ''' contents; visibleIndex -1 puts it after the others. comboItems, when given, makes its cells a
    ''' combo box of those items. formatParameter is the format string (fixedFormatString) or the
    ''' column the decimals come from (strikePriceString, productPriceString). Columns are declared
    ''' before CreateLayout.
    ''' </summary>
    Public Sub CreateDataColumn(ByVal fieldName As String, ByVal dataType As Type, ByVal caption As String,
                                ByVal alignment As HorzAlignment, ByVal columnType As ptGridColumnType, ByVal formatType As ptGridFormatType,
                                ByVal allowEdit As Boolean, ByVal width As Integer,
                                ByVal displayFormatType As FormatType, ByVal displayFormatString As String,
                                ByVal visibleIndex As Integer, ByVal comboItems As IEnumerable, ByVal formatParameter As String,
                                ByVal toolTip As String, ByVal defaultValue As Object)
        Dim spec As New ColumnSpec With {
            .FieldName = fieldName, .DataType = If(dataType, GetType(String)), .Caption = caption, .Alignment = alignment,
            .ColumnType = columnType, .FormatType = formatType, .AllowEdit = allowEdit, .Width = width,
            .DisplayFormatType = displayFormatType, .DisplayFormatString = displayFormatString, .ComboItems = comboItems,
            .FormatParameter = formatParameter, .ToolTip = toolTip, .DefaultValue = defaultValue}
        If visibleIndex >= 0 AndAlso visibleIndex < mSpecs.Count Then
            mSpecs.Insert(visibleIndex, spec)
        Else
            mSpecs.Add(spec)
        End If
    End Sub

    ''' <summary>Builds the grid from the declared columns: docked as dock, its rows' text wrapped or not.</summary>
    Public Sub CreateLayout(ByVal dock As DockStyle, ByVal wrap As WordWrap)
        Columns.Clear()
        mTable.Rows.Clear()
        mTable.Columns.Clear()
        mDirections.Clear()
        For Each spec As ColumnSpec In mSpecs
            Dim data As DataColumn = mTable.Columns.Add(spec.FieldName, spec.DataType)
            If spec.DefaultValue IsNot Nothing Then data.DefaultValue = spec.DefaultValue
            Dim column As DevExpress.XtraGrid.Columns.GridColumn = Columns.AddField(spec.FieldName)
            column.Visible = spec.ColumnType <> ptGridColumnType.notShownInGrid
            column.Caption = GetText(If(spec.Caption, spec.FieldName))
            column.ToolTip = spec.ToolTip
            column.Width = Math.Max(0, spec.Width)
            column.AppearanceCell.TextOptions.HAlignment = spec.Alignment
            column.OptionsColumn.AllowEdit = spec.AllowEdit
            If spec.ComboItems IsNot Nothing Then
                Dim combo As New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
                combo.Items.AddRange(spec.ComboItems)
                column.ColumnEdit = combo
            End If
        Next
        Appearance.Row.TextOptions.WordWrap = wrap
        If GridControl IsNot Nothing Then
            GridControl.Dock = dock
            GridControl.DataSource = mTable
        End If
    End Sub

#End Region

#Region "Rows"

    ''' <summary>Adds a row with the given cells; bestFit then fits the columns to the contents.</summary>
    Public Sub AddData(ByVal row As PTGridRow, Optional ByVal bestFit As Boolean = True)
        Dim dataRow As DataRow = mTable.NewRow()
        SetValues(dataRow, row)
        mTable.Rows.Add(dataRow)
        If bestFit Then BestFitColumns()
    End Sub

    ''' <summary>
    ''' Writes columnData into every row that holds the key's values. When none does and
    ''' addIfMissing is set, a row is added from rowData (when given), the key and columnData.
    ''' </summary>
    Public Sub MergeData(ByVal key As PTGridRow, ByVal columnData As PTGridRow, ByVal rowData As PTGridRow, ByVal addIfMissing As Boolean)
        Dim rows As List(Of DataRow) = FindRows(key)
        If rows.Count = 0 Then
            If Not addIfMissing Then Exit Sub
            Dim dataRow As DataRow = mTable.NewRow()
            If rowData IsNot Nothing Then SetValues(dataRow, rowData)
            SetValues(dataRow, key)
            SetValues(dataRow, columnData)
            mTable.Rows.Add(dataRow)
        Else
            For Each dataRow As DataRow In rows
                SetValues(dataRow, columnData)
            Next
        End If
    End Sub

    ''' <summary>Empties every cell but the key's in the rows that hold the key's values.</summary>
    Public Sub ClearColumnData(ByVal key As PTGridRow)
        For Each dataRow As DataRow In FindRows(key)
            For Each column As DataColumn In mTable.Columns
                If Not key.ContainsKey(column.ColumnName) Then dataRow(column) = DBNull.Value
            Next
            mDirections.Remove(dataRow)
        Next
    End Sub

    ''' <summary>Removes the rows that hold the key's values.</summary>
    Public Sub RemoveDataRows(ByVal key As PTGridRow)
        For Each dataRow As DataRow In FindRows(key)
            mDirections.Remove(dataRow)
            mTable.Rows.Remove(dataRow)
        Next
    End Sub

    Private Function FindRows(ByVal key As PTGridRow) As List(Of DataRow)
        Dim found As New List(Of DataRow)
        For Each dataRow As DataRow In mTable.Rows
            Dim matches As Boolean = True
            For Each pair As KeyValuePair(Of String, Object) In key
                If Not mTable.Columns.Contains(pair.Key) OrElse Not SameValue(dataRow(pair.Key), pair.Value) Then
                    matches = False
                    Exit For
                End If
            Next
            If matches Then found.Add(dataRow)
        Next
        Return found
    End Function

    Private Shared Function SameValue(ByVal cell As Object, ByVal value As Object) As Boolean
        If IsEmpty(cell) OrElse IsEmpty(value) Then Return IsEmpty(cell) AndAlso IsEmpty(value)
        Return String.Equals(Convert.ToString(cell, Globalization.CultureInfo.InvariantCulture),
                             Convert.ToString(value, Globalization.CultureInfo.InvariantCulture), StringComparison.Ordinal)
    End Function

    Private Shared Function IsEmpty(ByVal value As Object) As Boolean
        Return value Is Nothing OrElse value Is DBNull.Value
    End Function

    ''' <summary>Writes the values of the grid's columns (others are left out); "" empties a cell that holds no text.</summary>
    Private Sub SetValues(ByVal dataRow As DataRow, ByVal values As PTGridRow)
        If values Is Nothing Then Exit Sub
        For Each pair As KeyValuePair(Of String, Object) In values
            If Not mTable.Columns.Contains(pair.Key) Then Continue For
            Dim column As DataColumn = mTable.Columns(pair.Key)
            Dim value As Object = pair.Value
            If IsEmpty(value) OrElse (TypeOf value Is String AndAlso CStr(value) = "" AndAlso column.DataType IsNot GetType(String)) Then value = DBNull.Value
            Dim spec As ColumnSpec = SpecOf(column.ColumnName)
            If spec IsNot Nothing AndAlso spec.ColumnType = ptGridColumnType.HigherLowerColorStyle Then NoteDirection(dataRow, column.ColumnName, dataRow(column), value)
            dataRow(column) = value
        Next
    End Sub

    Private Sub NoteDirection(ByVal dataRow As DataRow, ByVal field As String, ByVal oldValue As Object, ByVal newValue As Object)
        If dataRow.RowState = DataRowState.Detached OrElse IsEmpty(oldValue) OrElse IsEmpty(newValue) Then Exit Sub
        Dim change As Integer = Math.Sign(Convert.ToDouble(newValue).CompareTo(Convert.ToDouble(oldValue)))
        If change = 0 Then Exit Sub
        If Not mDirections.ContainsKey(dataRow) Then mDirections(dataRow) = New Dictionary(Of String, Integer)
        mDirections(dataRow)(field) = change
    End Sub

    Private Function SpecOf(ByVal field As String) As ColumnSpec
        Return mSpecs.Find(Function(s) String.Equals(s.FieldName, field, StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

#Region "Display"

    Private Sub PTGridDEView_CustomColumnDisplayText(ByVal sender As Object, ByVal e As CustomColumnDisplayTextEventArgs) Handles Me.CustomColumnDisplayText
        Dim spec As ColumnSpec = SpecOf(e.Column.FieldName)
        If spec Is Nothing OrElse IsEmpty(e.Value) Then Exit Sub
        Dim text As String = FormatValue(spec, e.ListSourceRowIndex, e.Value)
        If text IsNot Nothing Then e.DisplayText = text
    End Sub

    ''' <summary>The cell's text by the column's format type; Nothing leaves the plain text.</summary>
    Private Function FormatValue(ByVal spec As ColumnSpec, ByVal row As Integer, ByVal value As Object) As String
        Select Case spec.FormatType
            Case ptGridFormatType.ResourceDisplayString
                Return GetText(CStr(value))
            Case ptGridFormatType.fixedFormatString
                If Not String.IsNullOrEmpty(spec.FormatParameter) Then Return String.Format(spec.FormatParameter, value)
            Case ptGridFormatType.strikePriceString
                Dim places As Object = GetListSourceRowCellValue(row, spec.FormatParameter)
                If Not IsEmpty(places) Then Return Convert.ToDecimal(value).ToString("N" & Convert.ToInt32(places))
            Case ptGridFormatType.productPriceString
                Dim product As Object = GetListSourceRowCellValue(row, spec.FormatParameter)
                If Not IsEmpty(product) AndAlso CStr(product) <> "" Then
                    Try
                        Return Utilities.Format.FormatPrice(Convert.ToDouble(value), CStr(product), False)
                    Catch ex As ArgumentException
                        ' Not a symbol (a fill's currency): the plain number is shown.
                    End Try
                End If
            Case Else
                If spec.DisplayFormatType <> FormatType.None AndAlso Not String.IsNullOrEmpty(spec.DisplayFormatString) Then
                    Return String.Format("{0:" & spec.DisplayFormatString & "}", value)
                End If
        End Select
        Return Nothing
    End Function

    Private Sub PTGridDEView_RowCellStyle(ByVal sender As Object, ByVal e As RowCellStyleEventArgs) Handles Me.RowCellStyle
        If mStyle Is Nothing OrElse e.RowHandle < 0 OrElse e.RowHandle >= mTable.DefaultView.Count Then Exit Sub
        Dim directions As Dictionary(Of String, Integer) = Nothing
        Dim change As Integer
        If mDirections.TryGetValue(mTable.DefaultView(e.RowHandle).Row, directions) AndAlso directions.TryGetValue(e.Column.FieldName, change) Then
            e.Appearance.ForeColor = If(change > 0, mStyle.HigherColor, mStyle.LowerColor)
        End If
    End Sub

    ''' <summary>The text of a string key in the current language (the key itself without a string table).</summary>
    Private Shared Function GetText(ByVal key As String) As String
        If Main.Main.Strings Is Nothing Then Return key
        Return Main.Main.Strings.GetValue(key)
    End Function

#End Region

#Region "Menu and combo"

    ''' <summary>Adds the menu item that adds an empty row (the user then fills it in).</summary>
    Public Sub ContextMenuCreateAddRowItem()
        ContextMenu.MenuItems.Add(New MenuItem(GetText("menu.grid.add.row"), AddressOf AddRowItem_Click))
    End Sub

    ''' <summary>Adds the menu item that deletes the row the menu was opened over.</summary>
    Public Sub ContextMenuCreateDeleteRowItem()
        mDeleteRowItem = New MenuItem(GetText("menu.grid.delete.row"), AddressOf DeleteRowItem_Click)
        ContextMenu.MenuItems.Add(mDeleteRowItem)
    End Sub

    Private Sub AddRowItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        AddData(New PTGridRow())
        Dim editable As DevExpress.XtraGrid.Columns.GridColumn = Nothing
        For Each column As DevExpress.XtraGrid.Columns.GridColumn In Columns
            If column.Visible AndAlso column.OptionsColumn.AllowEdit Then
                editable = column
                Exit For
            End If
        Next
        FocusedColumn = editable
        FocusedRowHandle = RowCount - 1
    End Sub

    Private Sub DeleteRowItem_Click(ByVal sender As Object, ByVal e As EventArgs)
        If MenuShownForRowHandle < 0 OrElse MenuShownForRowHandle >= mTable.DefaultView.Count Then Exit Sub
        Dim dataRow As DataRow = mTable.DefaultView(MenuShownForRowHandle).Row
        mDirections.Remove(dataRow)
        mTable.Rows.Remove(dataRow)
        MenuShownForRowHandle = Integer.MinValue
    End Sub

    ''' <summary>The delete item works only over a row.</summary>
    Private Sub ContextMenu_Popup(ByVal sender As Object, ByVal e As EventArgs)
        If mDeleteRowItem IsNot Nothing Then mDeleteRowItem.Enabled = MenuShownForRowHandle >= 0
    End Sub

    ''' <summary>The right button focuses the cell under it and opens the menu there.</summary>
    Private Sub PTGridDEView_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseDown
        If e.Button <> MouseButtons.Right OrElse GridControl Is Nothing OrElse ContextMenu.MenuItems.Count = 0 Then Exit Sub
        Dim hit As DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo = CalcHitInfo(e.Location)
        If hit.InRowCell Then
            FocusedRowHandle = hit.RowHandle
            FocusedColumn = hit.Column
            MenuShownForRowHandle = hit.RowHandle
        Else
            MenuShownForRowHandle = Integer.MinValue
        End If
        ContextMenu.Show(GridControl, e.Location)
    End Sub

    Private Sub PTGridDEView_CellValueChanged(ByVal sender As Object, ByVal e As CellValueChangedEventArgs) Handles Me.CellValueChanged
        Dim spec As ColumnSpec = SpecOf(e.Column.FieldName)
        If spec IsNot Nothing AndAlso spec.ComboItems IsNot Nothing Then
            RaiseEvent SymbolComboValueChanged(Me, New SymbolComboEventArgs(e.RowHandle, If(IsEmpty(e.Value), "", CStr(e.Value))))
        End If
    End Sub

#End Region

End Class
End Namespace
