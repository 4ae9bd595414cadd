Namespace Forms
    Partial Public Class PTFormBTPages
        Inherits PTForm

#Region " Windows Form Designer generated code "

        'Form overrides dispose to clean up the component list.
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer
        Private WithEvents AxWebBrowser As AxSHDocVw.AxWebBrowser
        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PTFormBTPages))
            AxWebBrowser = New AxSHDocVw.AxWebBrowser
            CType(AxWebBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
            Me.SuspendLayout()
            '
            'AxWebBrowser
            '
            AxWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
            AxWebBrowser.Enabled = True
            AxWebBrowser.Location = New System.Drawing.Point(0, 0)
            AxWebBrowser.OcxState = CType(resources.GetObject("AxWebBrowser.OcxState"), System.Windows.Forms.AxHost.State)
            AxWebBrowser.Size = New System.Drawing.Size(760, 637)
            AxWebBrowser.TabIndex = 1
            '
            'PTFormBTPages
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.ClientSize = New System.Drawing.Size(760, 637)
            Me.Controls.Add(AxWebBrowser)
            Me.Name = "PTFormBTPages"
            Me.NormalLocation = New System.Drawing.Point(15, 15)
            Me.NormalSize = New System.Drawing.Size(768, 677)
            Me.StartPosition = FormStartPosition.CenterScreen
            Me.Text = "bt"
            CType(AxWebBrowser, System.ComponentModel.ISupportInitialize).EndInit()
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class
End Namespace
