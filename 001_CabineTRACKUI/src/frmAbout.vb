''' <summary>
''' The About box: the product name and version.
''' </summary>
Public Class frmAbout
    Inherits Form

    ''' <summary>
    ''' Builds the whole dialog in code, with no designer file; the title and the label both read
    ''' the product name from My.Application.Info.
    ''' </summary>
    Public Sub New()
        Dim Info = My.Application.Info
        Me.Text = "About " & Info.ProductName
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ClientSize = New Size(300, 100)
        Dim ProductLabel As New Label With {.AutoSize = True, .Location = New Point(12, 12),
            .Text = Info.ProductName & Environment.NewLine & "Version " & Info.Version.ToString()}
        Dim OkButton As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(213, 65)}
        Me.Controls.AddRange(New Control() {ProductLabel, OkButton})
        ' OK is both the accept and the cancel button, so Enter, Esc and a click all close the
        ' dialog with DialogResult.OK.
        Me.AcceptButton = OkButton
        Me.CancelButton = OkButton
    End Sub

    ''' <summary>
    ''' The Using block disposes the form once ShowDialog returns, so each call builds a fresh
    ''' dialog.
    ''' </summary>
    Public Shared Sub ShowAboutDialog()
        Using dlg As New frmAbout()
            dlg.ShowDialog()
        End Using
    End Sub

End Class
