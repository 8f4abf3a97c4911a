' Hidden strings: LogMessages(N) and SCPMESSAGES(N) stand for the product's own message tables, which
' this project does not hold and does not decode. They exist only so the code builds: each returns
' String.Empty and never throws. (CCL_Properties.Resources below is a plain named text, not hidden.)
Namespace CabineTRACKCoreLibrary

    Public Module HiddenMessages
        Public Function LogMessages(N As Integer) As String
            Return String.Empty
        End Function

        Public Function SCPMESSAGES(N As Integer) As String
            Return String.Empty
        End Function
    End Module

End Namespace

Namespace CabineTRACKCoreLibrary.CCL_Properties

    ''' <summary>
    ''' The library's named text resources.
    ''' </summary>
    Public Class Resources
        Public Const Database_is_empty As String = "Database is empty"
    End Class

End Namespace
