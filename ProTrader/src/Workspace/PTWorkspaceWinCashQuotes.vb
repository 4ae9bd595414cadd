Namespace Workspace
''' <summary>The kind of workspace window a spot or CFD quote grid is.</summary>
Public Class PTWorkspaceWinCashQuotes
End Class
End Namespace
