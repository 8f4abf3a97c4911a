Imports System.ServiceModel

Namespace CabineTRACKCoreLibrary

    ''' <summary>
    ''' The Core's service for the UI (net.tcp, duplex: changes come back through the callback contract).
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(ICabineTRACKCoreServiceCallback))>
    Public Interface ICabineTRACKCoreService
        <OperationContract()> Function GetVersion() As String
        <OperationContract()> Sub SetLogLevel(Level As Integer)
        <OperationContract()> Sub RegisterForStationStatus()
        <OperationContract()> Function GetAllStations() As List(Of StationInfo)
        <OperationContract()> Function UpdateStationList() As Boolean
        <OperationContract()> Function GetDatabaseStatus() As List(Of DatabaseStatus)
    End Interface

    Public Interface ICabineTRACKCoreServiceCallback
        <OperationContract(IsOneWay:=True)> Sub OnStationAdded(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub OnStationConfigurationUpdated(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub OnStationStatusUpdated(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub OnStationConnectionStatusChanged(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub OnStationStatusChanged(StnInfo As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub OnDatabaseConnectionStateChanged(DBStatus As DatabaseStatus)
    End Interface

    ''' <summary>
    ''' The UI's connection to the Core: New() connects (endpoint "CabineTRACKCoreService" in the
    ''' app.config) and registers, then the Core's notices arrive as events, on a WCF thread.
    ''' </summary>
    Public Class CabineTRACKCoreClient

        Public Enum StationEventType
            StationAdded
            StationResponse
            StationUpdated
            StationDeleted
            ReaderStatusChange
        End Enum

        Public Delegate Sub StationEventDelegate(eEventType As StationEventType, stnInfo As StationInfo)
        Public Delegate Sub DatabaseStateChangedDelegate(cDatabaseStatus As DatabaseStatus)

        Public Event StationEvent As StationEventDelegate
        Public Event DatabaseStateChanged As DatabaseStateChangedDelegate

        Private ReadOnly mService As ICabineTRACKCoreService

        Public Sub New()
            Dim factory As New DuplexChannelFactory(Of ICabineTRACKCoreService)(New InstanceContext(New Callback(Me)), "CabineTRACKCoreService")
            mService = factory.CreateChannel()
            mService.RegisterForStationStatus()
        End Sub

        ''' <summary>
        ''' The Core's stations; empty when the Core has none to give.
        ''' </summary>
        Public Function GetStationInfo() As List(Of StationInfo)
            Return If(mService.GetAllStations(), New List(Of StationInfo))
        End Function

        Public Function GetDatabaseStatus() As List(Of DatabaseStatus)
            Return mService.GetDatabaseStatus()
        End Function

        ''' <summary>
        ''' Asks the Core to reload its station list from the database.
        ''' </summary>
        Public Function UpdateStationList() As Boolean
            Return mService.UpdateStationList()
        End Function

        ''' <summary>
        ''' Ends the connection to the Core; its notices stop.
        ''' </summary>
        Public Sub Close()
            CType(mService, ICommunicationObject).Abort()
        End Sub

        ''' <summary>
        ''' Not bound to the caller's synchronization context, so a call made from a WinForms thread
        ''' does not wait on that same thread for its callbacks.
        ''' </summary>
        <CallbackBehavior(UseSynchronizationContext:=False, ConcurrencyMode:=ConcurrencyMode.Multiple)>
        Private Class Callback
            Implements ICabineTRACKCoreServiceCallback

            Private ReadOnly mClient As CabineTRACKCoreClient

            Public Sub New(client As CabineTRACKCoreClient)
                mClient = client
            End Sub

            Public Sub OnStationAdded(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationAdded
                mClient.RaiseStationEvent(StationEventType.StationAdded, StnInfo)
            End Sub

            Public Sub OnStationConfigurationUpdated(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationConfigurationUpdated
                mClient.RaiseStationEvent(StationEventType.StationUpdated, StnInfo)
            End Sub

            Public Sub OnStationStatusUpdated(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationStatusUpdated
                mClient.RaiseStationEvent(StationEventType.StationDeleted, StnInfo)
            End Sub

            Public Sub OnStationConnectionStatusChanged(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationConnectionStatusChanged
                mClient.RaiseStationEvent(StationEventType.StationResponse, StnInfo)
            End Sub

            Public Sub OnStationStatusChanged(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationStatusChanged
                mClient.RaiseStationEvent(StationEventType.ReaderStatusChange, StnInfo)
            End Sub

            Public Sub OnDatabaseConnectionStateChanged(DBStatus As DatabaseStatus) Implements ICabineTRACKCoreServiceCallback.OnDatabaseConnectionStateChanged
                mClient.RaiseDatabaseStateChanged(DBStatus)
            End Sub
        End Class

        Private Sub RaiseStationEvent(eventType As StationEventType, stnInfo As StationInfo)
            RaiseEvent StationEvent(eventType, stnInfo)
        End Sub

        Private Sub RaiseDatabaseStateChanged(status As DatabaseStatus)
            RaiseEvent DatabaseStateChanged(status)
        End Sub

    End Class

End Namespace
