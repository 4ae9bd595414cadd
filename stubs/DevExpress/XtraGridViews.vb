' Stands in for the grid control library's grid views (DevExpress.XtraGrid.Views.Base, .Grid,
' .BandedGrid and .Grid.ViewInfo): what a grid shows of its data source and how. Row handles are the
' rows' positions in the data source's view (the grid does not sort). The drawing is the
' GridControl's DataGridView; the view keeps the options, columns and focus, and raises the events.
Imports DevExpress.XtraGrid.Columns

Namespace XtraGrid.Views.Base

    ''' <summary>When the editor buttons of cells (a combo box's arrow) are shown.</summary>
    Public Enum ShowButtonModeEnum
        [Default]
        ShowAlways
        ShowForFocusedRow
        ShowForFocusedCell
        ShowOnlyInEditor
    End Enum

    Public Class CustomColumnDisplayTextEventArgs
        Inherits EventArgs

        Public Sub New(ByVal column As GridColumn, ByVal listSourceRowIndex As Integer, ByVal value As Object, ByVal displayText As String)
            Me.Column = column
            Me.ListSourceRowIndex = listSourceRowIndex
            Me.Value = value
            Me.DisplayText = displayText
        End Sub

        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property ListSourceRowIndex As Integer
        Public ReadOnly Property Value As Object
        Public Property DisplayText As String
    End Class

    Public Delegate Sub CustomColumnDisplayTextEventHandler(ByVal sender As Object, ByVal e As CustomColumnDisplayTextEventArgs)

    Public Class CellValueChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal value As Object)
            Me.RowHandle = rowHandle
            Me.Column = column
            Me.Value = value
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property Value As Object
    End Class

    Public Delegate Sub CellValueChangedEventHandler(ByVal sender As Object, ByVal e As CellValueChangedEventArgs)

    ''' <summary>A way a GridControl shows its data source.</summary>
    Public MustInherit Class BaseView
        Inherits Component
        Implements ISupportInitialize

        Private mGridControl As GridControl
        Private mUpdateDepth As Integer

        Public Property Name As String
        Public Property BorderStyle As XtraEditors.Controls.BorderStyles

        ''' <summary>The grid the view shows its data in.</summary>
        Public Property GridControl As GridControl
            Get
                Return mGridControl
            End Get
            Set(ByVal value As GridControl)
                mGridControl = value
            End Set
        End Property

        ''' <summary>A mouse button went down over the view (coordinates in the grid).</summary>
        Public Event MouseDown As MouseEventHandler

        ''' <summary>The number of rows shown.</summary>
        Public MustOverride ReadOnly Property RowCount As Integer

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            LayoutChanged()
        End Sub

        ''' <summary>Holds back drawing while the data changes; EndDataUpdate draws the result.</summary>
        Public Sub BeginDataUpdate()
            mUpdateDepth += 1
            If mUpdateDepth = 1 AndAlso mGridControl IsNot Nothing Then mGridControl.SuspendDrawing()
        End Sub

        Public Sub EndDataUpdate()
            If mUpdateDepth = 0 Then Exit Sub
            mUpdateDepth -= 1
            If mUpdateDepth = 0 AndAlso mGridControl IsNot Nothing Then mGridControl.ResumeDrawing()
        End Sub

        ''' <summary>Shows the view's columns and options again after they changed.</summary>
        Public Sub LayoutChanged()
            If mGridControl IsNot Nothing AndAlso mGridControl.MainView Is Me Then mGridControl.ApplyView()
        End Sub

        Friend Sub RaiseMouseDown(ByVal e As MouseEventArgs)
            RaiseEvent MouseDown(Me, e)
        End Sub

    End Class

    ''' <summary>A view that shows the data source's fields in columns.</summary>
    Public MustInherit Class ColumnView
        Inherits BaseView

        Private mFocusedRowHandle As Integer = -1
        Private mFocusedColumn As GridColumn

        Public Sub New()
            Columns = New GridColumnCollection(Me)
        End Sub

        Public ReadOnly Property Columns As GridColumnCollection
        Public Property ShowButtonMode As ShowButtonModeEnum

        ''' <summary>Asks for the text a cell shows; DisplayText starts as the value's plain text.</summary>
        Public Event CustomColumnDisplayText As CustomColumnDisplayTextEventHandler
        ''' <summary>The user changed a cell's value.</summary>
        Public Event CellValueChanged As CellValueChangedEventHandler

        ''' <summary>The data source's rows in the order shown; Nothing without a data source.</summary>
        Friend ReadOnly Property DataView As DataView
            Get
                If GridControl Is Nothing Then Return Nothing
                Dim source As Object = GridControl.DataSource
                If TypeOf source Is DataTable Then Return DirectCast(source, DataTable).DefaultView
                Return TryCast(source, DataView)
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Dim rows As DataView = DataView
                Return If(rows Is Nothing, 0, rows.Count)
            End Get
        End Property

        ''' <summary>The number of data rows (the grid shows no group or total rows).</summary>
        Public ReadOnly Property DataRowCount As Integer
            Get
                Return RowCount
            End Get
        End Property

        Public Property FocusedRowHandle As Integer
            Get
                Return mFocusedRowHandle
            End Get
            Set(ByVal value As Integer)
                mFocusedRowHandle = value
                If GridControl IsNot Nothing Then GridControl.FocusCell(mFocusedRowHandle, mFocusedColumn)
            End Set
        End Property

        Public Property FocusedColumn As GridColumn
            Get
                Return mFocusedColumn
            End Get
            Set(ByVal value As GridColumn)
                mFocusedColumn = value
                If GridControl IsNot Nothing Then GridControl.FocusCell(mFocusedRowHandle, mFocusedColumn)
            End Set
        End Property

        ''' <summary>The value of the field in the row; Nothing for a row or field that isn't there.</summary>
        Public Function GetRowCellValue(ByVal rowHandle As Integer, ByVal fieldName As String) As Object
            Dim rows As DataView = DataView
            If rows Is Nothing OrElse rowHandle < 0 OrElse rowHandle >= rows.Count OrElse Not rows.Table.Columns.Contains(fieldName) Then Return Nothing
            Return rows(rowHandle)(fieldName)
        End Function

        Public Function GetRowCellValue(ByVal rowHandle As Integer, ByVal column As GridColumn) As Object
            Return GetRowCellValue(rowHandle, column.FieldName)
        End Function

        ''' <summary>The value of the field in the data source's row listSourceRowIndex.</summary>
        Public Function GetListSourceRowCellValue(ByVal listSourceRowIndex As Integer, ByVal fieldName As String) As Object
            Return GetRowCellValue(listSourceRowIndex, fieldName)
        End Function

        ''' <summary>The text the cell shows (after CustomColumnDisplayText).</summary>
        Public Function GetRowCellDisplayText(ByVal rowHandle As Integer, ByVal fieldName As String) As String
            Dim column As GridColumn = Columns.ColumnByFieldName(fieldName)
            Dim value As Object = GetRowCellValue(rowHandle, fieldName)
            If column Is Nothing Then Return PlainText(value)
            Return GetDisplayText(rowHandle, column, value)
        End Function

        Friend Function GetDisplayText(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal value As Object) As String
            Dim e As New CustomColumnDisplayTextEventArgs(column, rowHandle, value, PlainText(value))
            RaiseEvent CustomColumnDisplayText(Me, e)
            Return e.DisplayText
        End Function

        ''' <summary>A value's text: "" for none, the short date for a date.</summary>
        Private Shared Function PlainText(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            If TypeOf value Is Date Then Return DirectCast(value, Date).ToShortDateString()
            Return Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
        End Function

        Friend Sub RaiseCellValueChanged(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal value As Object)
            RaiseEvent CellValueChanged(Me, New CellValueChangedEventArgs(rowHandle, column, value))
        End Sub

        ''' <summary>The grid moved the focus to the cell.</summary>
        Friend Sub SetFocus(ByVal rowHandle As Integer, ByVal column As GridColumn)
            mFocusedRowHandle = rowHandle
            mFocusedColumn = column
        End Sub

    End Class

End Namespace

Namespace XtraGrid.Views.Grid

    ''' <summary>How the focused cell is outlined.</summary>
    Public Enum DrawFocusRectStyle
        None
        CellFocus
        RowFocus
        RowFullFocus
    End Enum

    Public Class GridViewAppearances
        Public ReadOnly Property HorzLine As New Utils.AppearanceObject()
        Public ReadOnly Property VertLine As New Utils.AppearanceObject()
        Public ReadOnly Property Row As New Utils.AppearanceObject()
    End Class

    Public Class GridOptionsCustomization
        Public Property AllowFilter As Boolean = True
        Public Property AllowGroup As Boolean = True
        Public Property AllowQuickHideColumns As Boolean = True
        Public Property AllowSort As Boolean = True
    End Class

    Public Class GridOptionsSelection
        Public Property EnableAppearanceFocusedCell As Boolean = True
        Public Property EnableAppearanceFocusedRow As Boolean = True
        Public Property EnableAppearanceHideSelection As Boolean = True
        Public Property UseIndicatorForSelection As Boolean = True
    End Class

    Public Class GridOptionsView
        Public Property ShowColumnHeaders As Boolean = True
        Public Property ShowGroupPanel As Boolean = True
        Public Property ShowHorzLines As Boolean = True
        Public Property ShowIndicator As Boolean = True
        Public Property ShowVertLines As Boolean = True
    End Class

    ''' <summary>Asks for the look of a cell: set Appearance's colours to change it.</summary>
    Public Class RowCellStyleEventArgs
        Inherits EventArgs

        Public Sub New(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal cellValue As Object)
            Me.RowHandle = rowHandle
            Me.Column = column
            Me.CellValue = cellValue
        End Sub

        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn
        Public ReadOnly Property CellValue As Object
        Public ReadOnly Property Appearance As New Utils.AppearanceObject()
    End Class

    Public Delegate Sub RowCellStyleEventHandler(ByVal sender As Object, ByVal e As RowCellStyleEventArgs)

    ''' <summary>A view of rows and columns, like a table.</summary>
    Public Class GridView
        Inherits Base.ColumnView

        Private ReadOnly mAppearance As GridViewAppearances

        Public Sub New()
            mAppearance = CreateAppearances()
        End Sub

        Protected Overridable Function CreateAppearances() As GridViewAppearances
            Return New GridViewAppearances()
        End Function

        Public ReadOnly Property Appearance As GridViewAppearances
            Get
                Return mAppearance
            End Get
        End Property

        Public ReadOnly Property OptionsCustomization As New GridOptionsCustomization()
        Public ReadOnly Property OptionsSelection As New GridOptionsSelection()
        Public ReadOnly Property OptionsView As New GridOptionsView()
        Public Property FocusRectStyle As DrawFocusRectStyle

        Public Event RowCellStyle As RowCellStyleEventHandler

        ''' <summary>Widens or narrows each column without a set width to fit its contents.</summary>
        Public Sub BestFitColumns()
            If GridControl IsNot Nothing Then GridControl.BestFit()
        End Sub

        ''' <summary>What is at the point (in the grid's coordinates).</summary>
        Public Function CalcHitInfo(ByVal pt As Point) As ViewInfo.GridHitInfo
            If GridControl Is Nothing Then Return New ViewInfo.GridHitInfo(-1, Nothing)
            Return GridControl.HitTest(pt)
        End Function

        Friend Function RaiseRowCellStyle(ByVal rowHandle As Integer, ByVal column As GridColumn, ByVal value As Object) As Utils.AppearanceObject
            Dim e As New RowCellStyleEventArgs(rowHandle, column, value)
            RaiseEvent RowCellStyle(Me, e)
            Return e.Appearance
        End Function

    End Class

End Namespace

Namespace XtraGrid.Views.Grid.ViewInfo

    ''' <summary>What lies at a point of a grid view: a row, and a cell of a column in it.</summary>
    Public Class GridHitInfo

        Public Sub New(ByVal rowHandle As Integer, ByVal column As GridColumn)
            Me.RowHandle = rowHandle
            Me.Column = column
        End Sub

        ''' <summary>The row at the point; negative outside the rows.</summary>
        Public ReadOnly Property RowHandle As Integer
        Public ReadOnly Property Column As GridColumn

        Public ReadOnly Property InRow As Boolean
            Get
                Return RowHandle >= 0
            End Get
        End Property

        Public ReadOnly Property InRowCell As Boolean
            Get
                Return RowHandle >= 0 AndAlso Column IsNot Nothing
            End Get
        End Property

    End Class

End Namespace

Namespace XtraGrid.Views.BandedGrid

    Public Class BandedGridViewAppearances
        Inherits Grid.GridViewAppearances

        Public ReadOnly Property BandPanel As New Utils.AppearanceObject()
    End Class

    ''' <summary>A grid view whose column headers sit under bands (the bands' panel has its own look).</summary>
    Public Class BandedGridView
        Inherits Grid.GridView

        Protected Overrides Function CreateAppearances() As Grid.GridViewAppearances
            Return New BandedGridViewAppearances()
        End Function

        Public Shadows ReadOnly Property Appearance As BandedGridViewAppearances
            Get
                Return DirectCast(MyBase.Appearance, BandedGridViewAppearances)
            End Get
        End Property

    End Class

End Namespace
