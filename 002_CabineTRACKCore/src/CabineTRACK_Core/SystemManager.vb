' A single shared instance that starts a station manager and an R4 sync manager and passes their
' station events, plus ODBC and SQL connection changes, on to its own subscribers. ThreadMain
' calls InitManager, which hooks the data-layer and station-manager events before starting those
' managers. It then waits until the stop handle is set and calls ShutdownManager. Station queries
' depend on InitManager having created the station manager. Database state lives in two status
' objects that the connection handlers update in place.
Imports System.Threading
Imports RenleTro
Imports RenleTro.Logger
Imports CabineTRACKCoreLibrary
Imports CabineTRACK_Core.Locale


Namespace CabineTRACK_Core

Public Class SystemManager
    Inherits RenleTro.Threading.ThreadManager


#Region " Constants "

#End Region

#Region " Fields "
    Public Delegate Sub DatabaseConnectionStateChangedDelegate(ByVal DBStatus As DatabaseStatus)

    ''' <summary>
    ''' Created by the shared initializer, and the constructor is Protected, so GetInstance returns
    ''' this same object on every call.
    ''' </summary>
    Protected Shared mSysMgr As SystemManager = New SystemManager()

    Protected mStnMgr As StationManager
    Protected mR4SyncMgr As R4SyncManager

    ''' <summary>
    ''' Seeded from the data layer's current connection flag, so the status is meaningful before the
    ''' first state-change event arrives.
    ''' </summary>
    Protected mODBCStatus As DatabaseStatus = New DatabaseStatus(LOC_ODBC, CabineTRACKData.OdbcConnected, "")
    Protected mSqlStatus As DatabaseStatus = New DatabaseStatus(LOC_SQL, CabineTRACKData.SqlConnected, "")
#End Region

#Region " Constructors "
    Protected Sub New()
    End Sub

    Shared Sub New()

    End Sub
#End Region


#Region " Public Methods "
    Public Shared Function GetInstance() As SystemManager
        Return mSysMgr
    End Function

    ''' <summary>
    ''' Requires InitManager to have run, because mStnMgr is Nothing until then; GetAllStations
    ''' checks for this but this method does not.
    ''' </summary>
    Public Sub UpdateStationList()
        mStnMgr.UpdateStationList()
    End Sub


#End Region

#Region " Public Properties "
    Public Overrides ReadOnly Property Name() As String
        Get
            Return LOC_SYSTEM_MANAGER
        End Get
    End Property

    ''' <summary>The Core's version, as GetSystemVersion sends it.</summary>
    Public ReadOnly Property SystemVersion() As VERSION
        Get
            ' Built fresh from the assembly's version number on each read.
            Return New VERSION With {.Text = GetType(SystemManager).Assembly.GetName().Version.ToString()}
        End Get
    End Property

    Public ReadOnly Property CabineTRACKServer() As CabineTRACKServer = New CabineTRACKServer()
#End Region

#Region " Events "
    Public Event StationAdded As StationManager.StationUpdateDelegate
    Public Event StationModified As StationManager.StationUpdateDelegate
    Public Event StationRemoved As StationManager.StationUpdateDelegate
    Public Event StationConnectionStatusChanged As StationManager.StationConnectionStatusChangedDelegate
    Public Event StationStatusChanged As StationManager.StationStatusChangedDelegate

    Public Event DatabaseConnectionStateChanged As DatabaseConnectionStateChangedDelegate


#End Region

#Region " Event Handlers "
#End Region

#Region " Private Methods "
    Protected Overrides Sub ThreadMain()
        InitManager()

        ' Create a new list of wait object that will contain the threadmanager StopWaitHandle
        ' that may be pending from the event queue.
        Dim WaitList() As WaitHandle = New WaitHandle() {StopWaitHandle}


        ' While the stop handle is unset, WaitOne times out after 5000 ms and WaitAny then blocks
        ' on that same handle until it is set, so the next WaitOne returns True and the loop ends.
        Do Until StopWaitHandle.WaitOne(5000, False)
            WaitHandle.WaitAny(WaitList)
        Loop

        ' Runs on the manager's own thread once stop has been signalled.
        ShutdownManager()
    End Sub

    Protected Sub InitManager()
        Log(LogLevel.Information, LOG_MGR_INST)

        ' These handlers keep mODBCStatus and mSqlStatus current for GetDatabaseStatus.
        AddHandler CabineTRACKData.OdbcConnectionStateChange, AddressOf OdbcConnectionStateChanged
        AddHandler CabineTRACKData.SqlConnectionStateChange, AddressOf SqlConnectionStateChanged

        mStnMgr = New StationManager()
        AddHandler mStnMgr.StationAdded, AddressOf mStnMgr_StationAdded
        AddHandler mStnMgr.StationModified, AddressOf mStnMgr_StationModified
        AddHandler mStnMgr.StationRemoved, AddressOf mStnMgr_StationRemoved
        AddHandler mStnMgr.StationConnectionStatusChanged, AddressOf mStnMgr_StationConnectionStatusChanged
        AddHandler mStnMgr.StationStatusChanged, AddressOf mStnMgr_StationStatusChanged
        ' All handlers are attached before Start and the first list load, so any station events
        ' raised by either are forwarded.
        mStnMgr.Start()
        mStnMgr.UpdateStationList()

        mR4SyncMgr = New R4SyncManager()
        mR4SyncMgr.Start()

    End Sub

    ''' <summary>
    ''' Returns an empty list rather than Nothing when called before InitManager.
    ''' </summary>
    Public Function GetAllStations() As List(Of StationInfo)
        If mStnMgr IsNot Nothing Then
            Return mStnMgr.GetStationList()
        Else
            Return New List(Of StationInfo)
        End If
    End Function

    Public Function GetDatabaseStatus() As List(Of DatabaseStatus)
        ' A new list on each call, with SQL first and ODBC second, holding the live status objects
        ' rather than copies.
        Return New List(Of DatabaseStatus)(New DatabaseStatus() {mSqlStatus, mODBCStatus})
    End Function

    Protected Sub ShutdownManager()
        Log(LogLevel.Information, LOG_MGR_SHUTDOWN)

        ' The sync manager is stopped first; the station manager is then shut down before its
        ' thread is stopped.
        mR4SyncMgr.Stop(10000)
        mStnMgr.Shutdown()
        mStnMgr.Stop(10000)
    End Sub

#End Region

#Region " Public Event Raisers "

    ''' <summary>
    ''' Each forwarder re-raises the station manager's event with the same StationInfo, so clients
    ''' subscribe only to the singleton.
    ''' </summary>
    Public Sub mStnMgr_StationAdded(ByVal StnInfo As StationInfo)
        RaiseEvent StationAdded(StnInfo)
    End Sub

    Public Sub mStnMgr_StationModified(ByVal StnInfo As StationInfo)
        RaiseEvent StationModified(StnInfo)
    End Sub

    Public Sub mStnMgr_StationRemoved(ByVal StnInfo As StationInfo)
        RaiseEvent StationRemoved(StnInfo)
    End Sub

    Public Sub mStnMgr_StationConnectionStatusChanged(ByVal StnInfo As StationInfo)
        RaiseEvent StationConnectionStatusChanged(StnInfo)
    End Sub

    Public Sub mStnMgr_StationStatusChanged(ByVal StnInfo As StationInfo)
        RaiseEvent StationStatusChanged(StnInfo)
    End Sub
#End Region

    ''' <summary>
    ''' The status is updated before the event is raised, so subscribers receive the same updated
    ''' object that GetDatabaseStatus returns.
    ''' </summary>
    Private Sub OdbcConnectionStateChanged(ByVal IsConnected As Boolean, ByVal ErrMsg As String)
        mODBCStatus.Update(IsConnected, ErrMsg)

        RaiseEvent DatabaseConnectionStateChanged(mODBCStatus)
    End Sub

    Private Sub SqlConnectionStateChanged(ByVal IsConnected As Boolean, ByVal ErrMsg As String)
        mSqlStatus.Update(IsConnected, ErrMsg)

        RaiseEvent DatabaseConnectionStateChanged(mSqlStatus)
    End Sub
End Class

End Namespace
