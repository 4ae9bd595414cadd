Namespace Forms
''' <summary>A window that asks for a person or office and shows the details found for them.</summary>
Public Class PTFormFilterDetail
    Inherits PTFormPrices

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow, False)
    End Sub

End Class
End Namespace
