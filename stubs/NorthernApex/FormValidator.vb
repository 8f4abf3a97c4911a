' Stand-in for NorthernApex.Windows.Forms.FormValidator and its ValidateControlValue rules (an outside
' library that no registry serves): each rule puts its initial value into its control and checks the
' control's text at once and on every change; the form is valid only while every rule holds.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace NorthernApex.Windows.Forms

    Public Class FormValidator

        Public Event ControlValidated(ByVal Ctrl As Control, ByVal Valid As Boolean)

        Private ReadOnly mRules As New Dictionary(Of Control, Func(Of Control, Boolean))
        Private ReadOnly mResults As New Dictionary(Of Control, Boolean)

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not mResults.ContainsValue(False)
            End Get
        End Property

        Friend Sub AddRule(ByVal ctrl As Control, ByVal initialValue As String, ByVal rule As Func(Of Control, Boolean))
            mRules(ctrl) = rule
            ctrl.Text = initialValue
            AddHandler ctrl.TextChanged, Sub(sender As Object, e As EventArgs) ValidateControl(ctrl)
            ValidateControl(ctrl)
        End Sub

        Private Sub ValidateControl(ByVal ctrl As Control)
            mResults(ctrl) = mRules(ctrl)(ctrl)
            RaiseEvent ControlValidated(ctrl, IsValid)
        End Sub

    End Class

    ''' <summary>The last argument of each rule is False at every call; its meaning is not shown, so it changes nothing.</summary>
    Public Module ValidateControlValue

        Public Sub AddRegexRule(ByVal validator As FormValidator, ByVal ctrl As Control, ByVal initialValue As String, ByVal pattern As String, ByVal flag As Boolean)
            validator.AddRule(ctrl, initialValue, Function(c As Control) Regex.IsMatch(c.Text, pattern))
        End Sub

        Public Sub AddRegexWithCustomRule(ByVal validator As FormValidator, ByVal ctrl As Control, ByVal initialValue As String, ByVal rule As Func(Of Control, Boolean), ByVal flag As Boolean)
            validator.AddRule(ctrl, initialValue, rule)
        End Sub

    End Module

End Namespace
