' Acts as the abstract WCF service contract for the core: it keeps the SystemManager given to its
' constructor and exposes it read-only, while each derived class supplies GetSystemVersion, the
' single operation the contract publishes.
Imports System.ServiceModel

Namespace CabineTRACK_Core
''' <summary>
''' Service Control Declaration
''' </summary>
<ServiceContract()> _
Public MustInherit Class CabineTRACKCoreServiceContract

    Public Sub New(ByVal systemManager As SystemManager)
        ' The reference is stored without a check, so passing Nothing leaves the SystemManager
        ' property returning Nothing.
        mSystemManager = systemManager
    End Sub


#Region "CabineTRACK Core Service Contract Members"

    ''' <summary>
    ''' System Manager Attribute
    ''' </summary>
    Protected mSystemManager As SystemManager

#End Region

#Region "Propertys for Core Service Contract"

    ''' <summary>
    ''' SystemManager
    ''' </summary>
    Public ReadOnly Property SystemManager() As SystemManager
        Get
            Return mSystemManager
        End Get
    End Property

#End Region

#Region "AlertingSystemCore Service Contract Functions"

    <OperationContract()> _
    Public MustOverride Function GetSystemVersion() As VERSION

#End Region


End Class
End Namespace
