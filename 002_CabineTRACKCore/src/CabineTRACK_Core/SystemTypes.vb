Imports System.Runtime.Serialization

Namespace CabineTRACK_Core
    ''' <summary>
    ''' The Core's version, as GetSystemVersion sends it.
    ''' </summary>
    <DataContract()>
    Public Class VERSION
        <DataMember()> Public Property Text As String
    End Class

    ''' <summary>
    ''' The machine the Core runs on.
    ''' </summary>
    Public Class CabineTRACKServer
        Public ReadOnly Property MachineName As String = Environment.MachineName
    End Class
End Namespace
