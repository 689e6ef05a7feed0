''' <summary>
''' Asks for a company file's username and password. Username and Password hold what was typed
''' when OK was pressed, and "" when the form was cancelled or closed.
''' </summary>
Public Class LoginForm
    Inherits Form

    Private ReadOnly txtUsername As New TextBox With {.Name = "txtUsername", .Location = New Point(90, 12), .Width = 180}
    ''' <summary>
    ''' PasswordChar only changes what is drawn. Text still returns the typed characters, and
    ''' btnOK_Click copies them.
    ''' </summary>
    Private ReadOnly txtPassword As New TextBox With {.Name = "txtPassword", .Location = New Point(90, 40), .Width = 180, .PasswordChar = "*"c}
    ''' <summary>
    ''' Because DialogResult is set on the button, a click ends ShowDialog with OK without any
    ''' closing code. The Click handler added in New only copies the text.
    ''' </summary>
    Private ReadOnly btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(114, 72), .DialogResult = DialogResult.OK}
    Private ReadOnly btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(195, 72), .DialogResult = DialogResult.Cancel}

    Public ReadOnly Property Username As String = ""
    Public ReadOnly Property Password As String = ""

    Public Sub New()
        Text = "Company File Login"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(284, 107)
        Controls.Add(New Label With {.Text = "Username", .Location = New Point(12, 15), .AutoSize = True})
        Controls.Add(New Label With {.Text = "Password", .Location = New Point(12, 43), .AutoSize = True})
        Controls.AddRange({txtUsername, txtPassword, btnOK, btnCancel})
        ' AcceptButton makes Enter click btnOK, so Enter also copies the fields. Escape goes to
        ' btnCancel and leaves them "".
        AcceptButton = btnOK
        CancelButton = btnCancel
        AddHandler btnOK.Click, AddressOf btnOK_Click
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs)
        _Username = txtUsername.Text
        _Password = txtPassword.Text
    End Sub
End Class
