Namespace Controls
''' <summary>The program's grid control; its MainView (a PTGridDEView) holds the columns and rows.</summary>
Public Class PTGridDE
    Inherits DevExpress.XtraGrid.GridControl
End Class
End Namespace
