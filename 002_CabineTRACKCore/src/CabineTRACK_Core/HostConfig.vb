' Declares an empty public class with no members or behavior yet.
Namespace CabineTRACK_Core
Public Class HostConfig

End Class
End Namespace
