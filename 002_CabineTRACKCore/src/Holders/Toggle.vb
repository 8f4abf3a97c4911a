' Two-value switch, Off as 0 and On as 1; On needs brackets because it is a keyword.
Namespace Holders
    Friend Enum Toggle As Integer
        Off = 0
        [On] = 1
    End Enum
End Namespace
