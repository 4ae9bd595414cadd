Namespace Forms
''' <summary>
''' Asks for a custom lot size (1 up to the quantity limit). OK makes it the default lot size that
''' order screens start with and closes the dialog with DialogResult OK; Cancel closes it with
''' Cancel. It works shown without blocking (ShowNonModalOnTop): its owner reads DialogResult as
''' it closes.
''' </summary>
Public Class PTLotSizeEditDialog
    Inherits PTForm

    Private ReadOnly lblLots As New Label With {.AutoSize = True, .Location = New Point(12, 16)}
    Friend ReadOnly updLots As New NumericUpDown With {.Location = New Point(110, 12), .Width = 100, .Minimum = 1, .Maximum = Integer.MaxValue, .ThousandsSeparator = True}
    Friend ReadOnly btnOK As New Button With {.Location = New Point(40, 48), .DialogResult = DialogResult.OK}
    Private ReadOnly btnCancel As New Button With {.Location = New Point(125, 48), .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(225, 84)
        Controls.AddRange(New Control() {lblLots, updLots, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        Dim limit As Integer = Main.Main.ptApplication.QuantityLimit
        If limit > 0 Then updLots.Maximum = limit
        updLots.Value = Math.Max(updLots.Minimum, Math.Min(updLots.Maximum, Main.Main.ptApplication.GetDefaultLotSize()))
        AddHandler btnOK.Click, AddressOf OK_Click
        AddHandler btnCancel.Click, Sub() Close()
    End Sub

    Protected Overrides ReadOnly Property DefaultTitle() As String
        Get
            Return mStrings.GetValue("title.lot.size.custom")
        End Get
    End Property

    Public Overrides Sub UpdateLanguage()
        lblLots.Text = mStrings.GetValue("lbl.lots.titlecase")
        btnOK.Text = mStrings.GetValue("button.ok")
        btnCancel.Text = mStrings.GetValue("button.cancel")
        MyBase.UpdateLanguage()
    End Sub

    Public Overrides Sub UpdateStyle()
        ' A dialog keeps its fixed size.
    End Sub

    Protected Overrides Sub OnLoadCore()
        UpdateLanguage()
    End Sub

    Private Sub OK_Click(ByVal sender As Object, ByVal e As EventArgs)
        Main.Main.ptApplication.DefaultLotSize = CLng(updLots.Value)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
End Namespace
