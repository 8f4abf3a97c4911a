''' <summary>
''' Options: the database settings that DBManager reads. OK saves them; the caller reconnects.
''' </summary>
Public Class frmOptions
    Inherits Form

    ''' <summary>
    ''' Field initializers run before the body of New, so every box shows the saved settings each
    ''' time the form is built, never edits typed into an earlier dialog that was cancelled.
    ''' </summary>
    Friend ReadOnly ServerBox As New TextBox With {.Text = My.Settings.DbServerAddress}
    Friend ReadOnly DatabaseBox As New TextBox With {.Text = My.Settings.ApplicationDb}
    Friend ReadOnly LoginBox As New TextBox With {.Text = My.Settings.DbLoginName}
    ''' <summary>
    ''' UseSystemPasswordChar only hides the characters on screen; the text is read and saved
    ''' unchanged.
    ''' </summary>
    Friend ReadOnly PasswordBox As New TextBox With {.Text = My.Settings.DbLoginPassword, .UseSystemPasswordChar = True}
    ''' <summary>
    ''' The settings keep the flags as integers, and any non-zero value shows as checked.
    ''' </summary>
    Friend ReadOnly WindowsAuthenticationCheck As New CheckBox With {.Text = "Use &Windows authentication",
        .Checked = (My.Settings.DbUseWindowsAuthentication <> 0)}
    Friend ReadOnly PersistSecurityInfoCheck As New CheckBox With {.Text = "&Persist security info",
        .Checked = (My.Settings.DbPersistSecurityInfo <> 0)}
    ''' <summary>
    ''' Declared WithEvents so OkButton_Click can handle it; because its DialogResult is OK, the
    ''' form closes after the Click handler has run.
    ''' </summary>
    Friend WithEvents OkButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}

    Public Sub New()
        Me.Text = "Options"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(360, 230)
        AddRow(0, "&Server:", ServerBox)
        AddRow(1, "&Database:", DatabaseBox)
        AddRow(2, "&Login:", LoginBox)
        AddRow(3, "Pass&word:", PasswordBox)
        AddRow(4, "", WindowsAuthenticationCheck)
        AddRow(5, "", PersistSecurityInfoCheck)
        Dim CancelBtn As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(273, 195)}
        OkButton.Location = New Point(192, 195)
        Me.Controls.AddRange(New Control() {OkButton, CancelBtn})
        Me.AcceptButton = OkButton
        Me.CancelButton = CancelBtn
    End Sub

    ''' <summary>
    ''' Row n puts the control at y = 12 + 29n and its label 3 pixels lower, so the text lines up
    ''' with the box; for example, row 3 gives 99 and 102. An empty caption still adds a label,
    ''' which leaves the check boxes indented with the other controls.
    ''' </summary>
    Private Sub AddRow(ByVal row As Integer, ByVal caption As String, ByVal ctrl As Control)
        Me.Controls.Add(New Label With {.Text = caption, .Location = New Point(12, 15 + row * 29), .AutoSize = True})
        ctrl.Location = New Point(110, 12 + row * 29)
        ctrl.Width = 238
        Me.Controls.Add(ctrl)
    End Sub

    ''' <summary>
    ''' Only OK reaches this handler, so Cancel or closing the window saves nothing.
    ''' </summary>
    Private Sub OkButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles OkButton.Click
        ' Server, database and login are trimmed of surrounding spaces, while the password at 175
        ' is stored exactly as typed.
        My.Settings.DbServerAddress = ServerBox.Text.Trim()
        My.Settings.ApplicationDb = DatabaseBox.Text.Trim()
        My.Settings.DbLoginName = LoginBox.Text.Trim()
        My.Settings.DbLoginPassword = PasswordBox.Text
        ' Written back as 1 or 0, which the <> 0 tests in the field initializers read back as
        ' checked or unchecked.
        My.Settings.DbUseWindowsAuthentication = If(WindowsAuthenticationCheck.Checked, 1, 0)
        My.Settings.DbPersistSecurityInfo = If(PersistSecurityInfoCheck.Checked, 1, 0)
        ' Save raises SettingsSaving, whose handler in MySettings sets every property to its own
        ' value before the settings are written.
        My.Settings.Save()
    End Sub

End Class
