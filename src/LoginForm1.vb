''' <summary>
''' The service login: OK and Cancel close the dialog with the matching DialogResult; the caller
''' reads the password.
''' </summary>
Public Class LoginForm1
    Inherits System.Windows.Forms.Form

    Friend WithEvents UsernameTextBox As New TextBox With {.Location = New Point(12, 30), .Width = 220}
    ''' <summary>
    ''' The password is masked with the system password character.
    ''' </summary>
    Friend WithEvents PasswordTextBox As New TextBox With {.Location = New Point(12, 78), .Width = 220, .UseSystemPasswordChar = True}
    ''' <summary>
    ''' Setting DialogResult on OK and Cancel closes the form and reports the choice without click
    ''' handlers.
    ''' </summary>
    Friend WithEvents OK As New Button With {.Text = "&OK", .Location = New Point(38, 116), .DialogResult = DialogResult.OK}
    Friend WithEvents Cancel As New Button With {.Text = "&Cancel", .Location = New Point(141, 116), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Me.Text = "Login"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(246, 152)
        ' Enter acts as OK and Escape as Cancel.
        Me.AcceptButton = OK
        Me.CancelButton = Cancel
        ' Each label's & mnemonic moves focus to the next control in tab order. Controls take
        ' their tab order from the order in this list, so every text box must follow its label
        ' here.
        Me.Controls.AddRange({New Label With {.Text = "&User name", .Location = New Point(12, 10), .AutoSize = True}, UsernameTextBox,
                              New Label With {.Text = "&Password", .Location = New Point(12, 58), .AutoSize = True}, PasswordTextBox, OK, Cancel})
    End Sub
End Class
