' The proxy sign-in dialog that GetDataByCode shows on a 407.
Public Class CredentialForm
    Inherits Form
    Friend userBox As New TextBox With {.Top = 10, .Left = 90}
    Friend passBox As New TextBox With {.Top = 40, .Left = 90, .UseSystemPasswordChar = True}
    Friend okButton As New Button With {.Top = 70, .Left = 90, .Text = "OK", .DialogResult = DialogResult.OK}

    Public Sub New()
        Text = "Proxy sign-in"
        Controls.Add(New Label With {.Top = 13, .Left = 10, .Text = "User name:"})
        Controls.Add(New Label With {.Top = 43, .Left = 10, .Text = "Password:"})
        Controls.AddRange({userBox, passBox, okButton})
        AcceptButton = okButton
    End Sub
End Class
