Namespace Forms
Partial Class PTFormChartStation
    Inherits ProTrader.Forms.PTForm

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents PanelBrowser As System.Windows.Forms.Panel
    Friend WithEvents AxWebBrowser As AxSHDocVw.AxWebBrowser

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PTFormChartStation))
        Me.PanelBrowser = New System.Windows.Forms.Panel()
        Me.AxWebBrowser = New AxSHDocVw.AxWebBrowser()
        Me.PanelBrowser.SuspendLayout()
        CType(Me.AxWebBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelBrowser
        '
        Me.PanelBrowser.Controls.Add(Me.AxWebBrowser)
        Me.PanelBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelBrowser.Location = New System.Drawing.Point(0, 0)
        Me.PanelBrowser.Name = "PanelBrowser"
        Me.PanelBrowser.Size = New System.Drawing.Size(754, 454)
        Me.PanelBrowser.TabIndex = 2
        '
        'AxWebBrowser
        '
        Me.AxWebBrowser.ContainingControl = Me
        Me.AxWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AxWebBrowser.Enabled = True
        Me.AxWebBrowser.Location = New System.Drawing.Point(0, 0)
        Me.AxWebBrowser.OcxState = CType(resources.GetObject("AxWebBrowser.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWebBrowser.Size = New System.Drawing.Size(754, 454)
        Me.AxWebBrowser.TabIndex = 1
        '
        'PTFormChartStation
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(754, 454)
        Me.Controls.Add(Me.PanelBrowser)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "PTFormChartStation"
        Me.PanelBrowser.ResumeLayout(False)
        CType(Me.AxWebBrowser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
