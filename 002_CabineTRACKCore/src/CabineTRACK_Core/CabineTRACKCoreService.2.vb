Imports System
Imports System.ServiceModel
Imports RenleTro.Logger


Namespace CabineTRACK_Core
''' <summary>
''' Service Control Implementation (PART OF THE DEMILITARIZED ZONE)
''' </summary>
<ServiceBehavior(IncludeExceptionDetailInFaults:=True, InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Partial Public Class CabineTRACKCoreService

    Inherits CabineTRACKCoreServiceContract

    ''' <summary>
    ''' One instance serves every call concurrently (Single with Multiple), so anything reached
    ''' through SystemManager must cope with parallel callers.
    ''' </summary>
    Public Sub New(ByVal systemManager As SystemManager)
        MyBase.New(systemManager)
    End Sub


    Public Function GetServer() As CabineTRACKServer
        Return Me.SystemManager.CabineTRACKServer
    End Function

    Public Overrides Function GetSystemVersion() As VERSION
        Return Me.SystemManager.SystemVersion
    End Function

    Public Sub ExceptionHandler(ByVal excep As System.Exception)
        DiagnosticsLogger.WriteLine(LogLevel.HIGH_TYPICAL_DEBUG, "AlertingSystemCoreService.ExceptionHandler: caught exception: " & excep.ToString)
    End Sub


End Class
End Namespace
