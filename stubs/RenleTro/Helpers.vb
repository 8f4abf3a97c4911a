' Stand-ins for small RenleTro helpers (an outside library that no registry serves): NTypeManipulation,
' NError, StringExtensions and ExceptionManagement.NAApplication, with the members the Core calls.
Namespace RenleTro

    Public Module NTypeManipulation
        ''' <summary>The value as text; Nothing or DBNull give defaultValue.</summary>
        Public Function ToStringOrEmpty(ByVal value As Object, Optional ByVal defaultValue As String = "", Optional ByVal trim As Boolean = False) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return defaultValue
            Return If(trim, value.ToString().Trim(), value.ToString())
        End Function

        Public Function ToStringOrEmpty(ByVal value As Object, ByVal conversion As VbStrConv) As String
            Return StrConv(ToStringOrEmpty(value), conversion)
        End Function
    End Module

    Public Module NError
        Public Const UNABLE_TO_PERFORM_TRANSACTION As String = "Unable to perform the transaction."
    End Module

    Public Module StringExtensions
        Public Function StringFormat(ByVal format As String, ByVal ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function
    End Module

End Namespace

Namespace RenleTro.ExceptionManagement

    Public Module NAApplication
        Public Sub RegisterException(ByVal level As Logger.LogLevel, ByVal message As String, ByVal ex As Exception)
            Logger.Log(level, "{0}: {1}", message, ex)
        End Sub
    End Module

End Namespace
