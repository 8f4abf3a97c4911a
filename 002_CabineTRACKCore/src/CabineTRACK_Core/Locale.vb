Namespace CabineTRACK_Core
    ''' <summary>
    ''' Names and log texts of the Core's managers. LOC_SQL and LOC_ODBC name the databases in DatabaseStatus,
    ''' and the UI matches them.
    ''' </summary>
    Public Module Locale
        Public Const LOC_SQL As String = "SQL"
        Public Const LOC_ODBC As String = "ODBC"
        Public Const LOC_SYSTEM_MANAGER As String = "CabineTRACK Core System Manager"
        Public Const LOG_MGR_INST As String = "Starting the managers."
        Public Const LOG_MGR_SHUTDOWN As String = "Shutting down the managers."
    End Module
End Namespace
