Namespace Workspace
''' <summary>The kind of workspace window an order ticket is.</summary>
Public Class PTWorkspaceWinOrderTicket
End Class
End Namespace
