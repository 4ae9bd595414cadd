Namespace Workspace
''' <summary>The kind of workspace window a report screen is (the window type its group records).</summary>
Public Class PTWorkspaceWinReports
End Class

''' <summary>The kind of workspace window a back-office page is.</summary>
Public Class PTWorkspaceWinBTPages
End Class

''' <summary>The kind of workspace window a chart station is.</summary>
Public Class PTWorkspaceWinChartStation
End Class
End Namespace
