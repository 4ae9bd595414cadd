' Stands in for the grid control library's editors (DevExpress.XtraEditors): border styles and the
' combo box a grid column edits its cells with.
Namespace XtraEditors.Controls

    ''' <summary>The border drawn around a control.</summary>
    Public Enum BorderStyles
        [Default]
        NoBorder
        Simple
    End Enum

    ''' <summary>The items a combo box offers.</summary>
    Public Class ComboBoxItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of Object)

        Public Sub AddRange(ByVal items As IEnumerable)
            For Each item As Object In items
                Add(item)
            Next
        End Sub
    End Class

End Namespace

Namespace XtraEditors.Repository

    ''' <summary>An editor a grid column edits its cells with.</summary>
    Public MustInherit Class RepositoryItem
    End Class

    ''' <summary>A combo box editor: the cell's value is one of Items.</summary>
    Public Class RepositoryItemComboBox
        Inherits RepositoryItem

        Public ReadOnly Property Items As New Controls.ComboBoxItemCollection()
    End Class

End Namespace
