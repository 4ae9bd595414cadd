Namespace Workspace
''' <summary>
''' The user's workspace: the windows open in the main window (mainGroup), the styles they are drawn
''' with, and the events that tell them the language or the style changed.
''' </summary>
Public Class PTWorkspace

    Public Event OnLanguageUpdate()
    Public Event OnStyleChange()

    Public ReadOnly mainGroup As New PTWorkspaceGroup()
    Public ReadOnly styles As New PTWorkspaceStyles()

End Class

''' <summary>A group of workspace windows; each window added knows its group.</summary>
Public Class PTWorkspaceGroup

    Public Function GetNewFormId() As Guid
        Return Guid.NewGuid()
    End Function

    Public Sub AddForm(ByVal form As Form, ByVal windowType As Type, ByVal id As Guid)
        If TypeOf form Is Forms.PTForm Then DirectCast(form, Forms.PTForm).workspaceGroup = Me
    End Sub

End Class

''' <summary>The styles the workspace's windows are drawn with.</summary>
Public Class PTWorkspaceStyles
    Public grid As New Controls.PTGridStyle()
End Class
End Namespace
