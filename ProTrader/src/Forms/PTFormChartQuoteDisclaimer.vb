' Shows a modal disclaimer dialog that the user accepts by picking standard or premium charts, or
' refuses with Disagree. The dialog fills its rich text box with translated disclaimer paragraphs.
' Both chart buttons stay disabled until the agree checkbox is ticked. A caller checks for a
' DialogResult of Yes and then reads SelectedChartType. When the workspace raises a language
' update, the text is rebuilt, and that rebuild goes through the same SetLanguage routine that
' loading uses.
Namespace Forms
Public Class PTFormChartQuoteDisclaimer
    Inherits PTForm

    Enum ChartType
        Standard
        Premium
    End Enum

    ''' <summary>
    ''' Defaults to Standard, so SelectedChartType reads Standard when the dialog closes through
    ''' Disagree or without a button click.
    ''' </summary>
    Private m_chartType As ChartType = ChartType.Standard

    Public ReadOnly Property SelectedChartType() As ChartType
        Get
            Return m_chartType
        End Get
    End Property

#Region "Form Initialisation/Tear down/Styling"
    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow)

        'This call is required by the Windows Form Designer.
        Me.InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        If Main.workspace IsNot Nothing Then
            ' Subscribes only when a workspace exists; without one, the text is set once at load
            ' and never refreshed.
            AddHandler Main.workspace.OnLanguageUpdate, AddressOf UpdateLanguage
        End If
    End Sub
#End Region

#Region "Form Layout, Styling and Translation"
    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            Return mStrings.GetValue("title.chart.quotes.disclaimer")
        End Get
    End Property

    Protected Overrides Sub OnLoadCore()
        ' Both chart buttons start disabled, and only chkAgree_CheckedChanged turns them on.
        ButtonStandard.Enabled = False
        ButtonPremium.Enabled = False

        ' Hides the premium choice unless the application allows premium charts; a hidden button
        ' can still be enabled but cannot be clicked.
        If Main.ptApplication.CanViewPremiumCharts Then
            ButtonPremium.Visible = True
        Else
            ButtonPremium.Visible = False
        End If
        RichTextBox.Multiline = True
        RichTextBox.ReadOnly = True

        SetLanguage()
        ' Clears the title selection that SetLanguage leaves behind, so the bold title is not
        ' shown highlighted.
        RichTextBox.SelectionLength = 0
        RichTextBox.Focus()
    End Sub

    Public Overrides Sub UpdateLanguage()
        SetLanguage()
        MyBase.UpdateLanguage()
    End Sub

    Private Sub SetLanguage()
        chkAgree.Text = mStrings.GetValue("button.agree")
        ButtonDisagree.Text = mStrings.GetValue("button.disagree")
        ButtonStandard.Text = mStrings.GetValue("button.charts.standard")
        ButtonPremium.Text = mStrings.GetValue("button.charts.premium")

        ' Nine entries (indexes 0 to 8) hold the title and four paragraphs, with blank lines
        ' between them; paragraph 3 takes no site-name parameter.
        Dim lines(8) As String
        Dim parms() As Object = {Main.ptApplication.siteName}

        lines(0) = Me.Text
        lines(1) = ""
        lines(2) = mStrings.GetValueWithParms("paragraph.chart.quote.disclaimer.1", parms)
        lines(3) = ""
        lines(4) = mStrings.GetValueWithParms("paragraph.chart.quote.disclaimer.2", parms)
        lines(5) = ""
        lines(6) = mStrings.GetValue("paragraph.chart.quote.disclaimer.3")
        lines(7) = ""
        lines(8) = mStrings.GetValueWithParms("paragraph.chart.quote.disclaimer.4", parms)

        RichTextBox.Lines = lines
        ' Selecting Me.Text.Length characters from the start bolds only the first line, because
        ' lines(0) is the title; this must follow the Lines assignment, which replaces the
        ' existing content.
        With RichTextBox
            .SelectionStart = 0
            .SelectionLength = Me.Text.Length
            .SelectionFont = New System.Drawing.Font("arial", 12, FontStyle.Bold)
        End With
    End Sub

    Public Overrides Sub UpdateStyle()
        MyBase.UpdateStyle()
        MinimizeBox = False
        MaximizeBox = False
    End Sub
#End Region

#Region "Buttons and Checkbox Event Handling"

    Private Sub chkAgree_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAgree.CheckedChanged
        ButtonStandard.Enabled = chkAgree.Checked
        ButtonPremium.Enabled = chkAgree.Checked
    End Sub

    Private Sub ButtonStandard_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStandard.Click
        m_chartType = ChartType.Standard
        ' m_chartType is set before closing, so the caller sees the choice once ShowDialog returns
        ' Yes.
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub ButtonPremium_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonPremium.Click
        m_chartType = ChartType.Premium
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub ButtonDisagree_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonDisagree.Click
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub
#End Region

End Class
End Namespace
