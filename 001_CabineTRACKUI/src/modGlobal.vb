''' <summary>
''' What the forms share: the logger, the database manager and the saved station view order.
''' </summary>
Public Module modGlobal

    Public m_Logger As New NorthernApex.Logger()

    ''' <summary>The shared DBManager; ConnectToDatabase re-reads its settings after Options.</summary>
    Public ReadOnly Property CareTRACKDbConnection() As DBManager
        Get
            Return DBManager.GetInstance()
        End Get
    End Property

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
