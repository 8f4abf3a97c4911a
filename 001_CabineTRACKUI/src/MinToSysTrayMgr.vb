''' <summary>
''' While m_MinimizeToSysTray is on, a minimised form is hidden and shown as an icon in the
''' notification area; a click on the icon shows the form again.
''' </summary>
Public Class MinToSysTrayMgr

    Public m_MinimizeToSysTray As Boolean

    Private WithEvents m_Form As Form
    Private WithEvents m_NotifyIcon As New NotifyIcon()

    Public Sub New(ByVal frm As Form)
        m_Form = frm
        m_NotifyIcon.Text = frm.Text
        m_NotifyIcon.Icon = If(frm.Icon, SystemIcons.Application)
    End Sub

    Private Sub m_Form_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles m_Form.Resize
        If m_MinimizeToSysTray AndAlso m_Form.WindowState = FormWindowState.Minimized Then
            m_NotifyIcon.Visible = True
            m_Form.Hide()
        End If
    End Sub

    Private Sub m_NotifyIcon_Click(ByVal sender As Object, ByVal e As EventArgs) Handles m_NotifyIcon.Click
        m_Form.Show()
        m_Form.WindowState = FormWindowState.Normal
        m_NotifyIcon.Visible = False
    End Sub

    Private Sub m_Form_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles m_Form.FormClosed
        m_NotifyIcon.Dispose()
    End Sub

End Class
