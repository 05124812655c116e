''' <summary>
''' Modal prompt for the password of password.txt: a masked text box with OK and Cancel.
''' </summary>
Public Class PasswordForm
    Inherits Form

    ''' <summary>
    ''' UseSystemPasswordChar shows the typed characters masked.
    ''' </summary>
    Private ReadOnly PasswordTB As New TextBox With {.UseSystemPasswordChar = True, .Dock = DockStyle.Top}

    Public Sub New(prompt As String)
        Text = "cosPlayer"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ' TopMost keeps the prompt above other windows.
        TopMost = True
        ClientSize = New Size(300, 90)
        ' Each button's DialogResult closes the form with that result when clicked.
        Dim OKB As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(130, 55)}
        Dim CancelB As New Button With {.Text = "Abbrechen", .DialogResult = DialogResult.Cancel, .Location = New Point(215, 55)}
        Controls.Add(OKB)
        Controls.Add(CancelB)
        Controls.Add(PasswordTB)
        Controls.Add(New Label With {.Text = prompt, .Dock = DockStyle.Top})
        ' Enter answers OK and Escape answers Cancel through these buttons.
        AcceptButton = OKB
        CancelButton = CancelB
        ' Focus starts in the text box.
        ActiveControl = PasswordTB
    End Sub

    Public ReadOnly Property Password As String
        Get
            Return PasswordTB.Text
        End Get
    End Property

    Public Sub CloseForm()
        ' Close alone does not dispose a form shown modally, so Dispose is called as well.
        Close()
        Dispose()
    End Sub
End Class
