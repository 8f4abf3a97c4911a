''' <summary>
''' What the forms share: the logger.
''' </summary>
Public Module modGlobal

    Public m_Logger As New NorthernApex.Logger()

End Module
