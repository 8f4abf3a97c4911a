''' <summary>
''' What the forms share: the logger and the saved station view order.
''' </summary>
Public Module modGlobal

    Public m_Logger As New NorthernApex.Logger()

    Public Class ApplicationValues

        ''' <summary>
        ''' The station view order: station names, comma-separated, kept in My.Settings.StationOrder
        ''' and saved at once when set.
        ''' </summary>
        Public Shared Property CommonVal_StationViewOrder() As String
            Get
                Return My.Settings.StationOrder
            End Get
            Set(ByVal value As String)
                My.Settings.StationOrder = value
                My.Settings.Save()
            End Set
        End Property

    End Class

End Module
