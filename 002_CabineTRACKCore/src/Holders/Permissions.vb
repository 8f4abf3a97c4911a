' Declares two enums: a small set of powers of two, and a 32-bit flags set in which each FlagN
' member holds one bit and other members combine several bits.
Namespace Holders
    Enum PowerOfTwoKind
        Two = 2
        Four = 4
        Eight = 8
    End Enum

    <Flags()> _
    Enum Permissions As UInteger
        None = 0
        Flag0 = 1
        Flag1 = 2
        Flag2 = 4
        ''' <summary>
        ''' Flags1And2 is 6, the bitwise Or of Flag1 (2) and Flag2 (4).
        ''' </summary>
        Flags1And2 = 6
        Flag3 = 8
        Flag4 = 16
        Flag5 = 32
        Flag6 = 64
        Flag7 = 128
        Flag8 = 256
        Flag9 = 512
        Flag10 = 1024
        Flag11 = 2048
        Flag12 = 4096
        Flag13 = 8192
        Flag14 = 16384
        Flag15 = 32768
        Flag16 = 65536
        Flag17 = 131072
        Flag18 = 262144
        Flag19 = 524288
        Flag20 = 1048576
        Flag21 = 2097152
        Flag22 = 4194304
        Flag23 = 8388608
        Flag24 = 16777216
        Flag25 = 33554432
        Flag26 = 67108864
        Flag27 = 134217728
        Flag28 = 268435456
        Flag29 = 536870912
        Flag30 = 1073741824
        ''' <summary>
        ''' The UI suffix types this literal as UInteger, since 2147483648 exceeds Integer's
        ''' maximum.
        ''' </summary>
        Flag31 = 2147483648UI

        'Customized Flag Combos
        Composite1 = 36352
        Composite2 = 298496
        Composite3 = 302182720
        Composite4 = 641728512
        Composite5 = 33685760
    End Enum

End Namespace
