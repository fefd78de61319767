' The proxy sign-in dialog that GetDataByCode shows on a 407.
Public Class CredentialForm
    Inherits Form
    ''' <summary>
    ''' Public so code outside the dialog can fill in or read the entered values; ConduitTests sets
    ''' both before clicking OK.
    ''' </summary>
    Public userBox As New TextBox With {.Top = 10, .Left = 90}
    Public passBox As New TextBox With {.Top = 40, .Left = 90, .UseSystemPasswordChar = True}

    Public Sub New()
        ' A DialogResult of OK makes a click close a modal dialog with that result, and
        ' AcceptButton lets Enter do the same.
        Dim okButton As New Button With {.Top = 70, .Left = 90, .Text = "OK", .DialogResult = DialogResult.OK}
        Text = "Proxy sign-in"
        ClientSize = New Drawing.Size(210, 100)
        Controls.Add(New Label With {.Top = 13, .Left = 10, .Text = "User name:"})
        Controls.Add(New Label With {.Top = 43, .Left = 10, .Text = "Password:"})
        Controls.AddRange({userBox, passBox, okButton})
        AcceptButton = okButton
    End Sub
End Class
