Namespace Holders
    ''' <summary>
    ''' The arguments of StateChangedHandler; they carry nothing beyond EventArgs.
    ''' </summary>
    Friend Class StateChangedArgs
        Inherits EventArgs
    End Class
End Namespace
