#Region " Imports "

Imports System.ComponentModel
Imports ProTrader.Utilities
Imports ProTrader.Custom
Imports EvtaTro.Tools.Common

#End Region

Namespace Forms
    Partial Public Class PTFormBTPages

#Region " Class Members "

        Private aInt As New Base.PTInternet
        Private mHyperlink As String
        ''' <summary>
        ''' Only ever 1 or -1. DocumentComplete adds it to the form height and then negates it.
        ''' </summary>
        Private mAxWebBrowserScrollBug As Integer = 1 ' 1 = add a pixel, -1 = subtract a pixel
        Public tab_id As Integer

#End Region

#Region " Class Constructors "

        Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
            MyBase.New(LoadedByWorkspace, dockableWindow)

            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub

#End Region

#Region " Public Properties "

        ' string to hold the point we want to navigate to.
        Public Property hyperlink() As String
            Get
                Return mHyperlink
            End Get
            Set(ByVal value As String)
                mHyperlink = value
            End Set
        End Property

#End Region

#Region " Protected Methods "

        Protected Overrides ReadOnly Property DefaultTitle() As String
            Get
                Return Me.Text
            End Get
        End Property

        ''' <summary>
        ''' A non-empty hyperlink wins over tab_id. Only an empty or Nothing hyperlink falls back to
        ''' LoadTab.
        ''' </summary>
        Protected Overrides Sub OnLoadCore()
            Try
                Me.Cursor = Cursors.WaitCursor

                'Check if we are called with a hyperlink
                If Not String.IsNullOrEmpty(hyperlink) Then
                    'we are loaded, navigate to that address
                    ClearBrowser()
                    Base.PTInternet.RaiseOnBeforeGetURL()

                    AxWebBrowser.Navigate(Base.PTInternet.GetUniqueURL(hyperlink))
                Else
                    'otherwise just open the tab
                    Call LoadTab()
                End If

                ' Navigate returns before the page finishes loading, so the wait cursor only
                ' covers starting the request.
                Me.Cursor = Cursors.Default

            Catch excep As Exception
                Me.Cursor = Cursors.Default
                mMsgBox.ErrorMsg(excep)
            End Try
        End Sub

#End Region

#Region " Private Methods "

        Private Sub LoadTab()
            Try
                Me.Cursor = Cursors.WaitCursor

                Call ClearBrowser()

                AxWebBrowser.RegisterAsBrowser = True

                Dim tabURL As String
                ' The session cookie is set for the application URL before navigating, so the tab
                ' page opens in the logged-in session.
                Base.PTInternet.InternetSetCookie(Main.Main.ptApplication.ApplicationURL, "SessionID", Main.Main.ptApplication.bridgeTrader.SessionID)
                'got the tab ID run a check
                tabURL = Main.Main.ptApplication.GetTabURL(tab_id)
                'finally navigated browser to the correct URL
                AxWebBrowser.Navigate(Base.PTInternet.GetUniqueURL(tabURL))

                Me.Cursor = Cursors.Default
            Catch excep As Exception
                Me.Cursor = Cursors.Default
                mMsgBox.ErrorMsg(excep)
            End Try
        End Sub

        Private Sub ClearBrowser()
            AxWebBrowser.Navigate("about:blank")
        End Sub

        Private Sub AxWebBrowser_NavigateError(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateErrorEvent) Handles AxWebBrowser.NavigateError
            ' just make no error message appears.
            e.cancel = True
        End Sub

        Private Sub AxWebBrowser_BeforeNavigate2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event) Handles AxWebBrowser.BeforeNavigate2
            ' A page asks to close this window by navigating to this exact script URL. The match
            ' is exact and case-sensitive, so any other spelling navigates as usual.
            If CStr(e.uRL) = "javascript:close_popup_window_helper()" Then
                Me.Close()
            End If
            Base.PTInternet.RaiseOnBeforeGetURL()
        End Sub

        Private Sub AxWebBrowser_NavigateComplete2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event) Handles AxWebBrowser.NavigateComplete2
            Base.PTInternet.RaiseOnAfterGetURL()
        End Sub

        ''' <summary>
        ''' The pop-up is cancelled and reopened as a new tab form. It gets the same title, tab_id
        ''' and size. Its hyperlink is set, so its OnLoadCore goes to the pop-up URL instead of
        ''' calling LoadTab.
        ''' </summary>
        Private Sub AxWebBrowser_NewWindow3(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NewWindow3Event) Handles AxWebBrowser.NewWindow3
            Try
                ' disable the current browser event
                e.cancel = True

                ' creating new instance of the start page so there is no constraint in the number of tabs
                ' you can create
                Dim newForm As New PTFormBTPages(False, True)
                ' set the location of the newly created tab to be the same as the one one which it
                ' was created.
                newForm.hyperlink = e.bstrUrl
                newForm.Text = Me.Text
                newForm.tab_id = Me.tab_id
                newForm.Width = Me.Width
                newForm.Height = Me.Height

                Dim formID As Guid = Main.Main.workspace.mainGroup.GetNewFormId()
                Main.Main.workspace.mainGroup.AddForm(newForm, GetType(workspace.PTWorkspaceWinBTPages), formID)
                Main.Main.mainForm.DisplayForm(newForm, formID)

            Catch excep As Exception
                mMsgBox.ErrorMsg(excep)
            End Try
        End Sub

        ''' <summary>
        ''' Errors are reported and not rethrown, so a failing Stop never blocks the close.
        ''' </summary>
        Private Sub PTFormBTPages_FormClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
            Try
                'Stop the web...
                AxWebBrowser.Stop()
            Catch excep As Exception
                mMsgBox.ErrorMsg(excep)
            End Try
        End Sub

        Private Sub AxWebBrowser_DocumentComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles AxWebBrowser.DocumentComplete
            'Change the size of the Form by 1 pixel to fix the Internet Explorer scrollbar problem
            Me.Height += mAxWebBrowserScrollBug

            ' Flip the sign so the next load undoes this one. A height of 677 becomes 678, then
            ' 677 again, so repeated page loads never make the window drift in size.
            If mAxWebBrowserScrollBug > 0 Then
                mAxWebBrowserScrollBug = -1
            Else
                mAxWebBrowserScrollBug = 1
            End If

            Base.PTInternet.RaiseOnAfterGetURL()
        End Sub

#End Region

    End Class
End Namespace
