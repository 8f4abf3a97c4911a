' Four integer levels, Zero through High, with values 0 to 3.
Namespace Holders
    Friend Enum Level As Integer
        Zero = 0
        Low = 1
        Medium = 2
        High = 3
    End Enum
End Namespace
