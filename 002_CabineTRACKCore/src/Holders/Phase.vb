' Three integer phases, Initial, Active and Closed, with values 0 to 2.
Namespace Holders
    Friend Enum Phase As Integer
        Initial = 0
        Active = 1
        Closed = 2
    End Enum
End Namespace
