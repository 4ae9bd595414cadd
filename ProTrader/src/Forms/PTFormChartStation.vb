' Hosts an embedded web browser that shows a chart page for one symbol, with a fallback to a
' second host. OnLoadCore builds two URLs that differ only by host, resets the attempt counter and
' arms mOpenURL. The first VisibleChanged after that starts the first navigation. A navigation
' error triggers one retry on the second host; a second error shows a message and closes the form.
' Browser before and after navigation events are relayed to PTInternet.
Imports Models.Application

Namespace Forms
Public Class PTFormChartStation
    Inherits PTForm

    Private m_strURL1 As String
    Private m_strURL2 As String
    Private m_intAttempt As Integer
    Private m_strErrorStatusCode As String

    Private mSymbol As String
    Private mOpenURL As Boolean

#Region " Windows Form Designer generated code "

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow)

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        mFormBorderStyle = Me.FormBorderStyle
    End Sub

#End Region

    Public Property symbol() As String
        Get
            symbol = mSymbol
        End Get

        Set(ByVal Value As String)
            mSymbol = Value
        End Set
    End Property

    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            Return mStrings.GetValue("title.chart.station")
        End Get
    End Property

    Protected Overrides Sub OnLoadCore()
        Dim strQueryString As String

        ' With no symbol assigned, the form falls back to the company symbol list's entry at index
        ' 1, and only when that list is non-empty.
        If mSymbol = "" Then
            If Not ApplicationModel.SymbolsCompany Is Nothing AndAlso ApplicationModel.SymbolsCompany.Count > 0 Then
                mSymbol = ApplicationModel.SymbolsCompany(1).Symbol
            End If
        End If

        strQueryString = "/charts/ChartStation.php" & "?login=" & Base.PTUser.currentUser.ID() & "&symbol=" & mSymbol & "&cid=" & Main.ptApplication.CompanyID.ToString
        m_strURL1 = "http://" & Main.ptApplication.PricesHost1 & strQueryString
        m_strURL2 = "http://" & Main.ptApplication.PricesHost2 & strQueryString

        ' m_intAttempt is shared by OpenURL and the error handler: 0 before any navigation, 1 on
        ' the first host, 2 on the second.
        m_intAttempt = 0
        mOpenURL = True
    End Sub

    Private Sub AxWebBrowser_NavigateError(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateErrorEvent) Handles AxWebBrowser.NavigateError
        Try
            ' After the first failure the count is 1, so OpenURL tries host 2; after the second
            ' failure the count is 2, so the form shows the error and closes.
            If m_intAttempt < 2 Then
                Me.OpenURL()
            Else
                mMsgBox.ErrorMsg("error.technical.difficulties")
                Me.Close()
            End If
        Catch ex As Exception
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub

    Private Sub OpenURL()
        Dim url As String = ""

        AxWebBrowser.Navigate("about:blank")
        m_intAttempt = m_intAttempt + 1

        ' Any count above 2 would leave url empty, but the NavigateError guard stops OpenURL from
        ' being called at that point.
        Select Case m_intAttempt
            Case 1
                url = m_strURL1
            Case 2
                url = m_strURL2
        End Select
        AxWebBrowser.Navigate(url)
    End Sub

    Private Sub AxWebBrowser_BeforeNavigate2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event) Handles AxWebBrowser.BeforeNavigate2
        Base.PTInternet.RaiseOnBeforeGetURL()
    End Sub

    Private Sub AxWebBrowser_NavigateComplete2(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event) Handles AxWebBrowser.NavigateComplete2
        Base.PTInternet.RaiseOnAfterGetURL()
    End Sub

    Private Sub PTFormChartStation_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged
        Try
            ' The flag is cleared before navigating, so later hide and show cycles do not reload
            ' the page.
            If mOpenURL Then
                Me.Cursor = Cursors.WaitCursor
                mOpenURL = False
                Me.OpenURL()
                Me.Cursor = Cursors.Default
            End If
        Catch ex As Exception
            ' Restores the cursor on failure, since the normal reset line is skipped when OpenURL
            ' throws.
            Me.Cursor = Cursors.Default
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub
End Class
End Namespace
