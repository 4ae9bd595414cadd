Namespace Main
''' <summary>
''' The login dialog: user and password. Log In logs in (Main.Login); a refusal shows the server's
''' error and the dialog stays open. Closes with OK once logged in, with Cancel when given up.
''' </summary>
Public Class PTFormLogin
    Inherits Form

    Private ReadOnly txtUser As New TextBox()
    Private ReadOnly txtPassword As New TextBox()
    Private ReadOnly lblError As New Label()
    Private WithEvents ButtonLogin As New Button()
    Private ReadOnly ButtonCancel As New Button()

    ''' <summary>user fills the user box; loginError, when given, shows why an earlier login failed.</summary>
    Public Sub New(ByVal user As String, ByVal loginError As String)
        Dim strings As Global.ProTrader.Strings.PTStrings = Main.Strings
        Text = strings.GetValue("title.login")
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(340, 170)

        Dim lblUser As New Label() With {.Text = strings.GetValue("lbl.login.user"), .Location = New Point(12, 18), .Size = New Size(90, 20)}
        Dim lblPassword As New Label() With {.Text = strings.GetValue("lbl.login.password"), .Location = New Point(12, 50), .Size = New Size(90, 20)}
        txtUser.Location = New Point(110, 15)
        txtUser.Size = New Size(215, 20)
        txtUser.Text = user
        txtPassword.Location = New Point(110, 47)
        txtPassword.Size = New Size(215, 20)
        txtPassword.UseSystemPasswordChar = True
        lblError.Location = New Point(12, 78)
        lblError.Size = New Size(313, 44)
        lblError.ForeColor = Color.Red
        lblError.Text = loginError
        ButtonLogin.Text = strings.GetValue("button.login")
        ButtonLogin.Location = New Point(150, 130)
        ButtonLogin.Size = New Size(85, 26)
        ButtonCancel.Text = strings.GetValue("button.cancel")
        ButtonCancel.Location = New Point(240, 130)
        ButtonCancel.Size = New Size(85, 26)
        ButtonCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblUser, txtUser, lblPassword, txtPassword, lblError, ButtonLogin, ButtonCancel})
        AcceptButton = ButtonLogin
        CancelButton = ButtonCancel
        ActiveControl = If(String.IsNullOrEmpty(user), txtUser, txtPassword)
    End Sub

    Private Sub ButtonLogin_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonLogin.Click
        lblError.Text = ""
        Cursor = Cursors.WaitCursor
        ButtonLogin.Enabled = False
        Try
            Main.Login(txtUser.Text, txtPassword.Text)
            DialogResult = DialogResult.OK
        Catch ex As Exception
            lblError.Text = ex.Message
            txtPassword.Clear()
            txtPassword.Focus()
        Finally
            ButtonLogin.Enabled = True
            Cursor = Cursors.Default
        End Try
    End Sub

End Class
End Namespace
