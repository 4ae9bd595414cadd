' Stands in for the grid control library's grid columns (DevExpress.XtraGrid.Columns): a column shows
' one field of the data source, with its caption, width, cell appearance and editor.
Namespace XtraGrid.Columns

    ''' <summary>Whether the user may edit a column's cells.</summary>
    Public Class OptionsColumn
        Public Property AllowEdit As Boolean = True
    End Class

    ''' <summary>A column of a grid view, showing the data source's field FieldName.</summary>
    Public Class GridColumn
        Public Property FieldName As String
        Public Property Caption As String
        Public Property ToolTip As String
        Public Property Visible As Boolean = True
        ''' <summary>The width in pixels; 0 leaves it to the grid.</summary>
        Public Property Width As Integer
        Public ReadOnly Property AppearanceCell As New Utils.AppearanceObject()
        Public ReadOnly Property OptionsColumn As New OptionsColumn()
        ''' <summary>The editor of the cells; Nothing edits them as text.</summary>
        Public Property ColumnEdit As XtraEditors.Repository.RepositoryItem
        Public Property View As Views.Base.ColumnView
    End Class

    ''' <summary>A view's columns, in the order they are shown.</summary>
    Public Class GridColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridColumn)

        Private ReadOnly mView As Views.Base.ColumnView

        Public Sub New(ByVal view As Views.Base.ColumnView)
            mView = view
        End Sub

        ''' <summary>Adds a column showing the field and returns it.</summary>
        Public Function AddField(ByVal fieldName As String) As GridColumn
            Dim column As New GridColumn With {.FieldName = fieldName, .Caption = fieldName}
            Add(column)
            Return column
        End Function

        ''' <summary>The column showing the field, or Nothing.</summary>
        Public Function ColumnByFieldName(ByVal fieldName As String) As GridColumn
            For Each column As GridColumn In Me
                If String.Equals(column.FieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return column
            Next
            Return Nothing
        End Function

        Default Public Overloads ReadOnly Property Item(ByVal fieldName As String) As GridColumn
            Get
                Return ColumnByFieldName(fieldName)
            End Get
        End Property

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As GridColumn)
            item.View = mView
            MyBase.InsertItem(index, item)
        End Sub

    End Class

End Namespace
