' Seven bit flags that combine with Or; All is 127, every flag set.
Namespace Holders
    <Flags>
    Friend Enum Options As Integer
        None = 0
        Alpha = 1
        Beta = 2
        Gamma = 4
        Delta = 8
        Epsilon = 16
        Zeta = 32
        Eta = 64
        All = 127
    End Enum
End Namespace
