' Shows a reports screen. The user picks a report category, a report type and a date coverage,
' plus a person or office. The form builds a query URL from those choices and loads the report
' into an embedded web browser, where it can be viewed and printed. Choosing a category rebinds
' the types, choosing a type rebinds the coverages, and SetVisibility reconfigures the account
' selector from the category's flags. ButtonUpdate_Click validates, then GetURL and
' NavigateToReportURL start a request guarded by RequestTimer. DocumentComplete, NavigateError, a
' timer tick or Cancel end the request through EnableButtons, which all share mSelectedCategory,
' mSelectedReport and mReportURL. In contract-specification mode the selectors are bypassed in
' favour of a fixed category and report, and any popup from a report opens as a new instance of
' this form.
Imports System.ComponentModel
Imports PTPresentation
Imports System.Text
Imports ProTrader.Base
Imports ProTrader.Base.PTReports
Imports ProTrader.Main
Imports Models
Imports System.Drawing.Printing
Imports System.Threading
Imports IxroLor

Namespace Forms
''' <summary>
''' Builds on the filter-detail base form. It overrides loading, language updates, cancelling and
''' the title, and turns the price-update hooks into no-ops.
''' </summary>
Public Class PTFormReports
    Inherits PTFormFilterDetail

#Region "windows form controls"

#Region "public properties"

    ''' <summary>
    ''' When True, OnLoadCore and ButtonUpdate_Click go straight to RunContractSpecification, the
    ''' selectors are locked after loading, GetURL uses the current user's ID, and DefaultTitle
    ''' changes; it must be set before the form loads to take effect there.
    ''' </summary>
    Private mRunContractSpecification As Boolean
    Public Property contractSpecification() As Boolean
        Get
            Return mRunContractSpecification
        End Get
        Set(ByVal value As Boolean)
            mRunContractSpecification = value
        End Set
    End Property

    ''' <summary>
    ''' URL that OnLoadCore opens instead of waiting for Update; AxWebBrowser_NewWindow3 sets it on
    ''' the form it creates for a popup. Left unset it compares equal to "" in VB, so nothing is
    ''' loaded.
    ''' </summary>
    Private mHyperlink As String
    Public Property hyperlink() As String
        Get
            Return mHyperlink
        End Get
        Set(ByVal value As String)
            mHyperlink = value
        End Set
    End Property

#End Region

#Region "private members"
    ''' <summary>
    ''' Holds the first browser object reported by NavigateComplete2 while this is Nothing;
    ''' DocumentComplete acts only when the completing object is this one, then resets it so the
    ''' next navigation is captured again.
    ''' </summary>
    Private m_glpDisp As Object
    Private mProgressPercentage As Integer
    Private mProgressText As String

#End Region

#Region "properties"

    ''' <summary>
    ''' Current report and category, cleared and reassigned by the combo handlers, by UpdateLanguage
    ''' and by RunContractSpecification; GetURL needs both to be set.
    ''' </summary>
    Private mSelectedReport As PTReport
    Private mSelectedCategory As PTReportCategory

#End Region

#End Region

#Region "constructor"
    ''' <summary>
    ''' Arguments pass straight to the base form; DoOnCreate must follow InitializeComponent because
    ''' it uses AccountSelector and WaitControl created there.
    ''' </summary>
    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow)
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
        DoOnCreate()
    End Sub

    ''' <summary>
    ''' Hooks up the account selector, keeps its manager for SetVisibility and GetURL, and starts
    ''' with no person or value chosen; the wait control stays hidden until
    ''' ButtonUpdateEnabled(False) starts its animation.
    ''' </summary>
    Private Sub DoOnCreate()
        InitializeAccountSelector(AccountSelector, ToolTip)
        mAccountManager = AccountSelector.AccountManager
        With mAccountManager
            .SelectedPerson = ""
            .SelectedValue = ""
            .ShowAllPersonItemForUnselectedOffice = False
        End With
        With WaitControl
            .imgList = ImageList
            .BackgroundImage = Nothing
            .Visible = False
        End With
    End Sub
#End Region

#Region "form methods"

    Private mAccountManager As Utilities.PTAccountSelectorManager

    Private Enum ReportTime
        close = 0
        current = 1
    End Enum

#Region " tab sequence "

#End Region

#Region "Initialize Controls"

    ''' <summary>
    ''' Resets the three combos, limits the date, defaults to Current mode and blanks the browser,
    ''' then selects a starting category. In contract-specification mode that category is found by
    ''' name; otherwise the first entry is selected, which fires the category handler and binds the
    ''' types.
    ''' </summary>
    Private Sub InitializeControls()

        ' The change handlers treat -1 as no selection and clear the dependent combos.
        cboCategory.SelectedIndex = -1
        cboDateCoverage.SelectedIndex = -1
        cboType.SelectedIndex = -1

#Region "current date"
        ' The latest close date that can be chosen is the server's time rather than the local
        ' clock.
        DateTimePicker.MaxDate = Main.ptApplication.GetServerTime
#End Region

        ' Calls the click handler directly to start in Current mode with the date picker disabled;
        ' the handler ignores its arguments.
        RadioButtonCurrent_Click(Me, Nothing)

        ' clean up browser panel 
        ClearBrowser()

#Region "setup report category"

        If cboCategory.Items.Count > 0 Then

            If mRunContractSpecification Then

                Dim contractSpecCategory As Base.PTReports.PTReportCategory = Main.ptApplication.reportsInfo.GetCategory("1")
                Dim selectedItem As Models.PTListItem(Of Base.PTReports.PTReportCategory) = Nothing

                ' Matches on display name; the item built here is only tested for Nothing below,
                ' while contractSpecCategory itself supplies the text.
                For Each item As Models.PTListItem(Of Base.PTReports.PTReportCategory) In cboCategory.Items
                    If contractSpecCategory.name = item.display Then
                        selectedItem = New Models.PTListItem(Of Base.PTReports.PTReportCategory)(contractSpecCategory, contractSpecCategory.name)
                        Exit For
                    End If
                Next

                ' The category may be absent from the combo because BindCategoriesDropDown skips
                ' hidden categories; the first listed category is used instead.
                If selectedItem Is Nothing Then
                    selectedItem = cboCategory.Items.Item(0)
                    contractSpecCategory = selectedItem.valueObject
                End If

                ' Both combos are set by name, so the entries whose display text matches these
                ' names get selected.
                cboCategory.Text = contractSpecCategory.name
                cboType.Text = contractSpecCategory.GetReport("8").name

            Else
                ' Selecting index 0 raises cboCategory_SelectedIndexChanged, which sets
                ' mSelectedCategory and binds the report types.
                cboCategory.SelectedIndex = 0
            End If

        End If

#End Region

        If mAccountManager.Visible = False Then mAccountManager.Visible = True

    End Sub

    'Clean up browser 
    Private Sub ClearBrowser()
        'remove all warning screens, clean everything up before requesting a new report from the bridgetrader!
        AxWebBrowser.Navigate("about:blank")
        ' With mReportURL empty, an error raised while loading about:blank falls back to the
        ' browser's own URL in AlertBrowserError.
        mReportURL = ""
    End Sub

    ''' <summary>
    ''' Enables the type combo once a category is chosen and the coverage combo once a type is
    ''' chosen, then shapes the account selector from the category's flags. The ElseIf chain uses
    ''' the first flag that matches in the order admin, admin employee, office, office employee,
    ''' customer. canResetCustomer False keeps a person already entered for employee and customer
    ''' categories; the admin branch always resets it.
    ''' </summary>
    Private Sub SetVisibility(Optional ByVal canResetCustomer As Boolean = True)

        Try

            Dim enableReportType As Boolean = False
            Dim enableDateCoverage As Boolean = False

            If cboCategory.SelectedIndex >= 0 Then
                enableReportType = True
            End If

            ' Reads cboType.Enabled before it is updated below, so coverage follows the type
            ' combo's state from the previous call; the category handler's own call in its Finally
            ' block catches up after the type handler's call.
            If cboType.Enabled And cboType.SelectedIndex >= 0 Then
                enableDateCoverage = True
            End If

            cboType.Enabled = enableReportType
            cboDateCoverage.Enabled = enableDateCoverage

            ' Without a category the combos are still updated, but the account selector keeps its
            ' current setup.
            If mSelectedCategory Is Nothing Then
                Exit Sub
            End If

            'are we switching report within a category
            '335152 :: Coverage Closed is deselected for the Count/Cross Reports when the Reports are 
            'coming from the Select Contract Screen
            'changed to defualt person number within the user profile
            Dim defaultPersonNumber As String = ""
            ' Empty while no report is selected, for example right after a category change clears
            ' mSelectedReport.
            If Not mSelectedReport Is Nothing Then
                defaultPersonNumber = mSelectedReport.defaultPersonNumber
            End If

            'PTPERSONOFFICE
            mAccountManager.PersonType = mSelectedCategory.personType

            'determine what user permissions
            'UT3062 - Missing columns Office/Add Ref#/Add Type on UI for Reports screen of Admin user
            If mSelectedCategory.isAdmin Then
                'visually hide office selector
                mAccountManager.OfficeIsVisible = False
                '------------------------------------------------
                '\\\ ::: Person is a textbox according to PR25
                mAccountManager.PersonIsTextBox = True
                '------------------------------------------------
                'visually display the person selector[textbox]
                mAccountManager.PersonIsVisible = True
                'enable the selected customer to be changed
                'PR34 := default value is the admin's person/office, user just sees in browsable textbox
                'if admin enters same person/office \\> report generation error
                mAccountManager.SelectedPerson = defaultPersonNumber
                '------------------------------------------------

            ElseIf mSelectedCategory.isAdminEmployee Then
                'visually hide the office selector
                mAccountManager.OfficeIsVisible = False
                'PR33
                mAccountManager.PersonIsTextBox = True
                'visually display the person selector
                mAccountManager.PersonIsVisible = True
                '335152 :: Coverage Closed is deselected for the Count/Cross Reports when the Reports are 
                'coming from the Select Contract Screen
                If canResetCustomer Then mAccountManager.SelectedPerson = defaultPersonNumber
            ElseIf mSelectedCategory.isOffice Then
                'visually display the office selector
                mAccountManager.OfficeIsVisible = True
                '-------------------------------------------------
                'PTPERSONOFFICE
                mAccountManager.PersonIsTextBox = False
                'visually hide the person selector
                mAccountManager.PersonIsVisible = False
                'enable the selected customer to be changed
                If defaultPersonNumber <> "" Then mAccountManager.SelectedOffice = defaultPersonNumber

            ElseIf mSelectedCategory.isOfficeEmployee Then
                'visually hide the office selector
                mAccountManager.OfficeIsVisible = False
                'PR33
                mAccountManager.PersonIsTextBox = True
                'visually display the person selector
                mAccountManager.PersonIsVisible = True
                '335152 :: Coverage Closed is deselected for the Count/Cross Reports when the Reports are 
                'coming from the Select Contract Screen
                'enable the selected customer to be changed
                If canResetCustomer Then mAccountManager.SelectedPerson = defaultPersonNumber
            ElseIf mSelectedCategory.isCustomer Then
                'visually display the office selector
                mAccountManager.OfficeIsVisible = (PTUser.currentUser.isAdmin Or PTUser.currentUser.isAdminEmployee)
                'visually display the person selector
                mAccountManager.PersonIsTextBox = PTUser.currentUser.isCustomer AndAlso PTUser.currentUser.ID = defaultPersonNumber
                ' For customer categories the office selector appears only for admin users. The
                ' person field is a textbox only when a customer views their own number, and it
                ' starts disabled here.
                mAccountManager.PersonIsVisible = True
                ' Only the report-dependent step at the end of this method can enable it again.
                mAccountManager.PersonIsEnabled = False
                '335152 :: Coverage Closed is deselected for the Count/Cross Reports when the Reports are 
                'coming from the Select Contract Screen
                'enable the selected customer to be changed
                If canResetCustomer Then mAccountManager.SelectedPerson = defaultPersonNumber
            End If

            ' Uses the same flag order as the chain above, so the label matches the selector
            ' layout.
            SetPersonOfficeLabel()

            'do we have a report selected
            If mSelectedReport Is Nothing Then
                ' Without a report, the visibility and enabled states set above stand.
                Exit Sub
            End If

            'the report category dictates if we show person/office label
            If mAccountManager.OfficeIsVisible Then
                ' A report that does not allow entering a number locks whichever selector is
                ' shown.
                mAccountManager.OfficeIsEnabled = mSelectedReport.allowEnterPersonNumber
            End If
            If mAccountManager.PersonIsVisible Then
                ' Customers can never edit the person field, whatever the report allows.
                mAccountManager.PersonIsEnabled = mSelectedReport.allowEnterPersonNumber And Not PTUser.currentUser.isCustomer
            End If

        Catch ex As Exception
            ' Errors are shown rather than rethrown because this runs from the Finally blocks of
            ' the combo handlers.
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same precedence as SetVisibility; when no flag matches, the label keeps its
    ''' previous text, such as the generic one set by UpdateLanguage.
    ''' </summary>
    Private Sub SetPersonOfficeLabel()
        If Not mSelectedCategory Is Nothing Then
            If mSelectedCategory.isAdmin Then
                LabelPersonOffice.Text = mStrings.GetValue("lbl.report.admin") '"Enter Client Number:"
            ElseIf mSelectedCategory.isAdminEmployee Then
                LabelPersonOffice.Text = mStrings.GetValue("lbl.report.admin.employee") '"Select Office"
            ElseIf mSelectedCategory.isOffice Then
                LabelPersonOffice.Text = mStrings.GetValue("lbl.report.office") '"Select Office"
            ElseIf mSelectedCategory.isOfficeEmployee Then
                LabelPersonOffice.Text = mStrings.GetValue("lbl.report.office.employee") '"Select Client"
            ElseIf mSelectedCategory.isCustomer Then
                LabelPersonOffice.Text = mStrings.GetValue("lbl.report.customer") '"Current Client"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Chooses the person to report on. In contract-specification mode that is the current user;
    ''' otherwise it is the selected office for office categories and the selected person for the
    ''' rest. The value is required unless the user is a customer or the category is admin. On
    ''' failure it shows an error and returns an empty string, which NavigateToReportURL treats as
    ''' nothing to load. Both selections and a date coverage must be set, or the member access below
    ''' throws to the caller's Try.
    ''' </summary>
    Private Function GetURL() As String

        Dim Person As String

        If mRunContractSpecification Then
            'user selected the contract spec button on the options screen
            Person = PTUser.currentUser.ID
        Else
            'user using standard way use the reports screen
            If mSelectedCategory.isOffice Then
                Person = mAccountManager.SelectedOffice
            Else
                Person = mAccountManager.SelectedPerson
            End If
            If Not PTUser.currentUser.isCustomer AndAlso Not mSelectedCategory.isAdmin Then
                If String.IsNullOrEmpty(Person) Then
                    mMsgBox.ErrorMsg("error.value.is.required")
                    Return String.Empty
                End If
            End If
        End If

        ' The coverage is read from the bound list item's value rather than its display text.
        Dim coverage As BridgeTraderInterfaces.BridgeTraderReportCoverages = CType(cboDateCoverage.SelectedItem, Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages)).valueObject

        ' The close flag and picker date are passed regardless of mode, leaving GetQueryString to
        ' combine them with the ids, person and coverage.
        Return Main.ptApplication.reportsInfo.GetQueryString(mSelectedCategory.id.ToString(), mSelectedReport.id.ToString(), Person, coverage, RadioButtonClose.Checked, DateTimePicker.Value)

    End Function
    ''' <summary>
    ''' Last non-blank LocationName seen at DocumentComplete; compared against each new completion
    ''' to decide when a report has finished loading.
    ''' </summary>
    Private mPreviousLocationName As String 'to keep track of change state in the browser

    ''' <summary>
    ''' Blanks the browser and, when a URL is given, stores it for error messages, disables the
    ''' buttons, arms the timeout and navigates to a unique form of the URL. An empty URL, such as
    ''' from a failed GetURL, just re-enables the buttons, which also stops the timer.
    ''' </summary>
    Private Sub NavigateToReportURL(ByVal URL As String, Optional ByVal clearPreviousLocation As Boolean = False)
        ClearBrowser()
        If clearPreviousLocation Then
            mPreviousLocationName = ""
        End If
        ' Raised even when there is nothing to load; the matching after-event fires from
        ' NavigateComplete2 and DocumentComplete.
        PTInternet.RaiseOnBeforeGetURL()
        If Not String.IsNullOrEmpty(URL) Then
            mReportURL = URL
            EnableButtons(False)
            ' Timer interval is in milliseconds; unless ButtonUpdateEnabled(True) disables it
            ' first, Tick reports a timeout.
            RequestTimer.Interval = Main.ptApplication.bridgeTrader.TimeoutReports
            RequestTimer.Enabled = True
            ' Navigation is asynchronous, so control returns before the page arrives; completion
            ' is handled in the browser events.
            AxWebBrowser.Navigate(PTInternet.GetUniqueURL(URL))
            Exit Sub
        End If
        EnableButtons(True)
    End Sub

#End Region

#End Region

#Region "form updates"

#Region "On Load"
    ''' <summary>
    ''' Language update runs first because it binds the category list that InitializeControls
    ''' selects from; print, preview and cancel stay off until a request starts.
    ''' </summary>
    Protected Overrides Sub OnLoadCore()

        UpdateLanguage()
        InitializeControls()


        ButtonPrint.Enabled = False
        ButtonPrintPreview.Enabled = False
        ButtonCancel.Enabled = False

        Me.Cursor = Cursors.Default

        If mRunContractSpecification Then
            ' If a hyperlink is also set, it navigates second and replaces this request, since
            ' NavigateToReportURL blanks the browser first.
            RunContractSpecification()
        End If

        If hyperlink <> "" Then
            NavigateToReportURL(hyperlink)
        End If

        SetVisibility(True)

        ' Must come after SetVisibility, which would otherwise re-enable the type combo.
        If mRunContractSpecification Then
            cboCategory.Enabled = False
            cboType.Enabled = False
            AccountSelector.Enabled = False
        End If

        MyBase.OnLoadCore()
    End Sub

#End Region

#Region "private members"

#End Region

#Region "requery report"
    ''' <summary>
    ''' Disables the buttons first, then checks the category, type, person and coverage in that
    ''' order. Each failure shows a message, restores the buttons and focuses the missing field.
    ''' Contract-specification mode skips all checks.
    ''' </summary>
    Private Sub ButtonUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonUpdate.Click
        Try

            EnableButtons(False)

            If mRunContractSpecification Then
                RunContractSpecification()
                Exit Sub
            End If

            If cboCategory.SelectedIndex < 0 Then
                mMsgBox.ErrorMsg("error.value.is.required") ' "Category is a required field."
                EnableButtons(True)
                cboCategory.Focus()
                Exit Sub
            End If

            If cboType.SelectedIndex < 0 Then
                mMsgBox.ErrorMsg("error.value.is.required") ' "Type is a required field."
                EnableButtons(True)
                cboType.Focus()
                Exit Sub
            End If

            ' Only a visible person field is validated; office categories hide it.
            If mAccountManager.PersonIsVisible Then
                If Not AccountSelector.Validateperson(False) Then
                    EnableButtons(True)
                    Exit Sub
                End If
            End If

            If cboDateCoverage.SelectedIndex < 0 Then
                mMsgBox.ErrorMsg("error.value.is.required") ' "Date Coverage is a required field."
                EnableButtons(True)
                cboDateCoverage.Focus()
                Exit Sub
            End If

            Me.Cursor = Cursors.WaitCursor
            ' True clears mPreviousLocationName so the new report is judged afresh at
            ' DocumentComplete; the cursor is restored straight away because navigation does not
            ' wait for the page.
            NavigateToReportURL(GetURL, True)
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            ' Re-enables the buttons so a failed request never leaves only Cancel usable.
            CancelOperationUI()
            mMsgBox.ErrorMsg(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The browser is stopped before it is blanked, so the cancelled page cannot finish over the
    ''' about:blank load.
    ''' </summary>
    Private Sub ButtonCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
        CancelOperationUI()
        ClearBrowser()
    End Sub

    ''' <summary>
    ''' Changing the control UI when cancelling the current requesting
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CancelOperationUI()
        Me.Cursor = Cursors.Default
        AxWebBrowser.Stop()
        ' Through ButtonUpdateEnabled this also clears mReportURL, stops RequestTimer and stops
        ' the wait animation, so a cancelled or failed request cannot later time out.
        EnableButtons(True)
    End Sub

    ''' <summary>
    ''' Print, preview and Update share one state and Cancel takes the opposite, so while a request
    ''' runs only Cancel is usable.
    ''' </summary>
    Private Sub EnableButtons(ByVal bEnable As Boolean)
        ButtonPrint.Enabled = bEnable
        ButtonPrintPreview.Enabled = bEnable
        ButtonCancel.Enabled = Not bEnable
        ButtonUpdateEnabled(bEnable)
    End Sub
#End Region

#Region "Time Selections"

    ''' <summary>
    ''' Keeps the radio pair exclusive by hand; Close mode enables the date picker so a close date
    ''' can be chosen.
    ''' </summary>
    Private Sub RadioButtonClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonClose.Click
        RadioButtonClose.Checked = True
        RadioButtonCurrent.Checked = False
        DateTimePicker.Enabled = True
    End Sub

    ''' <summary>
    ''' Current mode disables the date picker, though GetURL still passes its value.
    ''' </summary>
    Private Sub RadioButtonCurrent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonCurrent.Click
        RadioButtonClose.Checked = False
        RadioButtonCurrent.Checked = True
        DateTimePicker.Enabled = False
    End Sub

#End Region

#Region "category, type and date coverage"

    ''' <summary>
    ''' Clears both selections first so nothing stale survives. It then stores the new category,
    ''' decides whether the person combo text is ignored, and binds its report types. The Finally
    ''' block refreshes visibility with the customer reset allowed.
    ''' </summary>
    Private Sub cboCategory_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboCategory.SelectedIndexChanged
        Try

            Me.Cursor = Cursors.WaitCursor

            mSelectedReport = Nothing
            mSelectedCategory = Nothing

            ' Exit Sub inside Try still runs Finally, so SetVisibility then disables the type and
            ' coverage combos.
            If cboCategory.SelectedIndex < 0 Then
                cboType.ClearControl()
                Exit Sub
            End If

            Dim category As Models.PTListItem(Of PTReportCategory) = CType(cboCategory.SelectedItem, Models.PTListItem(Of PTReportCategory))

            mSelectedCategory = category.valueObject

            ' The person combo text is ignored only for office categories viewed by someone who is
            ' not an office employee.
            If mSelectedCategory.isOffice And Not PTUser.currentUser.isOfficeEmployee Then
                AccountSelector.IgnorePersonComboText = True
            Else
                AccountSelector.IgnorePersonComboText = False
            End If

            BindTypesDropDown()

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            mMsgBox.ErrorMsg(ex)
        Finally
            SetVisibility()
            Me.Cursor = Cursors.Default
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern one level down: stores the chosen report and binds its coverages.
    ''' SetVisibility(False) keeps a person already entered when only the report changes.
    ''' </summary>
    Private Sub cboType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboType.SelectedIndexChanged
        Try

            Me.Cursor = Cursors.WaitCursor

            mSelectedReport = Nothing

            If cboType.SelectedIndex < 0 Then
                cboDateCoverage.ClearControl()
                ' Removes the report-name tooltip that BindDateCoveragesDropDown sets.
                ToolTip.SetToolTip(cboType, "")
                Exit Sub
            End If

            Dim report As Models.PTListItem(Of PTReport) = CType(cboType.SelectedItem, Models.PTListItem(Of PTReport))
            mSelectedReport = report.valueObject

            BindDateCoveragesDropDown()

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            mMsgBox.ErrorMsg(ex)
        Finally
            SetVisibility(False)
            Me.Cursor = Cursors.Default
        End Try
    End Sub

#End Region

#Region "AxWebBrowser events"

    ''' <summary>
    ''' Alternates between +1 and -1 on each DocumentComplete. For example, a height of 600 becomes
    ''' 601 and then 600 again, which makes the form resize and lay out its controls each time.
    ''' </summary>
    Private mAxWebBrowserScrollBug As Integer = 1

    ''' <summary>
    ''' Cancelling suppresses the browser's own error page; the form reports the status code itself.
    ''' </summary>
    Private Sub AxWebBrowser_NavigateError(ByVal sender As System.Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateErrorEvent) Handles AxWebBrowser.NavigateError
        e.cancel = True
        AlertBrowserError(e.statusCode, e.uRL)
    End Sub

    ''' <summary>
    ''' Control the event back once the Internet connection is lost
    ''' </summary>
    ''' <param name="statusCode">status code after the Internet connection is lost</param>
    ''' <param name="defaultURL">default URL used when mReportURL is empty</param>
    ''' <remarks></remarks>
    Private Sub AlertBrowserError(ByVal statusCode As PTInternet.PTInetErrorCodes, ByVal defaultURL As String)
        ' Prefers the URL of the pending request; the URL passed in is used only when no request
        ' is pending.
        Dim errorURL As String = mReportURL
        If String.IsNullOrEmpty(errorURL) Then
            errorURL = defaultURL
        End If
        ' Must run after mReportURL is read, because CancelOperationUI clears it through
        ' EnableButtons.
        CancelOperationUI()
        Dim errorMessage As New StringBuilder(mStrings.GetValue("error.report.exception") & ": ")

        Dim ex As New Exception(String.Format("{0} (URL: {1})", statusCode, errorURL))
        ' A timeout gets localized text; any other code is shown as its enum name followed by its
        ' numeric value in brackets.
        Select Case statusCode
            Case PTInternet.PTInetErrorCodes.REPORT_TIMEOUT
                errorMessage.Append(mStrings.GetValue("error.report.timeout"))
            Case Else
                errorMessage.AppendFormat("{0} ({1})", statusCode, CInt(statusCode))
        End Select
        ' When the browser holds an HTML document, the message is written into the page and the
        ' error is only logged; otherwise a message box is shown.
        If TypeOf AxWebBrowser.Document Is mshtml.IHTMLDocument2 Then
            'report can have a custom error message
            CType(AxWebBrowser.Document, mshtml.IHTMLDocument2).write(errorMessage.ToString())
            mMsgBox.LogErrorMsg(ex)
        Else
            mMsgBox.ErrorMsg("error.technical.difficulties", ex, vbCrLf & vbCrLf & errorMessage.ToString())
        End If
    End Sub

    ''' <summary>
    ''' QueryStatusWB returns OLECMDF flags, and CBool turns any nonzero combination into True.
    ''' </summary>
    Private Function IsPrinterEnabled() As Boolean
        Dim bEnabled As Boolean = CBool(AxWebBrowser.QueryStatusWB(SHDocVw.OLECMDID.OLECMDID_PRINT))
        If bEnabled Then
            IsPrinterEnabled = True
        Else
            IsPrinterEnabled = False
        End If
    End Function

    ''' <summary>
    ''' True shows the print dialog and False prints directly; nothing happens when the browser
    ''' reports the print command unavailable.
    ''' </summary>
    Private Sub PrintPage(ByVal prompt As Boolean)
        Dim Unused As Object
        Unused = ""
        Dim OLECmdIDPrint As SHDocVw.OLECMDID
        Dim OLECmdExcept As SHDocVw.OLECMDEXECOPT
        OLECmdIDPrint = SHDocVw.OLECMDID.OLECMDID_PRINT
        OLECmdExcept = SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_PROMPTUSER

        Dim OLECmdExceptNoPrompt As SHDocVw.OLECMDID = SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DONTPROMPTUSER

        If IsPrinterEnabled() Then
            If prompt Then
                AxWebBrowser.ExecWB(OLECmdIDPrint, OLECmdExcept, Unused, Unused)
            Else
                AxWebBrowser.ExecWB(OLECmdIDPrint, OLECmdExceptNoPrompt, Unused, Unused)
            End If
        End If

    End Sub


    Private Sub ButtonPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPrint.Click
        ' Prints through the printer dialog.
        Try

            ' A wait cursor is shown only while the print command is dispatched.
            Me.Cursor = Cursors.WaitCursor
            PrintPage(True)
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            Me.Cursor = Cursors.Default
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only the object captured by NavigateComplete2 decides whether the buttons come back, and
    ''' only once the browser is READYSTATE_COMPLETE. The one-pixel resize and the after-URL event
    ''' happen on every completion, frames included.
    ''' </summary>
    Private Sub AxWebBrowser_DocumentComplete(ByVal sender As System.Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles AxWebBrowser.DocumentComplete
        If e.pDisp Is m_glpDisp Then
            If AxWebBrowser.ReadyState = SHDocVw.tagREADYSTATE.READYSTATE_COMPLETE Then
                ' Buttons return only when a recorded name exists and differs from the current
                ' one. After a reset the first completed document just records its name; a later
                ' one with a different name re-enables the buttons and stops the timer.
                If mPreviousLocationName <> "" And (mPreviousLocationName <> AxWebBrowser.LocationName) Then
                    EnableButtons(True)
                End If
                ' about:blank is not recorded, so blanking the browser never counts as a change of
                ' location.
                If Not AxWebBrowser.LocationName.Equals("about:blank") Then
                    mPreviousLocationName = AxWebBrowser.LocationName
                End If
            End If
            ' Reset so the next NavigateComplete2 captures the next navigation's object.
            m_glpDisp = Nothing
        End If

        Me.Height = Me.Height + mAxWebBrowserScrollBug
        If mAxWebBrowserScrollBug > 0 Then
            mAxWebBrowserScrollBug = -1
        Else
            mAxWebBrowserScrollBug = +1
        End If

        PTInternet.RaiseOnAfterGetURL()
    End Sub

    Private Sub AxWebBrowser_BeforeNavigate2(ByVal sender As System.Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_BeforeNavigate2Event) Handles AxWebBrowser.BeforeNavigate2
        ' Raised for every navigation, including ones started from inside the report page.
        PTInternet.RaiseOnBeforeGetURL()
    End Sub

    Private Sub RequestTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles RequestTimer.Tick
        ' Reached only if nothing disabled the timer within TimeoutReports; AlertBrowserError
        ' cancels the request, which disables the timer, so it fires once.
        AlertBrowserError(PTInternet.PTInetErrorCodes.REPORT_TIMEOUT, AxWebBrowser.LocationURL)
    End Sub

    Private Sub AxWebBrowser_NavigateComplete2(ByVal sender As System.Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NavigateComplete2Event) Handles AxWebBrowser.NavigateComplete2
        ' Pairs with the before-event raised by BeforeNavigate2 and NavigateToReportURL.
        PTInternet.RaiseOnAfterGetURL()

        'activate the event handlers of the internet explorer
        If m_glpDisp Is Nothing Then
            m_glpDisp = e.pDisp
        End If
    End Sub

    ''' <summary>
    ''' Stops the browser and the timer so no timeout alert fires after the form closes.
    ''' </summary>
    Private Sub PTFormReports_FormClosing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
        Try
            AxWebBrowser.Stop()
            RequestTimer.Enabled = False
        Catch ex As Exception
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub
#End Region

#Region "Update Language"

    ''' <summary>
    ''' Sets the localized texts, then rebinds all three combos at their previous indexes. The
    ''' change handlers are detached so rebinding cannot clear selections or cascade. Because the
    ''' handlers are off, mSelectedCategory and mSelectedReport are reassigned here by hand; the
    ''' null-conditional gives Nothing when no item is selected.
    ''' </summary>
    Public Overrides Sub UpdateLanguage()

        LabelCategory.Text = mStrings.GetValue("lbl.reports.category") '"Category"
        LabelDate.Text = mStrings.GetValue("lbl.reports.date") '"Future To Close On:"
        LabelDateCoverage.Text = mStrings.GetValue("lbl.reports.date.coverate") '"Date Coverage"
        LabelPersonOffice.Text = mStrings.GetValue("lbl.reports.person.office") '"Person/Office"
        LabelType.Text = mStrings.GetValue("lbl.reports.type") ' "Type"
        ButtonUpdate.Text = mStrings.GetValue("button.update") '"Update"
        ButtonCancel.Text = mStrings.GetValue("button.cancel")
        RadioButtonClose.Text = mStrings.GetValue("lbl.reports.time.close") '"Close"
        RadioButtonCurrent.Text = mStrings.GetValue("lbl.reports.time.current") ' "Current"

        ToolTip.SetToolTip(ButtonPrint, mStrings.GetValue("ttip.button.print")) ' "Prints the report displayed on the screen"
        ToolTip.SetToolTip(ButtonPrintPreview, mStrings.GetValue("ttip.button.print.preview")) ' "Print previews the report displayed on the screen"

        ' Indexes are captured before rebinding so each list returns to the same position.
        Dim iCat As Integer = cboCategory.SelectedIndex
        Dim iType As Integer = cboType.SelectedIndex
        Dim iDateCoverage As Integer = cboDateCoverage.SelectedIndex

        RemoveHandler cboCategory.SelectedIndexChanged, AddressOf cboCategory_SelectedIndexChanged
        RemoveHandler cboType.SelectedIndexChanged, AddressOf cboType_SelectedIndexChanged

        BindCategoriesDropDown(iCat)
        mSelectedCategory = (CType(cboCategory.SelectedItem, Models.PTListItem(Of PTReportCategory)))?.valueObject
        SetPersonOfficeLabel()
        BindTypesDropDown(iType)
        mSelectedReport = (CType(cboType.SelectedItem, Models.PTListItem(Of PTReport)))?.valueObject
        BindDateCoveragesDropDown(iDateCoverage)

        AddHandler cboCategory.SelectedIndexChanged, AddressOf cboCategory_SelectedIndexChanged
        AddHandler cboType.SelectedIndexChanged, AddressOf cboType_SelectedIndexChanged

        ' Base update runs last, after the combos are consistent again.
        MyBase.UpdateLanguage()

    End Sub

    ''' <summary>
    ''' Hidden categories are skipped, so selectedIndex counts only the visible ones.
    ''' </summary>
    Private Sub BindCategoriesDropDown(Optional ByVal selectedIndex As Integer = 0)

        Dim cats As New List(Of Models.PTListItem(Of PTReportCategory))

        For Each category As PTReportCategory In Main.ptApplication.reportsInfo.categories
            'determine if category is hidden
            If Not category.hidden Then
                cats.Add(New Models.PTListItem(Of PTReportCategory)(category, category.name))
            End If
        Next

        Models.PTListItem(Of PTReportCategory).SetControl(cboCategory, cats, selectedIndex)

    End Sub

    ''' <summary>
    ''' Does nothing without a category, leaving cboType as it was; hidden reports are skipped, so
    ''' indexes count only the visible ones.
    ''' </summary>
    Private Sub BindTypesDropDown(Optional ByVal selectedIndex As Integer = 0)

        If mSelectedCategory Is Nothing Then
            Exit Sub
        End If

        Dim types As New List(Of Models.PTListItem(Of PTReport))

        For Each report As PTReport In mSelectedCategory.reports
            'determine if report is hidden
            If Not report.hidden Then
                types.Add(New Models.PTListItem(Of PTReport)(report, report.name))
            End If
        Next

        Models.PTListItem(Of PTReport).SetControl(cboType, types, selectedIndex)

    End Sub

    ''' <summary>
    ''' Adds only the coverages the report enables, in the fixed order date, month, year and
    ''' inception to date, so indexes refer to this filtered list. For example, a report enabling
    ''' only month and inception puts MONTH at 0 and ITD at 1. Without a report it returns early and
    ''' leaves the combo as it was.
    ''' </summary>
    Private Sub BindDateCoveragesDropDown(Optional ByVal selectedIndex As Integer = 0)

        If mSelectedReport Is Nothing Then
            Exit Sub
        End If

        'store the report desription to a tooltip
        ToolTip.SetToolTip(Me.cboType, mSelectedReport.name)

        Dim coverages As New List(Of Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages))

        'date to date
        If mSelectedReport.enableDTD Then
            coverages.Add(New Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages)(BridgeTraderInterfaces.BridgeTraderReportCoverages.TODAY, mStrings.GetValue("lbl.reports.coverage.date.to.date")))
        End If
        'month to date
        If mSelectedReport.enableMTD Then
            coverages.Add(New Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages)(BridgeTraderInterfaces.BridgeTraderReportCoverages.MONTH, mStrings.GetValue("lbl.reports.coverage.month.to.date")))
        End If
        'year to date
        If mSelectedReport.enableYTD Then
            coverages.Add(New Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages)(BridgeTraderInterfaces.BridgeTraderReportCoverages.YEAR, mStrings.GetValue("lbl.reports.coverage.year.to.date")))
        End If
        'inception to date
        If mSelectedReport.enableITD Then
            coverages.Add(New Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages)(BridgeTraderInterfaces.BridgeTraderReportCoverages.ITD, mStrings.GetValue("lbl.reports.coverage.inception.to.date")))
        End If

        Models.PTListItem(Of BridgeTraderInterfaces.BridgeTraderReportCoverages).SetControl(cboDateCoverage, coverages, selectedIndex)

    End Sub
#End Region


    ''' <summary>
    ''' Cancels a popup from the report page and opens its URL in a new reports form instead. The
    ''' new form is not loaded by the workspace and is dockable, is placed in the workspace's main
    ''' group, and loads the URL through its hyperlink property on load.
    ''' </summary>
    Private Sub AxWebBrowser_NewWindow3(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_NewWindow3Event) Handles AxWebBrowser.NewWindow3
        Try
            e.cancel = True

            Dim form As PTFormReports = New PTFormReports(False, True)
            form.hyperlink = e.bstrUrl
            form.workspaceGroup = Main.workspace.mainGroup
            Dim newId As Guid = Main.workspace.mainGroup.GetNewFormId
            Main.workspace.mainGroup.AddForm(form, GetType(workspace.PTWorkspaceWinReports), newId)
            mainForm.DisplayForm(form, newId)

            'a form's workspace group will be set once it is added to the workspace.
            'Under normal circumstances we let the form set its workspace group (except for when a
            'Docked window is created again since we do not know what group it belongs to).  
            'When we enforce a form's workspace group (like what is being done here) we must
            'add the form to the workspace so that the group is not lost when the workspace is saved. 

        Catch ex As Exception
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub

#Region "button update enabled"
    ''' <summary>
    ''' Public entry point that also marks a request finished. Enabling clears mReportURL, stops the
    ''' timer and stops the animation; disabling only starts the animation, since
    ''' NavigateToReportURL arms the timer itself.
    ''' </summary>
    Public Sub ButtonUpdateEnabled(ByVal isEnabled As Boolean)
        ButtonUpdate.Enabled = isEnabled
        If isEnabled Then
            mReportURL = "" 'to reset reports screen because the report request is completed
            RequestTimer.Enabled = False
            WaitControl.StopAnimation()
        Else
            WaitControl.StartAnimation()
        End If
    End Sub

#End Region

    Private Sub ButtonPrintPreview_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonPrintPreview.Click
        Try
            ' Uses the default execution option, leaving any prompt to the browser.
            AxWebBrowser.ExecWB(SHDocVw.OLECMDID.OLECMDID_PRINTPREVIEW, SHDocVw.OLECMDEXECOPT.OLECMDEXECOPT_DODEFAULT)
        Catch ex As Exception
            mMsgBox.ErrorMsg(ex)
        End Try
    End Sub

#Region "FormUpdatePrice"
    Protected Overrides Function HasSymbolForUpdate(ByVal Symbol As ISymbol) As Boolean
        ' Reports follow no symbols, so price updates never apply to this form.
        Return False
    End Function

    Protected Overrides Sub OnFormUpdatePriceCore(ByVal companyPrice As ICompanyPrices)
        'do not do anything
    End Sub
#End Region

    Dim mFormReportActivated As Boolean = False
    ''' <summary>
    ''' Acts only the first time the form becomes visible. A form recreated by a workspace load in
    ''' contract-specification mode runs its report then, and print, preview and cancel are switched
    ''' off.
    ''' </summary>
    Private Sub PTFormReports_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.VisibleChanged

        If Not mFormReportActivated Then
            mFormReportActivated = True
            If mCreatedByWorkspaceLoad And mRunContractSpecification Then
                RunContractSpecification()
            End If
            ButtonPrint.Enabled = False
            ButtonPrintPreview.Enabled = False
            ButtonCancel.Enabled = False
        End If

    End Sub

#End Region

#Region "contract specification"
    ''' <summary>
    ''' Looks up the fixed category and report and returns quietly if either is missing. It sets
    ''' both selections directly rather than through the combos, then requests the report with
    ''' GetURL, which uses the current user's ID in this mode.
    ''' </summary>
    Private Sub RunContractSpecification()

        Try

            Dim contractSpecCategory As Base.PTReports.PTReportCategory = Main.ptApplication.reportsInfo.GetCategory("1")
            If contractSpecCategory Is Nothing Then Exit Sub

            Dim contractSpecReport As Base.PTReports.PTReport = contractSpecCategory.GetReport("8")
            If contractSpecReport Is Nothing Then Exit Sub

            mSelectedCategory = contractSpecCategory
            mSelectedReport = contractSpecReport

            Me.Cursor = Cursors.WaitCursor
            ' True clears the recorded location so the new report is judged afresh at
            ' DocumentComplete.
            NavigateToReportURL(GetURL, True)
            Me.Cursor = Cursors.Default

        Catch ex As Exception
            CancelOperationUI()
            mMsgBox.ErrorMsg(ex)
        End Try

    End Sub
#End Region



#Region "Multi-Lingual"
    ''' <summary>
    ''' If the multilingual is turned on, the title overrides the contractSpecification variable
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            ' The title follows the mode and is read from the localized strings each time.
            If mRunContractSpecification Then
                Return mStrings.GetValue("ttip.tool.bar.button.report.contract.spec")
            Else
                Return mStrings.GetValue("title.reports")
            End If
        End Get
    End Property
#End Region

    ''' <summary>
    ''' URL of the pending request; it is empty once ClearBrowser or ButtonUpdateEnabled(True) runs
    ''' and is read by AlertBrowserError.
    ''' </summary>
    Dim mReportURL As String
End Class

End Namespace
