Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Windows.Forms
Imports AxSHDocVw
Imports ProTrader.Forms
Imports ProgramMain = ProTrader.Main.Main

''' <summary>The report, back-office page and chart screens, opened from the main window's menu against the stand-in server.</summary>
Public Class BackOfficeScreensTests
    Inherits MainWindowTests

    Private Shared Function Find(Of T As Control)(ByVal form As Control, ByVal name As String) As T
        Return DirectCast(form.Controls.Find(name, True).Single(), T)
    End Function

    Private Shared Function Browser(ByVal form As Control) As AxWebBrowser
        If TypeOf form Is AxWebBrowser Then Return DirectCast(form, AxWebBrowser)
        Return form.Controls.Cast(Of Control)().Select(Function(c) Browser(c)).FirstOrDefault(Function(b) b IsNot Nothing)
    End Function

    ''' <summary>Runs the action while the message boxes it shows are read and closed; answers their texts.</summary>
    Private Shared Function MessagesWhile(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return texts
    End Function

    Private Shared Sub Pick(ByVal combo As ComboBox, ByVal text As String)
        combo.SelectedIndex = combo.FindStringExact(text)
        Assert.NotEqual(-1, combo.SelectedIndex)
    End Sub

    <Fact>
    Public Sub Reports_UpdateShowsThePageOfTheRequest_AMissingPersonGetsTheFormsMessage()
        LogIn("office", "office1")
        Menu("Reports")
        Dim form As PTFormReports = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormReports)().Single()
        Dim page As AxWebBrowser = Browser(form)
        Dim update As Button = Find(Of Button)(form, "ButtonUpdate")
        Pick(Find(Of ComboBox)(form, "cboCategory"), "Customer reports")
        Pick(Find(Of ComboBox)(form, "cboType"), "Closed positions")
        Dim person As ProTrader.Controls.PTAccountSelector = Find(Of ProTrader.Controls.PTAccountSelector)(form, "AccountSelector")
        person.AccountManager.SelectedPerson = "1001"
        Pick(Find(Of ComboBox)(form, "cboDateCoverage"), "Month to Date")
        Find(Of RadioButton)(form, "RadioButtonClose").PerformClick()
        Dim day As Date = ProgramMain.ptApplication.GetServerTime().Date.AddDays(-1)
        Find(Of ProTrader.Controls.PTDateTimePicker)(form, "DateTimePicker").Value = day

        update.PerformClick()
        Assert.True(Find(Of Button)(form, "ButtonCancel").Enabled)
        WaitUntil(Function() update.Enabled)

        Assert.Contains("id=2&person=1001&", page.LocationURL)
        Assert.Contains("type=MTD&", page.LocationURL)
        Assert.Contains("date=" & day.ToString("yyyyMMdd"), page.LocationURL)
        Assert.Equal("Closed positions", page.LocationName)
        Dim period As String = "1 " & day.ToString("MMMM yyyy", Globalization.CultureInfo.InvariantCulture) & " to " & day.ToString("d MMMM yyyy", Globalization.CultureInfo.InvariantCulture)
        Assert.Contains("Person 1001 Ann Baker, MTD", page.PageText)
        Assert.Contains(period, page.PageText)
        Assert.True(Find(Of Button)(form, "ButtonPrint").Enabled)

        person.AccountManager.SelectedPerson = ""
        Dim messages As List(Of String) = MessagesWhile(Sub() update.PerformClick())
        Assert.Equal({"A value is required."}, messages)
        Assert.Equal("about:blank", page.LocationURL)
        Assert.True(update.Enabled)
    End Sub

    <Fact>
    Public Sub Reports_CancelStopsTheRunningRequest()
        LogIn("trader", "trader1")
        Menu("Reports")
        Dim form As PTFormReports = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormReports)().Single()
        Dim page As AxWebBrowser = Browser(form)
        Pick(Find(Of ComboBox)(form, "cboType"), "Account balance")
        Dim cancel As Button = Find(Of Button)(form, "ButtonCancel")

        Find(Of Button)(form, "ButtonUpdate").PerformClick()
        WaitUntil(Function() page.LocationName = "Preparing the report")
        Assert.Contains("person=1001&", page.LocationURL)
        cancel.PerformClick()

        Assert.False(cancel.Enabled)
        Assert.True(Find(Of Button)(form, "ButtonUpdate").Enabled)
        Dim until As Date = Date.UtcNow.AddSeconds(2)
        WaitUntil(Function() Date.UtcNow > until)
        Assert.Equal("about:blank", page.LocationURL)
    End Sub

    <Fact>
    Public Sub ContractSpecification_RunsTheCustomersContractReportForTheUser_WithTheChoicesLocked()
        LogIn("trader", "trader1")
        Menu("Contract Specification")
        Dim form As PTFormReports = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormReports)().Single()
        Dim page As AxWebBrowser = Browser(form)
        WaitUntil(Function() page.LocationName = "Contract specifications")

        Assert.Contains("id=8&person=1001&", page.LocationURL)
        Assert.Contains("EURUSD", page.PageText)
        Assert.False(Find(Of ComboBox)(form, "cboCategory").Enabled)
        Assert.False(Find(Of ComboBox)(form, "cboType").Enabled)
        Assert.Equal("Contract Specification", form.Text)
    End Sub

    <Fact>
    Public Sub BackOfficePage_ShowsTheTab_ANewWindowLinkOpensAPageForm_TheCloseLinkClosesIt()
        LogIn("trader", "trader1")
        Menu("Account statement")
        Dim tab As PTFormBTPages = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormBTPages)().Single()
        Dim page As AxWebBrowser = Browser(tab)
        WaitUntil(Function() page.LocationName = "Account statement")
        Assert.Contains("Your statements are prepared", page.PageText)

        page.FollowLink(page.Links.Single(Function(l) l.OpensNewWindow))
        Dim popup As PTFormBTPages = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormBTPages)().Single(Function(f) f IsNot tab)
        Dim popupPage As AxWebBrowser = Browser(popup)
        WaitUntil(Function() popupPage.LocationName = "Account statement")
        Assert.Equal("Account statement", popup.Text)
        Assert.StartsWith("http://127.0.0.1/tabs/3?nocache=", popupPage.LocationURL)

        popupPage.FollowLink(popupPage.Links.Single(Function(l) l.Url = "javascript:close_popup_window_helper()"))
        Assert.True(popup.IsDisposed)
        Assert.False(tab.IsDisposed)
    End Sub

    ''' <summary>The broker link with its first prices host down (a closed port on this machine).</summary>
    Private Class FirstPricesHostDown
        Inherits RealProxy

        Private ReadOnly mLink As BridgeTraderInterfaces.IBridgeTrader

        Public Sub New(ByVal link As BridgeTraderInterfaces.IBridgeTrader)
            MyBase.New(GetType(BridgeTraderInterfaces.IBridgeTrader))
            mLink = link
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim c As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
            Dim result As Object
            If c.MethodName = "get_PricingServers" Then
                result = New String() {"127.0.0.1:9", mLink.PricingServers(1)}
            Else
                result = c.MethodBase.Invoke(mLink, c.Args)
            End If
            Return New ReturnMessage(result, c.Args, c.ArgCount, c.LogicalCallContext, c)
        End Function
    End Class

    <Fact>
    Public Sub Charts_DisagreeOpensNothing_AgreeAndStandardOpenTheChartStation_FromTheSecondPricesHost()
        LogIn("trader", "trader1")
        Dim answer As Action(Of PTFormChartQuoteDisclaimer) = Nothing
        Dim premiumShown As Boolean
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       Dim disclaimer As PTFormChartQuoteDisclaimer = Application.OpenForms.OfType(Of PTFormChartQuoteDisclaimer)().FirstOrDefault()
                                       If disclaimer Is Nothing OrElse Not disclaimer.Visible Then Exit Sub
                                       premiumShown = Find(Of Button)(disclaimer, "ButtonPremium").Visible
                                       answer(disclaimer)
                                   End Sub
            timer.Start()
            answer = Sub(d) Find(Of Button)(d, "ButtonDisagree").PerformClick()
            Menu("Chart Station")
            Assert.Empty(ProgramMain.mainForm.MdiChildren.OfType(Of PTFormChartStation)())

            ProgramMain.ptApplication.bridgeTrader = CType(New FirstPricesHostDown(ProgramMain.ptApplication.bridgeTrader).GetTransparentProxy(), BridgeTraderInterfaces.IBridgeTrader)
            answer = Sub(d)
                         Dim standard As Button = Find(Of Button)(d, "ButtonStandard")
                         Assert.False(standard.Enabled)
                         Find(Of CheckBox)(d, "chkAgree").Checked = True
                         standard.PerformClick()
                     End Sub
            Menu("Chart Station")
        End Using
        Assert.Equal(ProgramMain.ptApplication.CanViewPremiumCharts, premiumShown)
        Dim chart As PTFormChartStation = ProgramMain.mainForm.MdiChildren.OfType(Of PTFormChartStation)().Single()
        Dim page As AxWebBrowser = Browser(chart)
        WaitUntil(Function() page.LocationName.StartsWith("Chart station: "))

        Assert.StartsWith("http://localhost/charts/ChartStation.php?login=1001&symbol=", page.LocationURL)
        Assert.Contains("Login 1001, company 1", page.PageText)
    End Sub

End Class
