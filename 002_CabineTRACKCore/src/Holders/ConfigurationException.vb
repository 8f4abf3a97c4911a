' Sealed exception, visible only inside this assembly, that only passes a message to Exception.
Namespace Holders
    Friend NotInheritable Class ConfigurationException
        Inherits Exception

        Friend Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class
End Namespace
