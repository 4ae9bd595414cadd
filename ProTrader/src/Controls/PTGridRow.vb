Namespace Controls
''' <summary>
''' A grid row's values by column (field) name. Given to PTGridDEView as data it fills those cells;
''' given as a key it picks the rows whose cells hold all its values.
''' </summary>
Public Class PTGridRow
    Inherits Dictionary(Of String, Object)

    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub

End Class
End Namespace
