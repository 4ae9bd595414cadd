Namespace Forms
Partial Class PTFormReports
    Inherits PTFormFilterDetail

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents cboType As System.Windows.Forms.ComboBox
    Friend WithEvents cboDateCoverage As System.Windows.Forms.ComboBox
    Friend WithEvents LabelPersonOffice As System.Windows.Forms.Label
    Friend WithEvents LabelType As System.Windows.Forms.Label
    Friend WithEvents LabelDateCoverage As System.Windows.Forms.Label
    Friend WithEvents ButtonUpdate As System.Windows.Forms.Button
    Friend WithEvents PanelParameters As System.Windows.Forms.Panel
    Friend WithEvents LabelDate As System.Windows.Forms.Label
    Friend WithEvents RadioButtonCurrent As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButtonClose As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePicker As Controls.PTDateTimePicker
    Friend WithEvents PanelBrowser As System.Windows.Forms.Panel
    Friend WithEvents AxWebBrowser As AxSHDocVw.AxWebBrowser
    Friend WithEvents LabelCategory As System.Windows.Forms.Label
    Friend WithEvents cboCategory As System.Windows.Forms.ComboBox
    Friend WithEvents ButtonPrint As System.Windows.Forms.Button
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents AccountSelector As Controls.PTAccountSelector
    Friend WithEvents WaitControl As EvtaTro.Tools.Common.UI.DevEx.Controls.WaitingControl
    Friend WithEvents ImageList As System.Windows.Forms.ImageList
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents ButtonPrintPreview As System.Windows.Forms.Button
    Friend WithEvents RequestTimer As System.Windows.Forms.Timer

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(PTFormReports))
        Me.PanelParameters = New System.Windows.Forms.Panel()
        Me.ButtonCancel = New System.Windows.Forms.Button()
        Me.ButtonPrintPreview = New System.Windows.Forms.Button()
        Me.WaitControl = New EvtaTro.Tools.Common.UI.DevEx.Controls.WaitingControl()
        Me.AccountSelector = New ProTrader.Controls.PTAccountSelector()
        Me.ButtonPrint = New System.Windows.Forms.Button()
        Me.RadioButtonClose = New System.Windows.Forms.RadioButton()
        Me.RadioButtonCurrent = New System.Windows.Forms.RadioButton()
        Me.LabelDate = New System.Windows.Forms.Label()
        Me.DateTimePicker = New ProTrader.Controls.PTDateTimePicker()
        Me.ButtonUpdate = New System.Windows.Forms.Button()
        Me.LabelDateCoverage = New System.Windows.Forms.Label()
        Me.LabelType = New System.Windows.Forms.Label()
        Me.LabelPersonOffice = New System.Windows.Forms.Label()
        Me.cboDateCoverage = New System.Windows.Forms.ComboBox()
        Me.LabelCategory = New System.Windows.Forms.Label()
        Me.cboType = New System.Windows.Forms.ComboBox()
        Me.cboCategory = New System.Windows.Forms.ComboBox()
        Me.PanelBrowser = New System.Windows.Forms.Panel()
        Me.AxWebBrowser = New AxSHDocVw.AxWebBrowser()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.PanelParameters.SuspendLayout()
        Me.PanelBrowser.SuspendLayout()
        Me.RequestTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.AxWebBrowser, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelParameters
        '
        Me.PanelParameters.AutoScroll = True
        Me.PanelParameters.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelParameters.Controls.Add(Me.ButtonCancel)
        Me.PanelParameters.Controls.Add(Me.ButtonPrintPreview)
        Me.PanelParameters.Controls.Add(Me.WaitControl)
        Me.PanelParameters.Controls.Add(Me.AccountSelector)
        Me.PanelParameters.Controls.Add(Me.ButtonPrint)
        Me.PanelParameters.Controls.Add(Me.RadioButtonClose)
        Me.PanelParameters.Controls.Add(Me.RadioButtonCurrent)
        Me.PanelParameters.Controls.Add(Me.LabelDate)
        Me.PanelParameters.Controls.Add(Me.DateTimePicker)
        Me.PanelParameters.Controls.Add(Me.ButtonUpdate)
        Me.PanelParameters.Controls.Add(Me.LabelDateCoverage)
        Me.PanelParameters.Controls.Add(Me.LabelType)
        Me.PanelParameters.Controls.Add(Me.LabelPersonOffice)
        Me.PanelParameters.Controls.Add(Me.cboDateCoverage)
        Me.PanelParameters.Controls.Add(Me.LabelCategory)
        Me.PanelParameters.Controls.Add(Me.cboType)
        Me.PanelParameters.Controls.Add(Me.cboCategory)
        Me.PanelParameters.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelParameters.Location = New System.Drawing.Point(0, 0)
        Me.PanelParameters.Name = "PanelParameters"
        Me.PanelParameters.Size = New System.Drawing.Size(1225, 60)
        Me.PanelParameters.TabIndex = 1
        '
        'ButtonCancel
        '
        Me.ButtonCancel.Location = New System.Drawing.Point(1065, 30)
        Me.ButtonCancel.Name = "ButtonCancel"
        Me.ButtonCancel.Size = New System.Drawing.Size(75, 23)
        Me.ButtonCancel.TabIndex = 20
        Me.ButtonCancel.Text = "Button2"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'ButtonPrintPreview
        '
        Me.ButtonPrintPreview.Image = CType(resources.GetObject("ButtonPrintPreview.Image"), System.Drawing.Image)
        Me.ButtonPrintPreview.Location = New System.Drawing.Point(1183, 30)
        Me.ButtonPrintPreview.Name = "ButtonPrintPreview"
        Me.ButtonPrintPreview.Size = New System.Drawing.Size(32, 23)
        Me.ButtonPrintPreview.TabIndex = 19
        '
        'WaitControl
        '
        Me.WaitControl.BackColor = System.Drawing.SystemColors.Control
        Me.WaitControl.imgList = Nothing
        Me.WaitControl.Location = New System.Drawing.Point(1199, 8)
        Me.WaitControl.Name = "WaitControl"
        Me.WaitControl.OwningForm = "PTFormFilterDetail"
        Me.WaitControl.refreshRate = CType(300, Short)
        Me.WaitControl.Size = New System.Drawing.Size(16, 16)
        Me.WaitControl.TabIndex = 18
        '
        'AccountSelector
        '
        Me.AccountSelector.Location = New System.Drawing.Point(152, 30)
        Me.AccountSelector.Name = "AccountSelector"
        Me.AccountSelector.PersonWidthPercent = CType(60, Short)
        Me.AccountSelector.Size = New System.Drawing.Size(192, 21)
        Me.AccountSelector.TabIndex = 17
        '
        'ButtonPrint
        '
        Me.ButtonPrint.Image = CType(resources.GetObject("ButtonPrint.Image"), System.Drawing.Image)
        Me.ButtonPrint.Location = New System.Drawing.Point(1146, 30)
        Me.ButtonPrint.Name = "ButtonPrint"
        Me.ButtonPrint.Size = New System.Drawing.Size(32, 23)
        Me.ButtonPrint.TabIndex = 8
        '
        'RadioButtonClose
        '
        Me.RadioButtonClose.Location = New System.Drawing.Point(832, 30)
        Me.RadioButtonClose.Name = "RadioButtonClose"
        Me.RadioButtonClose.Size = New System.Drawing.Size(64, 20)
        Me.RadioButtonClose.TabIndex = 5
        Me.RadioButtonClose.Text = "close"
        '
        'RadioButtonCurrent
        '
        Me.RadioButtonCurrent.Location = New System.Drawing.Point(904, 30)
        Me.RadioButtonCurrent.Name = "RadioButtonCurrent"
        Me.RadioButtonCurrent.Size = New System.Drawing.Size(64, 20)
        Me.RadioButtonCurrent.TabIndex = 6
        Me.RadioButtonCurrent.Text = "current"
        '
        'LabelDate
        '
        Me.LabelDate.Location = New System.Drawing.Point(728, 6)
        Me.LabelDate.Name = "LabelDate"
        Me.LabelDate.Size = New System.Drawing.Size(100, 16)
        Me.LabelDate.TabIndex = 15
        Me.LabelDate.Text = "Label1"
        '
        'DateTimePicker
        '
        Me.DateTimePicker.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.DateTimePicker.Location = New System.Drawing.Point(728, 30)
        Me.DateTimePicker.Name = "DateTimePicker"
        Me.DateTimePicker.Size = New System.Drawing.Size(96, 20)
        Me.DateTimePicker.AllowFutureDates = False
        Me.DateTimePicker.TabIndex = 4
        '
        'ButtonUpdate
        '
        Me.ButtonUpdate.Location = New System.Drawing.Point(984, 30)
        Me.ButtonUpdate.Name = "ButtonUpdate"
        Me.ButtonUpdate.TabIndex = 7
        Me.ButtonUpdate.Text = "Button1"
        '
        'LabelDateCoverage
        '
        Me.LabelDateCoverage.Location = New System.Drawing.Point(600, 6)
        Me.LabelDateCoverage.Name = "LabelDateCoverage"
        Me.LabelDateCoverage.Size = New System.Drawing.Size(100, 16)
        Me.LabelDateCoverage.TabIndex = 8
        Me.LabelDateCoverage.Text = "Label4"
        '
        'LabelType
        '
        Me.LabelType.Location = New System.Drawing.Point(352, 6)
        Me.LabelType.Name = "LabelType"
        Me.LabelType.Size = New System.Drawing.Size(100, 16)
        Me.LabelType.TabIndex = 7
        Me.LabelType.Text = "Label3"
        '
        'LabelPersonOffice
        '
        Me.LabelPersonOffice.Location = New System.Drawing.Point(149, 6)
        Me.LabelPersonOffice.Name = "LabelPersonOffice"
        Me.LabelPersonOffice.Size = New System.Drawing.Size(171, 16)
        Me.LabelPersonOffice.TabIndex = 6
        Me.LabelPersonOffice.Text = "Label2"
        '
        'cboDateCoverage
        '
        Me.cboDateCoverage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDateCoverage.Location = New System.Drawing.Point(600, 30)
        Me.cboDateCoverage.Name = "cboDateCoverage"
        Me.cboDateCoverage.Size = New System.Drawing.Size(121, 21)
        Me.cboDateCoverage.TabIndex = 3
        Me.cboDateCoverage.Text = "ComboBox1"
        '
        'LabelCategory
        '
        Me.LabelCategory.Location = New System.Drawing.Point(8, 6)
        Me.LabelCategory.Name = "LabelCategory"
        Me.LabelCategory.Size = New System.Drawing.Size(100, 16)
        Me.LabelCategory.TabIndex = 3
        Me.LabelCategory.Text = "Label1"
        '
        'cboType
        '
        Me.cboType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboType.Location = New System.Drawing.Point(352, 30)
        Me.cboType.Name = "cboType"
        Me.cboType.Size = New System.Drawing.Size(238, 21)
        Me.cboType.TabIndex = 2
        Me.cboType.Text = "ComboBox1"
        '
        'cboCategory
        '
        Me.cboCategory.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCategory.Location = New System.Drawing.Point(8, 30)
        Me.cboCategory.Name = "cboCategory"
        Me.cboCategory.Size = New System.Drawing.Size(136, 21)
        Me.cboCategory.TabIndex = 0
        Me.cboCategory.Text = "ComboBox1"
        '
        'PanelBrowser
        '
        Me.PanelBrowser.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.PanelBrowser.Controls.Add(Me.AxWebBrowser)
        Me.PanelBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelBrowser.Location = New System.Drawing.Point(0, 60)
        Me.PanelBrowser.Name = "PanelBrowser"
        Me.PanelBrowser.Size = New System.Drawing.Size(1225, 206)
        Me.PanelBrowser.TabIndex = 2
        '
        'AxWebBrowser
        '
        Me.AxWebBrowser.ContainingControl = Me
        Me.AxWebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.AxWebBrowser.Enabled = True
        Me.AxWebBrowser.Location = New System.Drawing.Point(0, 0)
        Me.AxWebBrowser.OcxState = CType(resources.GetObject("AxWebBrowser.OcxState"), System.Windows.Forms.AxHost.State)
        Me.AxWebBrowser.Size = New System.Drawing.Size(1221, 202)
        Me.AxWebBrowser.TabIndex = 0
        '
        'ImageList
        '
        Me.ImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.ImageList.ImageStream = CType(resources.GetObject("ImageList.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'PTFormReports
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(1225, 266)
        Me.Controls.Add(Me.PanelBrowser)
        Me.Controls.Add(Me.PanelParameters)
        Me.Name = "PTFormReports"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "rept"
        Me.PanelParameters.ResumeLayout(False)
        Me.PanelBrowser.ResumeLayout(False)
        CType(Me.AxWebBrowser, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
