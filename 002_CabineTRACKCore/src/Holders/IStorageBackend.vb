Namespace Holders
    ''' <summary>
    ''' The licence reader: turns a station's licence key into the activation code the station must present.
    ''' This project holds no verification material, so it yields no activation code for any key, and the
    ''' licence check in AuthenticateStation stays in force.
    ''' </summary>
    Friend Class IStorageBackend
        Friend Sub New(ByVal licenseKey As String, ByVal errorMessage As String)
        End Sub

        Friend ReadOnly Property ActivationCode As String
            Get
                Return Nothing
            End Get
        End Property
    End Class
End Namespace
