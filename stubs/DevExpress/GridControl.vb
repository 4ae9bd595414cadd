' Stands in for the grid control library's grid control (DevExpress.XtraGrid.GridControl): a control
' that shows its DataSource (a DataTable or DataView) through its MainView. Here a DataGridView draws
' it: one column per visible column of the view (the columns fill its width), cell texts and colours
' from the view's events, the view's options applied when the layout is built (DataSource set,
' EndInit, LayoutChanged).
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid

Namespace XtraGrid

    ''' <summary>The views a grid holds.</summary>
    Public Class ViewRepositoryCollection
        Inherits System.Collections.ObjectModel.Collection(Of BaseView)

        Public Sub AddRange(ByVal views() As BaseView)
            For Each view As BaseView In views
                If Not Contains(view) Then Add(view)
            Next
        End Sub
    End Class

    Public Class GridControl
        Inherits UserControl
        Implements ISupportInitialize

        Private ReadOnly mGrid As New DataGridView()
        Private mMainView As BaseView
        Private mDataSource As Object
        Private mEditing As Boolean

        Public Sub New()
            mGrid.Dock = DockStyle.Fill
            mGrid.AutoGenerateColumns = False
            mGrid.AllowUserToAddRows = False
            mGrid.AllowUserToDeleteRows = False
            mGrid.AllowUserToResizeRows = False
            mGrid.SelectionMode = DataGridViewSelectionMode.CellSelect
            mGrid.MultiSelect = False
            mGrid.ScrollBars = ScrollBars.Vertical
            mGrid.BackgroundColor = SystemColors.Window
            mGrid.BorderStyle = Windows.Forms.BorderStyle.None
            Controls.Add(mGrid)
            AddHandler mGrid.CellFormatting, AddressOf Grid_CellFormatting
            AddHandler mGrid.CellBeginEdit, Sub() mEditing = True
            AddHandler mGrid.CellEndEdit, Sub() mEditing = False
            AddHandler mGrid.CellValueChanged, AddressOf Grid_CellValueChanged
            AddHandler mGrid.CurrentCellDirtyStateChanged, AddressOf Grid_CurrentCellDirtyStateChanged
            AddHandler mGrid.EditingControlShowing, AddressOf Grid_EditingControlShowing
            AddHandler mGrid.CurrentCellChanged, AddressOf Grid_CurrentCellChanged
            AddHandler mGrid.MouseDown, AddressOf Grid_MouseDown
            AddHandler mGrid.Resize, Sub() FitColumns()
            AddHandler mGrid.RowsAdded, Sub() FitColumns()
            AddHandler mGrid.RowsRemoved, Sub() FitColumns()
            AddHandler mGrid.DataError, Sub(sender As Object, e As DataGridViewDataErrorEventArgs) e.ThrowException = False
        End Sub

        ''' <summary>The view the grid shows its data through.</summary>
        Public Property MainView As BaseView
            Get
                Return mMainView
            End Get
            Set(ByVal value As BaseView)
                mMainView = value
                If value IsNot Nothing Then
                    value.GridControl = Me
                    If Not ViewCollection.Contains(value) Then ViewCollection.Add(value)
                End If
                ApplyView()
            End Set
        End Property

        Public ReadOnly Property ViewCollection As New ViewRepositoryCollection()

        ''' <summary>The data shown: a DataTable or a DataView.</summary>
        Public Property DataSource As Object
            Get
                Return mDataSource
            End Get
            Set(ByVal value As Object)
                mDataSource = value
                ApplyView()
            End Set
        End Property

        Private ReadOnly Property View As ColumnView
            Get
                Return TryCast(mMainView, ColumnView)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ApplyView()
        End Sub

        ''' <summary>Builds the DataGridView's columns from the view's and applies the view's options.</summary>
        Friend Sub ApplyView()
            Dim columnView As ColumnView = View
            If columnView Is Nothing Then Exit Sub
            mGrid.DataSource = Nothing
            mGrid.Columns.Clear()
            Dim gridView As GridView = TryCast(columnView, GridView)
            For Each column As GridColumn In columnView.Columns
                If Not column.Visible Then Continue For
                Dim combo As XtraEditors.Repository.RepositoryItemComboBox = TryCast(column.ColumnEdit, XtraEditors.Repository.RepositoryItemComboBox)
                Dim shown As DataGridViewColumn
                If combo IsNot Nothing Then
                    Dim comboColumn As New DataGridViewComboBoxColumn()
                    For Each item As Object In combo.Items
                        comboColumn.Items.Add(item)
                    Next
                    comboColumn.DisplayStyle = If(columnView.ShowButtonMode = ShowButtonModeEnum.ShowAlways,
                                                  DataGridViewComboBoxDisplayStyle.ComboBox, DataGridViewComboBoxDisplayStyle.DropDownButton)
                    comboColumn.FlatStyle = FlatStyle.Flat
                    shown = comboColumn
                Else
                    shown = New DataGridViewTextBoxColumn()
                End If
                shown.DataPropertyName = column.FieldName
                shown.Name = column.FieldName
                shown.HeaderText = column.Caption
                shown.ToolTipText = column.ToolTip
                shown.Tag = column
                shown.ReadOnly = Not column.OptionsColumn.AllowEdit
                If column.Width > 0 Then shown.Width = column.Width
                shown.DefaultCellStyle.Alignment = Alignment(column.AppearanceCell.TextOptions.HAlignment)
                If gridView IsNot Nothing AndAlso Not gridView.OptionsCustomization.AllowSort Then shown.SortMode = DataGridViewColumnSortMode.NotSortable
                mGrid.Columns.Add(shown)
            Next
            If gridView IsNot Nothing Then ApplyOptions(gridView)
            Select Case columnView.BorderStyle
                Case XtraEditors.Controls.BorderStyles.NoBorder : BorderStyle = Windows.Forms.BorderStyle.None
                Case XtraEditors.Controls.BorderStyles.Simple : BorderStyle = Windows.Forms.BorderStyle.FixedSingle
                Case Else : BorderStyle = Windows.Forms.BorderStyle.Fixed3D
            End Select
            mGrid.DataSource = mDataSource
            FitColumns()
        End Sub

        Private Sub ApplyOptions(ByVal view As GridView)
            With view.OptionsView
                mGrid.ColumnHeadersVisible = .ShowColumnHeaders
                mGrid.RowHeadersVisible = .ShowIndicator
                If .ShowHorzLines AndAlso .ShowVertLines Then
                    mGrid.CellBorderStyle = DataGridViewCellBorderStyle.Single
                ElseIf .ShowHorzLines Then
                    mGrid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
                ElseIf .ShowVertLines Then
                    mGrid.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical
                Else
                    mGrid.CellBorderStyle = DataGridViewCellBorderStyle.None
                End If
            End With
            With view.Appearance
                If .HorzLine.Options.UseBackColor Then
                    mGrid.GridColor = .HorzLine.BackColor
                ElseIf .VertLine.Options.UseBackColor Then
                    mGrid.GridColor = .VertLine.BackColor
                End If
                If .Row.Options.UseFont AndAlso .Row.Font IsNot Nothing Then mGrid.DefaultCellStyle.Font = .Row.Font
                If .Row.Options.UseBackColor Then mGrid.DefaultCellStyle.BackColor = .Row.BackColor
                If .Row.Options.UseForeColor Then mGrid.DefaultCellStyle.ForeColor = .Row.ForeColor
                mGrid.DefaultCellStyle.WrapMode = If(.Row.TextOptions.WordWrap = Utils.WordWrap.Wrap, DataGridViewTriState.True, DataGridViewTriState.False)
            End With
            ' Without the focused cell's or row's own look, a selected cell looks like any other.
            If Not view.OptionsSelection.EnableAppearanceFocusedCell AndAlso Not view.OptionsSelection.EnableAppearanceFocusedRow Then
                mGrid.DefaultCellStyle.SelectionBackColor = mGrid.DefaultCellStyle.BackColor
                mGrid.DefaultCellStyle.SelectionForeColor = mGrid.DefaultCellStyle.ForeColor
            End If
        End Sub

        Private Shared Function Alignment(ByVal value As Utils.HorzAlignment) As DataGridViewContentAlignment
            Select Case value
                Case Utils.HorzAlignment.Far : Return DataGridViewContentAlignment.MiddleRight
                Case Utils.HorzAlignment.Center : Return DataGridViewContentAlignment.MiddleCenter
                Case Else : Return DataGridViewContentAlignment.MiddleLeft
            End Select
        End Function

        Friend Sub SuspendDrawing()
            mGrid.SuspendLayout()
        End Sub

        Friend Sub ResumeDrawing()
            mGrid.ResumeLayout()
            mGrid.Invalidate()
        End Sub

        ''' <summary>
        ''' Shares the grid's width out by what each column without a set width needs for its header
        ''' and cells (the columns fill the width, as the view's automatic column width has them).
        ''' </summary>
        Friend Sub BestFit()
            For Each shown As DataGridViewColumn In mGrid.Columns
                Dim column As GridColumn = TryCast(shown.Tag, GridColumn)
                If column IsNot Nothing AndAlso column.Width <= 0 Then shown.FillWeight = Math.Max(1, shown.GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True))
            Next
            FitColumns()
        End Sub

        ''' <summary>Gives the columns without a set width the room the others leave, by their weights.</summary>
        Private Sub FitColumns()
            Dim room As Integer = mGrid.ClientSize.Width - 2 - If(mGrid.RowHeadersVisible, mGrid.RowHeadersWidth, 0)
            Dim rowsHeight As Integer = mGrid.Rows.GetRowsHeight(DataGridViewElementStates.Visible) + If(mGrid.ColumnHeadersVisible, mGrid.ColumnHeadersHeight, 0)
            If rowsHeight > mGrid.ClientSize.Height Then room -= SystemInformation.VerticalScrollBarWidth
            Dim weights As Single = 0
            For Each shown As DataGridViewColumn In mGrid.Columns
                Dim column As GridColumn = TryCast(shown.Tag, GridColumn)
                If column IsNot Nothing AndAlso column.Width > 0 Then room -= shown.Width Else weights += shown.FillWeight
            Next
            If weights <= 0 OrElse room <= 0 Then Exit Sub
            For Each shown As DataGridViewColumn In mGrid.Columns
                Dim column As GridColumn = TryCast(shown.Tag, GridColumn)
                If column Is Nothing OrElse column.Width <= 0 Then shown.Width = Math.Max(shown.MinimumWidth, CInt(Math.Floor(room * shown.FillWeight / weights)))
            Next
        End Sub

        Friend Function HitTest(ByVal pt As Point) As Views.Grid.ViewInfo.GridHitInfo
            Dim hit As DataGridView.HitTestInfo = mGrid.HitTest(pt.X, pt.Y)
            Dim column As GridColumn = Nothing
            If hit.ColumnIndex >= 0 Then column = TryCast(mGrid.Columns(hit.ColumnIndex).Tag, GridColumn)
            If hit.Type <> DataGridViewHitTestType.Cell Then column = Nothing
            Return New Views.Grid.ViewInfo.GridHitInfo(If(hit.Type = DataGridViewHitTestType.Cell OrElse hit.Type = DataGridViewHitTestType.RowHeader, hit.RowIndex, -1), column)
        End Function

        ''' <summary>Makes the cell current, when the row and the column are shown.</summary>
        Friend Sub FocusCell(ByVal rowHandle As Integer, ByVal column As GridColumn)
            If column Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= mGrid.Rows.Count OrElse Not mGrid.Columns.Contains(column.FieldName) Then Exit Sub
            Dim cell As DataGridViewCell = mGrid.Rows(rowHandle).Cells(column.FieldName)
            If cell.Visible AndAlso mGrid.CurrentCell IsNot cell Then mGrid.CurrentCell = cell
        End Sub

        Private Sub Grid_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
            Dim columnView As ColumnView = View
            If columnView Is Nothing OrElse e.RowIndex < 0 Then Exit Sub
            Dim column As GridColumn = TryCast(mGrid.Columns(e.ColumnIndex).Tag, GridColumn)
            If column Is Nothing Then Exit Sub
            ' A combo box shows its value as it is (one of its items).
            If Not TypeOf column.ColumnEdit Is XtraEditors.Repository.RepositoryItemComboBox Then
                e.Value = columnView.GetDisplayText(e.RowIndex, column, e.Value)
                e.FormattingApplied = True
            End If
            Dim gridView As GridView = TryCast(columnView, GridView)
            If gridView Is Nothing Then Exit Sub
            Dim look As Utils.AppearanceObject = gridView.RaiseRowCellStyle(e.RowIndex, column, columnView.GetRowCellValue(e.RowIndex, column))
            If Not look.ForeColor.IsEmpty Then
                e.CellStyle.ForeColor = look.ForeColor
                e.CellStyle.SelectionForeColor = look.ForeColor
            End If
            If Not look.BackColor.IsEmpty Then e.CellStyle.BackColor = look.BackColor
        End Sub

        ''' <summary>
        ''' Only a change the user made is raised, not one of the data source; the new value is in the
        ''' data source's row by then.
        ''' </summary>
        Private Sub Grid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
            Dim columnView As ColumnView = View
            If Not mEditing OrElse columnView Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Exit Sub
            Dim column As GridColumn = TryCast(mGrid.Columns(e.ColumnIndex).Tag, GridColumn)
            If column Is Nothing Then Exit Sub
            Dim value As Object = mGrid.Rows(e.RowIndex).Cells(e.ColumnIndex).Value
            Dim row As DataRowView = TryCast(mGrid.Rows(e.RowIndex).DataBoundItem, DataRowView)
            If row IsNot Nothing Then
                If Not Equals(row(column.FieldName), value) Then row(column.FieldName) = If(value, DBNull.Value)
                If row.IsEdit Then row.EndEdit()
            End If
            columnView.RaiseCellValueChanged(e.RowIndex, column, value)
        End Sub

        ''' <summary>A combo box's choice is posted as soon as it is made.</summary>
        Private Sub Grid_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As EventArgs)
            If mGrid.IsCurrentCellDirty AndAlso TypeOf mGrid.CurrentCell Is DataGridViewComboBoxCell Then mGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End Sub

        Private Sub Grid_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
            Dim combo As ComboBox = TryCast(e.Control, ComboBox)
            If combo Is Nothing Then Exit Sub
            RemoveHandler combo.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
            AddHandler combo.SelectionChangeCommitted, AddressOf Combo_SelectionChangeCommitted
        End Sub

        Private Sub Combo_SelectionChangeCommitted(ByVal sender As Object, ByVal e As EventArgs)
            mGrid.BeginInvoke(New Action(Sub() mGrid.EndEdit()))
        End Sub

        Private Sub Grid_CurrentCellChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim columnView As ColumnView = View
            If columnView Is Nothing OrElse mGrid.CurrentCell Is Nothing Then Exit Sub
            columnView.SetFocus(mGrid.CurrentCell.RowIndex, TryCast(mGrid.CurrentCell.OwningColumn.Tag, GridColumn))
        End Sub

        Private Sub Grid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs)
            If mMainView IsNot Nothing Then mMainView.RaiseMouseDown(e)
        End Sub

    End Class

End Namespace
