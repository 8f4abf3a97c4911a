Imports System.ServiceModel
Imports CabineTRACKCoreLibrary
Imports CabineTRACK_Core
Imports EventType = CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType
Imports LogLevel = RenleTro.Logger.LogLevel

''' <summary>
''' The Core service as mono-service runs it (SvcMain's OnStart and OnStop, the app.config's endpoints), with the
''' SQL Server stand-in, and the library's CabineTRACKCoreClient over net.tcp on localhost.
''' </summary>
<TestFixture>
Public Class CoreServiceTests
    Private Shared ReadOnly Insert As String = "INSERT INTO StationConfig (Name, SerialNumber, IPAddress, StationNumber, AuthToken, AuthTimestamp, ActivationKey, LicenseKey, CreationDate) VALUES (@p0, @p0, @p1, 0, NULL, @p2, 'key', 'licence', @p2)"
    ''' <summary>
    ''' The single service instance for the fixture. StartService starts it, and it is halted either
    ''' by the Order(2) stop test or by the teardown.
    ''' </summary>
    Private Core As Service
    Private Client As CabineTRACKCoreClient
    ''' <summary>
    ''' A duplex channel of its own with do-nothing callbacks. The tests use it for direct contract
    ''' calls such as UpdateStationList, SetLogLevel, GetVersion and RegisterForStationStatus.
    ''' </summary>
    Private Svc As ICabineTRACKCoreService
    ''' <summary>
    ''' Holds each station event the client hears, as its type and the station name. The callback
    ''' thread adds to it and the test thread reads it, so both sides lock it.
    ''' </summary>
    Private ReadOnly Events As New List(Of Tuple(Of EventType, String))

    ''' <summary>SvcMain, started and stopped as the service host does.</summary>
    Private Class Service
        Inherits SvcMain
        Public Sub Run()
            ' Nothing is passed as the start arguments.
            OnStart(Nothing)
        End Sub
        Public Sub Halt()
            OnStop()
        End Sub
    End Class

    ''' <summary>The callbacks of a second client, which the stale-client test drops.</summary>
    Private Class Silent
        Implements ICabineTRACKCoreServiceCallback
        ''' <summary>
        ''' Every callback is empty. The class exists only so that a DuplexChannelFactory has an
        ''' InstanceContext to build channels with.
        ''' </summary>
        Public Sub OnStationAdded(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationAdded
        End Sub
        Public Sub OnStationConfigurationUpdated(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationConfigurationUpdated
        End Sub
        Public Sub OnStationStatusUpdated(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationStatusUpdated
        End Sub
        Public Sub OnStationConnectionStatusChanged(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationConnectionStatusChanged
        End Sub
        Public Sub OnStationStatusChanged(StnInfo As StationInfo) Implements ICabineTRACKCoreServiceCallback.OnStationStatusChanged
        End Sub
        Public Sub OnDatabaseConnectionStateChanged(DBStatus As DatabaseStatus) Implements ICabineTRACKCoreServiceCallback.OnDatabaseConnectionStateChanged
        End Sub
    End Class

    ''' <summary>The class-based contract, as a client declares it.</summary>
    <ServiceContract(Name:="CabineTRACKCoreServiceContract")>
    Public Interface ISystemContract
        ''' <summary>
        ''' Only this one operation is declared, under the service's contract name. That lets a
        ''' plain ChannelFactory over basicHttp reach the system endpoint.
        ''' </summary>
        <OperationContract()> Function GetSystemVersion() As VERSION
    End Interface

    <OneTimeSetUp>
    Public Sub StartService()
        ' The event log is pointed at a fresh temporary directory before the service starts.
        ' LogEntries then sees only this run's entries, which the exact counts of 1 depend on.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & IO.Path.Combine(IO.Path.GetTempPath(), "cabinetrack-core-tests-" & Guid.NewGuid().ToString("N")))
        SqlStandIn.Start()
        ' The two rows go in before the service starts, so its first station load finds Press 1
        ' and Press 2.
        SqlStandIn.Exec(Insert, "Press 1", "10.6.0.1", Date.Now)
        SqlStandIn.Exec(Insert, "Press 2", "10.6.0.2", Date.Now)
        Core = New Service()
        Core.Run()
        Client = New CabineTRACKCoreClient()
        AddHandler Client.StationEvent, Sub(t, s)
                                             SyncLock Events
                                                 Events.Add(Tuple.Create(t, s.StationName))
                                             End SyncLock
                                         End Sub
        Svc = New DuplexChannelFactory(Of ICabineTRACKCoreService)(New InstanceContext(New Silent()), "CabineTRACKCoreService").CreateChannel()
        ' The stations show up only some time after Run returns, so the fixture waits until the
        ' client lists both.
        WaitFor(Function() Client.GetStationInfo().Count = 2)
    End Sub

    ''' <summary>Stops the service when the stop test has not (a second stop does nothing more).</summary>
    <OneTimeTearDown>
    Public Sub StopService()
        ' This runs after the stop test as well. A second OnStop is expected to add nothing.
        Core.Halt()
    End Sub

    ''' <summary>
    ''' Polls the condition every 100 ms and fails the test after 15 s. A condition already true
    ''' returns at once, and an exception thrown by the condition escapes to the test.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim deadline = Date.UtcNow.AddSeconds(15)
        Do Until condition()
            ' The deadline is checked only after a false result, so the last attempt can run past
            ' 15 s.
            If Date.UtcNow > deadline Then Assert.Fail("timed out")
            Threading.Thread.Sleep(100)
        Loop
    End Sub

    Private Function Heard(type As EventType, name As String) As Integer
        SyncLock Events
            Return Events.Where(Function(e) e.Item1 = type AndAlso e.Item2 = name).Count()
        End SyncLock
    End Function

    ''' <summary>
    ''' Asks the service to reload its stations until the client hears the named change (the reload runs on the
    ''' station manager's thread, and its callback arrives after the call returns).
    ''' </summary>
    Private Sub Reload(type As EventType, name As String)
        ' Only events heard after this count taken now count. So a name already heard, such as
        ' Press 1 in the stale-client test, needs a new event.
        Dim before = Heard(type, name)
        WaitFor(Function()
                    ' Each attempt requires the call to return True and then allows 1 s for the
                    ' callback. The reload is repeated until a new matching event arrives or
                    ' WaitFor times out.
                    Assert.That(Svc.UpdateStationList())
                    Threading.Thread.Sleep(1000)
                    Return Heard(type, name) > before
                End Function)
    End Sub

    Private Function Names() As String()
        Return Client.GetStationInfo().Select(Function(s) s.StationName).ToArray()
    End Function

    Private Shared Function LogEntries(text As String) As Integer
        ' Counts entries in the service's log whose message contains the text. That log lives in
        ' the directory set by StartService.
        Using log As New EventLog(SvcMain.EVENTLOGGER_LOGNAME)
            Return log.Entries.Cast(Of EventLogEntry)().Count(Function(e) e.Message.Contains(text))
        End Using
    End Function

    ''' <summary>
    ''' All Order(1) tests run while the service is up, before the Order(2) stop test. The unordered
    ''' idle-check test builds its own manager and does not use the service.
    ''' </summary>
    <Test, Order(1)>
    Public Sub GetAllStations_ListsTheStationsInTheTable()
        Assert.That(Names(), [Is].EquivalentTo({"Press 1", "Press 2"}))
        ' Either address is accepted because the order of the returned list is not asserted.
        Assert.That(Client.GetStationInfo()(0).IPAddress, [Is].EqualTo("10.6.0.1").Or.EqualTo("10.6.0.2"))
    End Sub

    <Test, Order(1)>
    Public Sub AddedRow_UpdateStationList_GivesOneStationAddedCallback()
        SqlStandIn.Exec(Insert, "Added", "10.6.0.3", Date.Now)
        Reload(EventType.StationAdded, "Added")
        ' The extra half second lets any duplicate callback arrive, so the count of exactly 1
        ' checks that one reload raised one added event.
        Threading.Thread.Sleep(500)
        Assert.That(Heard(EventType.StationAdded, "Added"), [Is].EqualTo(1))
        Assert.That(Names(), Has.Member("Added"))
    End Sub

    <Test, Order(1)>
    Public Sub RemovedRow_UpdateStationList_GivesARemovalCallback()
        SqlStandIn.Exec(Insert, "Removed", "10.6.0.4", Date.Now)
        ' Waits for the add before deleting the row. If the row were removed before the service
        ' had seen it, no deletion event would ever come.
        Reload(EventType.StationAdded, "Removed")
        SqlStandIn.Exec("DELETE FROM StationConfig WHERE Name = 'Removed'")
        Reload(EventType.StationDeleted, "Removed")
        Assert.That(Names(), Has.No.Member("Removed"))
    End Sub

    <Test, Order(1)>
    Public Sub ChangedRow_UpdateStationList_UpdatesTheStationAtThatAddress()
        SqlStandIn.Exec(Insert, "Before", "10.6.0.5", Date.Now)
        Reload(EventType.StationAdded, "Before")
        ' The row keeps its address and changes its name. The test then expects an update under
        ' the new name and no added event for it.
        SqlStandIn.Exec("UPDATE StationConfig SET Name = 'After' WHERE IPAddress = '10.6.0.5'")
        Reload(EventType.StationUpdated, "After")
        Assert.That(Names(), Has.Member("After").And.No.Member("Before"))
        Assert.That(Heard(EventType.StationAdded, "After"), [Is].EqualTo(0))
    End Sub

    <Test, Order(1)>
    Public Sub GetDatabaseStatus_SqlIsUp_OdbcIsDownAndItsCheckIsLogged()
        ' The SQL status is polled because it may not be open yet. The ODBC status is read just
        ' once and must be closed.
        WaitFor(Function() Client.GetDatabaseStatus().Single(Function(d) d.Database = "SQL").IsOpen)
        Assert.That(Client.GetDatabaseStatus().Single(Function(d) d.Database = "ODBC").IsOpen, [Is].False)
        Assert.That(LogEntries("R4 Sync Thread: ThreadMain ended"), [Is].EqualTo(1))
    End Sub

    <Test, Order(1)>
    Public Sub Versions_AreTheCoresOnBothContracts()
        Dim version = GetType(SvcMain).Assembly.GetName().Version.ToString()
        Assert.That(Svc.GetVersion(), [Is].EqualTo(version))
        ' Calls the basicHttp system endpoint on port 18732 through ISystemContract. The version
        ' it returns must be the Core assembly's, the same as the duplex contract's.
        Dim system = New ChannelFactory(Of ISystemContract)(New BasicHttpBinding(), "http://localhost:18732/CabineTRACKCoreService").CreateChannel()
        Assert.That(system.GetSystemVersion().Text, [Is].EqualTo(version))
    End Sub

    <Test, Order(1)>
    Public Sub SetLogLevel_AppliesALevelInRange_AndIgnoresOthers()
        Try
            Svc.SetLogLevel(LogLevel.Debug)
            Assert.That(RenleTro.Logger.Level, [Is].EqualTo(LogLevel.Debug))
            ' 42 is outside the levels the test expects to apply, so the level must stay at Debug.
            Svc.SetLogLevel(42)
            Assert.That(RenleTro.Logger.Level, [Is].EqualTo(LogLevel.Debug))
        Finally
            ' Puts the level back to Info even when an assertion fails, so later tests are not run
            ' at Debug.
            Svc.SetLogLevel(LogLevel.Info)
        End Try
    End Sub

    <Test, Order(1)>
    Public Sub StaleCallbackClient_IsDroppedAfterItsFirstFailure()
        ' Registers a second callback client and then aborts its channel, so the next callback
        ' sent to it fails.
        Dim gone = New DuplexChannelFactory(Of ICabineTRACKCoreService)(New InstanceContext(New Silent()), "CabineTRACKCoreService").CreateChannel()
        gone.RegisterForStationStatus()
        CType(gone, ICommunicationObject).Abort()
        Threading.Thread.Sleep(500)
        Dim before = LogEntries("stale service callback")
        ' Raising StationNumber changes the Press 1 row, so each reload gives an update and a
        ' callback to every registered client.
        Dim change = "UPDATE StationConfig SET StationNumber = StationNumber + 1 WHERE Name = 'Press 1'"
        SqlStandIn.Exec(change)
        Reload(EventType.StationUpdated, "Press 1")
        ' The first failed callback logs exactly one stale-client entry.
        Assert.That(LogEntries("stale service callback"), [Is].EqualTo(before + 1))
        SqlStandIn.Exec(change)
        Reload(EventType.StationUpdated, "Press 1")
        ' The count must not grow again, which shows the aborted client was dropped after that
        ' first failure.
        Assert.That(LogEntries("stale service callback"), [Is].EqualTo(before + 1))
    End Sub

    <Test, Order(2)>
    Public Sub Stop_ShutsTheManagersDownAndClosesTheHosts()
        ' Runs after every Order(1) test. It expects exactly one exit entry from the station
        ' manager. It also expects building a new client to throw once the hosts are closed, and
        ' Assert.Catch accepts any exception.
        Core.Halt()
        Assert.That(LogEntries("Core Station Manager exiting"), [Is].EqualTo(1))
        Assert.Catch(Sub() Client = New CabineTRACKCoreClient())
    End Sub

    ''' <summary>A manager with stations last heard the given number of seconds ago, all on line.</summary>
    Private Class IdleStations
        Inherits StationManager
        Public Sub New(ParamArray secondsSilent() As Integer)
            ' Skips any database load: the list is filled directly.
            mDBMgr = New DBManager()
            For Each s In secondsSilent
                ' Each station's name and serial number are its number of silent seconds, and
                ' LastTxTime is set that many seconds back in UTC.
                Dim info As New StationInfo(New StationMaster With {.Name = s.ToString(), .SerialNumber = s.ToString()}) With {.LastTxTime = Date.UtcNow.AddSeconds(-s)}
                info.StnStatus.IsOnLine = True
                mStnInfoList.Add(info)
            Next
        End Sub
        Public Sub Check()
            ' Gives the test a way to call the inherited idle check on demand.
            CheckForIdleStations()
        End Sub
    End Class

    <Test>
    Public Sub IdleCheck_TakesOfflineOnlyStationsSilentPast45Seconds()
        ' Stations silent for 46 s and 120 s are past 45 s and should go offline. The ones silent
        ' for 30 s and 44 s stay online.
        Dim manager As New IdleStations(30, 44, 46, 120)
        Dim reported As New List(Of String)
        AddHandler manager.StationConnectionStatusChanged, Sub(s) reported.Add(s.StationName)
        manager.Check()
        ' Reports come in list order, one for each station taken offline, and none for stations
        ' left online.
        Assert.That(reported, [Is].EqualTo({"46", "120"}))
        Assert.That(manager.GetStationList().Select(Function(s) s.IsOnLine), [Is].EqualTo({True, True, False, False}))
    End Sub
End Class
