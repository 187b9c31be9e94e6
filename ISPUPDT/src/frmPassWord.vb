''' <summary>
''' Asks for the service password that turns on KOnly mode. The service password is not in this
''' repository, so no entry is accepted: OK always closes the dialog as refused.
''' </summary>
Friend Class frmPassWord
    Inherits System.Windows.Forms.Form

    Private txtPassWord As New TextBox()
    Private WithEvents btnOK As New Button()
    Private btnCancel As New Button()

    Public Sub New()
        txtPassWord.Name = "txtPassWord"
        txtPassWord.PasswordChar = "*"c
        txtPassWord.SetBounds(12, 12, 200, 20)
        btnOK.Name = "btnOK"
        btnOK.Text = "OK"
        btnOK.SetBounds(56, 42, 75, 25)
        btnCancel.Name = "btnCancel"
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(137, 42, 75, 25)
        Me.Controls.AddRange(New Control() {txtPassWord, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.ClientSize = New System.Drawing.Size(224, 79)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Password"
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' パスワード不一致: 何を入力してもKOnlyにはならない
        txtPassWord.Clear()
        Me.DialogResult = DialogResult.Cancel
    End Sub
End Class
