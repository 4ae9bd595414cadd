Namespace Main
''' <summary>
''' The main window, titled with the site's name. Its Screens menu opens the program's screens,
''' one item each (see AddScreen); the windows open inside it (DisplayForm). Closing it closes the
''' windows it owns (so none is left waiting for the ended message loop) and logs off.
''' </summary>
Public Class PTMainForm
    Inherits Form

    Private ReadOnly mMenu As New MenuStrip()
    Private ReadOnly mScreensMenu As ToolStripMenuItem

    Public Sub New()
        Dim strings As Global.ProTrader.Strings.PTStrings = Main.Strings
        Text = Main.ptApplication.siteName
        IsMdiContainer = True
        Size = New Size(1024, 720)
        StartPosition = FormStartPosition.CenterScreen

        Dim fileMenu As New ToolStripMenuItem(strings.GetValue("menu.file"))
        fileMenu.DropDownItems.Add(strings.GetValue("menu.file.exit"), Nothing, Sub() Close())
        mScreensMenu = New ToolStripMenuItem(strings.GetValue("menu.screens")) With {.Visible = False}
        mMenu.Items.AddRange(New ToolStripItem() {fileMenu, mScreensMenu})
        MainMenuStrip = mMenu
        Controls.Add(mMenu)

        ' The screens, one line each: the title key, how the screen is made, its workspace window type.
        AddScreen("title.cash.quotes.spot", Function() New Forms.PTFormCashQuoteExp(False, True, PTDefaultQuotes.QuoteGridTypes.Spot), GetType(Global.ProTrader.Workspace.PTWorkspaceWinCashQuotes))
        AddScreen("title.cash.quotes.cfd", Function() New Forms.PTFormCashQuoteExp(False, True, PTDefaultQuotes.QuoteGridTypes.CFD), GetType(Global.ProTrader.Workspace.PTWorkspaceWinCashQuotes))
        AddScreen("title.order.ticket", Function() New Forms.PTFormOrderTicketView(Main.ptApplication.companySymbols.FirstOrDefault()?.value, ""), GetType(Global.ProTrader.Workspace.PTWorkspaceWinOrderTicket))
        AddScreen("title.reports", Function() New Forms.PTFormReports(False, True), GetType(Global.ProTrader.Workspace.PTWorkspaceWinReports))
        AddScreen("ttip.tool.bar.button.report.contract.spec", Function() New Forms.PTFormReports(False, True) With {.contractSpecification = True}, GetType(Global.ProTrader.Workspace.PTWorkspaceWinReports))
        AddScreen("title.chart.station", AddressOf ChartStationAfterDisclaimer, GetType(Global.ProTrader.Workspace.PTWorkspaceWinChartStation))
        ' The back-office pages: one item each for the tabs the login's tab privileges list.
        For Each tab As XElement In BackOfficeTabs()
            Dim id As Integer = CInt(tab.Element("id").Value), name As String = tab.Element("name").Value
            AddScreen(name, Function() New Forms.PTFormBTPages(False, True) With {.tab_id = id, .Text = name}, GetType(Global.ProTrader.Workspace.PTWorkspaceWinBTPages))
        Next
    End Sub

    ''' <summary>
    ''' Adds an item, titled with the text of titleKey, that opens a screen: create makes the window
    ''' (Nothing opens none), which joins the workspace's main group as a windowType and is shown.
    ''' </summary>
    Public Sub AddScreen(ByVal titleKey As String, ByVal create As Func(Of Form), ByVal windowType As Type)
        mScreensMenu.DropDownItems.Add(Main.Strings.GetValue(titleKey), Nothing,
                                       Sub()
                                           Dim form As Form = create()
                                           If form IsNot Nothing Then OpenScreen(form, windowType)
                                       End Sub)
        mScreensMenu.Visible = True
    End Sub

    ''' <summary>Adds the window to the workspace's main group as a windowType and shows it.</summary>
    Public Sub OpenScreen(ByVal form As Form, ByVal windowType As Type)
        Dim id As Guid = Main.workspace.mainGroup.GetNewFormId()
        Main.workspace.mainGroup.AddForm(form, windowType, id)
        DisplayForm(form, id)
    End Sub

    ''' <summary>
    ''' The tabs (id, name) the user's tab privileges page lists; none when the server does not
    ''' answer.
    ''' </summary>
    Private Shared Function BackOfficeTabs() As IEnumerable(Of XElement)
        Try
            Return XElement.Parse(DirectCast(Main.ptApplication.bridgeTrader, BTLNET.IBTConnector).TabPrivs()).Elements("tab").ToList()
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.LogErrorMsg("tab privileges", ex)
            Return New XElement() {}
        End Try
    End Function

    ''' <summary>The chart station, once the user agrees to the chart disclaimer (either chart type); else none.</summary>
    Friend Function ChartStationAfterDisclaimer() As Forms.PTFormChartStation
        Using disclaimer As New Forms.PTFormChartQuoteDisclaimer(False, False)
            If disclaimer.ShowDialog(Me) <> DialogResult.Yes Then Return Nothing
        End Using
        Return New Forms.PTFormChartStation(False, True)
    End Function

    ''' <summary>Shows a workspace window: a dockable one inside the main window, any other above it.</summary>
    Public Sub DisplayForm(ByVal form As Form, ByVal formId As Guid)
        If TypeOf form Is Forms.PTForm AndAlso DirectCast(form, Forms.PTForm).dockableWindow Then
            form.MdiParent = Me
            form.Show()
        Else
            form.Show(Me)
        End If
        form.Activate()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        AddHandler Main.ptApplication.OnInvalidSession, AddressOf InvalidSession
    End Sub

    ''' <summary>A server page said the session ended: the user is told and the window closes.</summary>
    Private Sub InvalidSession()
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf InvalidSession))
            Exit Sub
        End If
        Models.Application.ApplicationModel.AppMsgBox.ErrorMsg("error.invalid.session")
        Close()
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        RemoveHandler Main.ptApplication.OnInvalidSession, AddressOf InvalidSession
        For Each owned As Form In OwnedForms
            owned.Close()
        Next
        MyBase.OnFormClosed(e)
        Main.LogOff()
    End Sub

End Class
End Namespace
