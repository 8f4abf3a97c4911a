Imports System
Imports System.ServiceModel
Imports System.ServiceProcess

Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.CabineTRACK.Omega
Imports CabineTRACKCoreLibrary

Namespace CabineTRACK_Core
''' <summary>
''' This class is repsonsible for any functions exposed by the CabineTRACK Core Service
''' Service Control Implementation (PART OF THE DEMILITARIZED ZONE)
''' </summary>
''' <remarks></remarks>
<ServiceBehavior(IncludeExceptionDetailInFaults:=True, InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)> _
Public Class CabineTRACKCoreService

    Inherits CabineTRACKCoreServiceContract
    Implements ICabineTRACKCoreService

#Region "Fields"

    ''' <summary>
    ''' One service instance serves every client, so this list holds the subscribers of all
    ''' sessions. Nothing stops the same channel from being added more than once.
    ''' </summary>
    Private ReadOnly m_CallbackClients As List(Of ICabineTRACKCoreServiceCallback) = New List(Of ICabineTRACKCoreServiceCallback)()

#End Region

#Region "Constructor/Deconstructor"

    Shared staleClients As List(Of ICabineTRACKCoreServiceCallback) = New List(Of ICabineTRACKCoreServiceCallback)
    ''' <summary>
    ''' systemManager must not be Nothing because its events are hooked up at once, even though the other
    ''' methods check mSystemManager for Nothing.
    ''' One instance serves every call concurrently (Single with Multiple), so anything reached
    ''' through SystemManager must cope with parallel callers.
    ''' </summary>
    Public Sub New(ByVal systemManager As SystemManager)
        MyBase.New(systemManager)

        'Add Event handlers to allow us to call back to registered clients when changes happen in the core
        AddHandler mSystemManager.StationAdded, AddressOf OnStationAdded
        AddHandler mSystemManager.StationModified, AddressOf OnStationConfigurationUpdated
        AddHandler mSystemManager.StationRemoved, AddressOf OnStationStatusUpdated
        AddHandler mSystemManager.StationConnectionStatusChanged, AddressOf OnStationConnectionStatusChanged
        AddHandler mSystemManager.StationStatusChanged, AddressOf OnStationStatusChanged
        AddHandler mSystemManager.DatabaseConnectionStateChanged, AddressOf OnDatabaseConnectionStateChanged

    End Sub

#End Region

#Region "Public Service methods"

    Public Function GetVersion() As String Implements ICabineTRACKCoreService.GetVersion
        Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' Emergency through Debug inclusive counts as in range and becomes the logger's level. Any other
    ''' value is only logged as a warning.
    ''' </summary>
    Public Sub SetLogLevel(Level As Integer) Implements ICabineTRACKCoreService.SetLogLevel
        ' can only be called from within CabineTRACK
        If Level >= Logger.LogLevel.Emergency AndAlso Level <= Logger.LogLevel.Debug Then

            Logger.Instance.Log(Logger.LogLevel.Info, "Core Service is changing logging level to " & Level)
            Logger.Level = CType(Level, Logger.LogLevel)

        Else

            Logger.Instance.Log(Logger.LogLevel.Warning, "Core Service received request to set a custom log level on an unexpected Log Level integer vaule of " & Level)

        End If
    End Sub

    Public Sub RegisterForStationStatus() Implements ICabineTRACKCoreService.RegisterForStationStatus

        ' OperationContext.Current is only set during a service call, so this works only when a
        ' client calls it over the duplex contract.
        Dim clientChannel = OperationContext.Current.GetCallbackChannel(Of ICabineTRACKCoreServiceCallback)()

        If clientChannel IsNot Nothing Then
            ' A client that registers twice gets every notification twice.
            m_CallbackClients.Add(clientChannel)
        End If

    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements ICabineTRACKCoreService.GetAllStations
        ' Callers receive Nothing, not an empty list, when there is no SystemManager.
        Dim Retval As List(Of StationInfo) = Nothing

        If mSystemManager IsNot Nothing Then

            Retval = mSystemManager.GetAllStations()

        End If

        Return Retval
    End Function

    ''' <summary>
    ''' Returns False only when there is no SystemManager to refresh.
    ''' </summary>
    Public Function UpdateStationList() As Boolean Implements ICabineTRACKCoreService.UpdateStationList
        Dim Retval As Boolean = False

        If mSystemManager IsNot Nothing Then
            mSystemManager.UpdateStationList()
            Retval = True
        End If

        Return Retval
    End Function

    Public Function GetDatabaseStatus() As List(Of DatabaseStatus) Implements ICabineTRACKCoreService.GetDatabaseStatus
        If mSystemManager IsNot Nothing Then
            Return mSystemManager.GetDatabaseStatus()
        End If
        Return Nothing
    End Function

    Public Function GetServer() As CabineTRACKServer
        Return Me.SystemManager.CabineTRACKServer
    End Function

    Public Overrides Function GetSystemVersion() As VERSION
        Return Me.SystemManager.SystemVersion
    End Function

    Public Sub ExceptionHandler(ByVal excep As System.Exception)
        DiagnosticsLogger.WriteLine(LogLevel.HIGH_TYPICAL_DEBUG, "AlertingSystemCoreService.ExceptionHandler: caught exception: " & excep.ToString)
    End Sub

#End Region

#Region "Private Methods called by callbacks"

    ''' <summary>
    ''' cbType must be 0 to 4, matching the handlers below. Any other value reaches no client and
    ''' raises no error.
    ''' </summary>
    Private Sub NotifyClientsOfStationChange(ByVal cbType As Integer, ByVal stationInfo As StationInfo)

        ' Loop through the list of registered clients
        For Each clnt As ICabineTRACKCoreServiceCallback In m_CallbackClients
            ' Each client gets its own Try so that one failure does not stop the rest. A client that
            ' has gone shows as a CommunicationException, or under Mono as an ObjectDisposedException;
            ' other exceptions, such as TimeoutException, reach the event raiser and skip the
            ' remaining clients.
            Try
                ' Based on the type of callback, handle forwarding the call on
                Select Case cbType
                    Case 0
                        clnt.OnStationAdded(stationInfo)
                    Case 1
                        clnt.OnStationConfigurationUpdated(stationInfo)
                    Case 2
                        clnt.OnStationStatusUpdated(stationInfo)
                    Case 3
                        clnt.OnStationConnectionStatusChanged(stationInfo)
                    Case 4
                        clnt.OnStationStatusChanged(stationInfo)
                End Select
            Catch ce As Exception When TypeOf ce Is CommunicationException OrElse TypeOf ce Is ObjectDisposedException
                staleClients.Add(clnt)
                Logger.Instance.Log(Logger.LogLevel.Warning, String.Format("Found a stale service callback notifier - {0}/{1}", ce.Message, ce.StackTrace))
            End Try

        Next

        ' Clean up the list
        If staleClients.Count > 0 Then
            ' Removal waits until after the loop because changing m_CallbackClients during its For
            ' Each would throw InvalidOperationException.
            For Each staleClient In staleClients
                Try
                    ' Matched by reference: Equals on a callback channel would be sent to the client as a call.
                    m_CallbackClients.RemoveAll(Function(c) c Is staleClient)
                Catch exc As Exception
                End Try
            Next

            ' staleClients is Shared, so it is cleared after each pass.
            staleClients.Clear()
        End If

    End Sub

    Private Sub NotifyClientsOfDatabaseChange(ByVal dbConnStatus As DatabaseStatus)

        ' Loop through the list of registered clients
        For Each clnt As ICabineTRACKCoreServiceCallback In m_CallbackClients
            Try
                clnt.OnDatabaseConnectionStateChanged(dbConnStatus)
            Catch ce As Exception When TypeOf ce Is CommunicationException OrElse TypeOf ce Is ObjectDisposedException
                staleClients.Add(clnt)
                Logger.Instance.Log(Logger.LogLevel.Warning, String.Format("Found a stale service callback notifier - {0}/{1}", ce.Message, ce.StackTrace))
            End Try

        Next

        ' Clean up the list
        If staleClients.Count > 0 Then
            For Each staleClient In staleClients
                Try
                    ' Matched by reference: Equals on a callback channel would be sent to the client as a call.
                    m_CallbackClients.RemoveAll(Function(c) c Is staleClient)
                Catch exc As Exception
                End Try
            Next

            staleClients.Clear()
        End If

    End Sub

#End Region

#Region "Event Callback Handlers"

    ''' <summary>
    ''' The codes 0 to 4 passed by these handlers must match the Select Case in
    ''' NotifyClientsOfStationChange.
    ''' </summary>
    Private Sub OnStationAdded(ByVal stationInfo As StationInfo)
        NotifyClientsOfStationChange(0, stationInfo)
    End Sub

    Private Sub OnStationConfigurationUpdated(ByVal stationInfo As StationInfo)
        NotifyClientsOfStationChange(1, stationInfo)
    End Sub

    Private Sub OnStationStatusUpdated(ByVal stationInfo As StationInfo)
        NotifyClientsOfStationChange(2, stationInfo)
    End Sub

    Private Sub OnStationConnectionStatusChanged(ByVal stationInfo As StationInfo)
        NotifyClientsOfStationChange(3, stationInfo)
    End Sub

    Private Sub OnStationStatusChanged(ByVal stationInfo As StationInfo)
        NotifyClientsOfStationChange(4, stationInfo)
    End Sub

    Private Sub OnDatabaseConnectionStateChanged(ByVal dbConnStatus As DatabaseStatus)
        NotifyClientsOfDatabaseChange(dbConnStatus)
    End Sub

#End Region

End Class
End Namespace
