Namespace Forms
''' <summary>
''' The base of the program's windows. On load the window takes its title (DefaultTitle) and style,
''' then runs OnLoadCore. mStrings is the program's string table, mMsgBox shows errors over the
''' window. A dockable window opens inside the main window (see PTMainForm.DisplayForm).
''' </summary>
Public Class PTForm
    Inherits Form

    Protected mMsgBox As Utilities.PTMsgBox
    ''' <summary>True when the workspace re-created the window rather than the user opening it.</summary>
    Protected mCreatedByWorkspaceLoad As Boolean
    ''' <summary>The border the window keeps for itself (set by forms whose own border differs).</summary>
    Protected mFormBorderStyle As FormBorderStyle
    ''' <summary>The workspace group the window was added to.</summary>
    Public workspaceGroup As Workspace.PTWorkspaceGroup

    Private ReadOnly mDockable As Boolean

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        mCreatedByWorkspaceLoad = LoadedByWorkspace
        mDockable = dockableWindow
        mMsgBox = New Utilities.PTMsgBox(Me)
        mFormBorderStyle = Me.FormBorderStyle
    End Sub

    ''' <summary>True for a window that opens inside the main window.</summary>
    Public ReadOnly Property dockableWindow() As Boolean
        Get
            Return mDockable
        End Get
    End Property

    ''' <summary>Where the window goes when it is not maximised.</summary>
    Public Property NormalLocation() As Point
        Get
            Return Me.Location
        End Get
        Set(ByVal value As Point)
            Me.Location = value
        End Set
    End Property

    ''' <summary>The window's size when it is not maximised.</summary>
    Public Property NormalSize() As Size
        Get
            Return Me.Size
        End Get
        Set(ByVal value As Size)
            Me.Size = value
        End Set
    End Property

    ''' <summary>The string table in use (read on each use, so a language change shows at once).</summary>
    Protected ReadOnly Property mStrings() As Strings.PTStrings
        Get
            Return Main.Main.Strings
        End Get
    End Property

    ''' <summary>The window's title in the current language.</summary>
    Protected Overridable ReadOnly Property DefaultTitle() As String
        Get
            Return Me.Text
        End Get
    End Property

    ''' <summary>What the window does once it is loaded, after its title and style are set.</summary>
    Protected Overridable Sub OnLoadCore()
    End Sub

    ''' <summary>Shows the window's texts in the current language; the base sets the title.</summary>
    Public Overridable Sub UpdateLanguage()
        Me.Text = DefaultTitle
    End Sub

    ''' <summary>Gives the window the workspace's style: the base lets it be minimised and maximised.</summary>
    Public Overridable Sub UpdateStyle()
        Me.MinimizeBox = True
        Me.MaximizeBox = True
    End Sub

    ''' <summary>Shows the window without blocking its caller, above the other windows.</summary>
    Public Sub ShowNonModalOnTop()
        Me.TopMost = True
        Me.Show()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        If DesignMode Then Exit Sub
        Me.Text = DefaultTitle
        UpdateStyle()
        OnLoadCore()
    End Sub

End Class
End Namespace
