' Three integer work states, Idle, Busy and Done, with values 0 to 2.
Namespace Holders
    Friend Enum WorkState As Integer
        Idle = 0
        Busy = 1
        Done = 2
    End Enum
End Namespace
