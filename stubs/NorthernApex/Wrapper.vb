' Stand-in for the licence helper Wrapper (an outside library that no registry serves). The licence check
' stays in force: this project holds no key material, so Decrypt refuses every activation key by throwing,
' and nothing here makes or accepts a key.
Imports System.Security.Cryptography

Namespace NorthernApex

    Public Module Wrapper

        Public Function GetMachineId() As String
            Return Environment.MachineName
        End Function

        Public Function Decrypt(ByVal machineId As String, ByVal data As Byte()) As String
            Throw New CryptographicException("No licence key material is available: the activation key is refused.")
        End Function

    End Module

End Namespace
