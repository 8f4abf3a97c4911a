''' <summary>
''' Plain texts the UI shows: status bar prefixes, grid cell texts and the station dialog's titles
''' and messages.
''' </summary>
Public Module TextConstants

    Public Const ONLINE_TEXT As String = "Online"
    Public Const OFFLINE_TEXT As String = "Offline"
    Public Const ENABLED_TEXT As String = "Enabled"
    Public Const DISABLED_TEXT As String = "Disabled"
    Public Const STARTED_TEXT As String = "Started"
    Public Const STOPPED_TEXT As String = "Stopped"

    ''' <summary>A row index meaning no row.</summary>
    Public Const NOT_SET_CONST As Integer = -1

End Module

Public Class COMMON_TEXT
    Public Const SQL As String = "SQL"
    Public Const ODBC As String = "ODBC"
    Public Const CABINETRACK_CORE As String = "CabineTRACK Core"
End Class

Public Class FrmDataDialogues
    Public Const FrmTextEditStationToken As String = "Edit Station"
    Public Const FrmTextNewStationToken As String = "New Station"
    Public Const CommonFormDetailToken As String = " Details"
    Public Const StationAlreadyExistsToken As String = "A station named '{0}' already exists."
    Public Const StationSerialNumberAlreadyExistsToken As String = "Another station has the same serial number as '{0}'."
    Public Const StationActivationKeyAlreadyExistsToken As String = "Another station has the same activation key as '{0}'."
    Public Const StationLicenseKeyAlreadyExistsToken As String = "Another station has the same license key as '{0}'."
    Public Const ErrorToken As String = "Error"
End Class

Public Class LanguageTokens
    ''' <summary>{0} is the activation key, {1} the reason it was refused.</summary>
    Public Const c_ExceptionCheckValidity As String = "The activation key '{0}' could not be checked: {1}"
End Class
