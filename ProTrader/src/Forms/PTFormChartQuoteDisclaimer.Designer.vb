Namespace Forms
Partial Class PTFormChartQuoteDisclaimer
    Inherits ProTrader.Forms.PTForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            If Not Main.workspace Is Nothing Then
                RemoveHandler Main.workspace.OnLanguageUpdate, AddressOf UpdateLanguage
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ButtonDisagree As System.Windows.Forms.Button
    Friend WithEvents RichTextBox As System.Windows.Forms.RichTextBox

    Friend WithEvents ButtonStandard As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents chkAgree As System.Windows.Forms.CheckBox
    Friend WithEvents ButtonPremium As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ButtonStandard = New System.Windows.Forms.Button
        Me.ButtonDisagree = New System.Windows.Forms.Button
        Me.RichTextBox = New System.Windows.Forms.RichTextBox
        Me.chkAgree = New System.Windows.Forms.CheckBox
        Me.ButtonPremium = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'ButtonStandard
        '
        Me.ButtonStandard.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonStandard.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.ButtonStandard.Location = New System.Drawing.Point(16, 336)
        Me.ButtonStandard.Name = "ButtonStandard"
        Me.ButtonStandard.Size = New System.Drawing.Size(200, 32)
        Me.ButtonStandard.TabIndex = 1
        Me.ButtonStandard.Text = "Button1"
        '
        'ButtonDisagree
        '
        Me.ButtonDisagree.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonDisagree.DialogResult = System.Windows.Forms.DialogResult.No
        Me.ButtonDisagree.Location = New System.Drawing.Point(584, 336)
        Me.ButtonDisagree.Name = "ButtonDisagree"
        Me.ButtonDisagree.Size = New System.Drawing.Size(88, 32)
        Me.ButtonDisagree.TabIndex = 2
        Me.ButtonDisagree.Text = "Button2"
        '
        'RichTextBox
        '
        Me.RichTextBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.RichTextBox.Location = New System.Drawing.Point(16, 16)
        Me.RichTextBox.Name = "RichTextBox"
        Me.RichTextBox.ReadOnly = True
        Me.RichTextBox.Size = New System.Drawing.Size(648, 280)
        Me.RichTextBox.TabIndex = 0
        Me.RichTextBox.Text = "RichTextBox1"
        '
        'chkAgree
        '
        Me.chkAgree.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkAgree.Location = New System.Drawing.Point(16, 304)
        Me.chkAgree.Name = "chkAgree"
        Me.chkAgree.Size = New System.Drawing.Size(168, 24)
        Me.chkAgree.TabIndex = 3
        Me.chkAgree.Text = "CheckBox1"
        '
        'ButtonPremium
        '
        Me.ButtonPremium.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.ButtonPremium.DialogResult = System.Windows.Forms.DialogResult.Yes
        Me.ButtonPremium.Location = New System.Drawing.Point(224, 336)
        Me.ButtonPremium.Name = "ButtonPremium"
        Me.ButtonPremium.Size = New System.Drawing.Size(200, 32)
        Me.ButtonPremium.TabIndex = 4
        Me.ButtonPremium.Text = "Button3"
        '
        'PTFormChartQuoteDisclaimer
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.ButtonDisagree
        Me.ClientSize = New System.Drawing.Size(680, 374)
        Me.Controls.Add(Me.ButtonPremium)
        Me.Controls.Add(Me.chkAgree)
        Me.Controls.Add(Me.RichTextBox)
        Me.Controls.Add(Me.ButtonDisagree)
        Me.Controls.Add(Me.ButtonStandard)
        Me.MinimizeBox = False
        Me.Name = "PTFormChartQuoteDisclaimer"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
