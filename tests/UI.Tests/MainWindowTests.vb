Imports System.Reflection
Imports System.ServiceModel
Imports System.ServiceProcess
Imports CabineTRACK_UI
Imports CabineTRACKCoreLibrary

<Assembly: Apartment(Threading.ApartmentState.STA)>

''' <summary>
''' Mono reads user settings from the running program's own config, not from this one, so the UI's
''' database settings are pointed at the test stand-in here, before DBManager first reads them.
''' </summary>
<SetUpFixture>
Public Class UISettings
    ''' <summary>
    ''' Runs once before the test fixtures run, so the address is already in place when the first
    ''' test builds a form or calls DBManager.GetInstance().
    ''' </summary>
    <OneTimeSetUp>
    Public Sub PointAtTheTestDatabase()
        ' SqlClient takes a server written as "host,port". This points the UI at port 14331 on the
        ' loopback address, where SqlStandIn.Start serves.
        CabineTRACK_UI.My.Settings.DbServerAddress = "127.0.0.1,14331"
    End Sub
End Class

''' <summary>
''' The main window through frmMain itself: the grid fed by the Core (a test service on the client
''' endpoint's port), the status bar, the window state, Options and the station page.
''' </summary>
<TestFixture>
Public Class MainWindowTests

    ''' <summary>The Core's side of the UI's service, answering with what the test puts in.</summary>
    <ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
    Private Class TestCoreService
        Implements ICabineTRACKCoreService
        ''' <summary>
        ''' Host and test share this single instance, so whatever a test puts in Stations is what
        ''' GetAllStations hands the UI. Callback holds the most recent registration, while
        ''' Callbacks keeps every client that ever registered. Reloads counts the UpdateStationList
        ''' calls.
        ''' </summary>
        Public Stations As New List(Of StationInfo)
        Public Callback As ICabineTRACKCoreServiceCallback
        Public ReadOnly Callbacks As New List(Of ICabineTRACKCoreServiceCallback)
        Public Reloads As Integer
        Public Function GetVersion() As String Implements ICabineTRACKCoreService.GetVersion
            Return ""
        End Function
        Public Sub SetLogLevel(Level As Integer) Implements ICabineTRACKCoreService.SetLogLevel
        End Sub
        Public Sub RegisterForStationStatus() Implements ICabineTRACKCoreService.RegisterForStationStatus
            ' Takes the duplex channel of the client that is calling. The tests then call its
            ' methods to push Core events into the UI.
            Callback = OperationContext.Current.GetCallbackChannel(Of ICabineTRACKCoreServiceCallback)()
            Callbacks.Add(Callback)
        End Sub
        Public Function GetAllStations() As List(Of StationInfo) Implements ICabineTRACKCoreService.GetAllStations
            Return Stations
        End Function
        Public Function UpdateStationList() As Boolean Implements ICabineTRACKCoreService.UpdateStationList
            Reloads += 1
            Return True
        End Function
        Public Function GetDatabaseStatus() As List(Of DatabaseStatus) Implements ICabineTRACKCoreService.GetDatabaseStatus
            ' A fixed answer, SQL up and ODBC down, which the first test expects to see in the
            ' status bar.
            Return New List(Of DatabaseStatus) From {New DatabaseStatus("SQL", True, ""), New DatabaseStatus("ODBC", False, "")}
        End Function
    End Class

    Private Shared Function OpenCore(service As TestCoreService) As ServiceHost
        ' The ServiceHost(Object) form requires InstanceContextMode.Single, which the
        ' ServiceBehavior on TestCoreService provides.
        Dim host As New ServiceHost(service)
        ' Port 18731 is also the port that CoreConnections counts. The UI's client endpoint has to
        ' use it for the test to reach the UI.
        host.AddServiceEndpoint(GetType(ICabineTRACKCoreService), New NetTcpBinding(SecurityMode.None), "net.tcp://localhost:18731/CabineTRACKCoreService")
        ' Opened on another thread: Mono's ServiceHost.Open leaves an ambient transaction on the
        ' opening thread, which SqlClient would then try to enlist in.
        Threading.Tasks.Task.Run(Sub() host.Open()).Wait()
        ' The caller owns the host and must close it. Each test does so in its Finally block.
        Return host
    End Function

    ''' <summary>The service monitor's report on the Core.</summary>
    Private Shared Sub Report(frm As frmMain, status As ServiceControllerStatus)
        ' Calls the form's private handler directly, so a test can play any Core status without a
        ' real Windows service.
        GetType(frmMain).GetMethod("m_CabineTRACKCoreServiceMonitor_StatusChanged", BindingFlags.NonPublic Or BindingFlags.Instance).
            Invoke(frm, New Object() {"CabineTRACK_Core", status})
    End Sub

    Friend Shared Function ShowMain() As frmMain
        Dim frm As New frmMain()
        frm.Show()
        ' Lets the messages queued by Show run before the test starts asserting.
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>
    ''' Polls for up to ten seconds, pumping messages so that work marshalled onto the UI thread can
    ''' run. The final Assert checks the condition once more, so a timeout fails with "timed out".
    ''' </summary>
    Friend Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim until = Date.Now.AddSeconds(10)
        While Not condition() AndAlso Date.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.That(condition(), "timed out")
    End Sub

    Private Shared Function Station(name As String, ip As String, online As Boolean) As StationInfo
        Dim info As New StationInfo(New StationMaster With {.Name = name, .IPAddress = ip, .SerialNumber = "SN-" & name})
        ' Offline stations keep StnStatus unset. The status given here is one the first test
        ' expects the grid to show as ONLINE_TEXT and STARTED_TEXT.
        If online Then info.StnStatus = New StationStatus(TimeSpan.Zero, True, True, False)
        Return info
    End Function

    Private Shared Function Row(frm As frmMain, name As String) As DataGridViewRow
        ' Matches on the first cell's value and returns Nothing when no row matches, which lets
        ' WaitFor wait for a row to go away.
        Return frm.StationStatusGrid.Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) CStr(r.Cells(0).Value) = name)
    End Function

    ''' <summary>The UI's open connections to the test Core.</summary>
    Private Shared Function CoreConnections() As Integer
        Dim connections = Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections()
        ' Counts established connections from any process on this machine to remote port 18731.
        ' Connections that are closing are not counted.
        Return connections.Count(Function(c) c.RemoteEndPoint.Port = 18731 AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function

    <Test>
    Public Sub TheGridShowsTheCoresStationsInTheSavedOrderAndFollowsItsEvents()
        Dim service As New TestCoreService
        service.Stations.AddRange({Station("A", "10.0.0.1", False), Station("B", "10.0.0.2", False), Station("C", "10.0.0.3", False)})
        Dim host = OpenCore(service)
        ' Named stations come first in the saved order and unnamed ones follow. With C, A and B
        ' from the Core, the grid reads "C,A,B".
        CabineTRACK_UI.My.Settings.StationOrder = "C,A"
        Dim frm = ShowMain()
        Try
            ' The grid and status bar are asserted right after this call with no wait, so the
            ' running report must fill them synchronously.
            Report(frm, ServiceControllerStatus.Running)
            Assert.That(String.Join(",", frm.StationStatusGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(0).Value)), [Is].EqualTo("C,A,B"))
            Assert.That({frm.HostServiceStatus.Text, frm.SqlDatabaseStatus.Text, frm.OdbcDatabaseStatus.Text},
                        [Is].EqualTo({"CabineTRACK Core: Running", "SQL: Up", "ODBC: Down"}))

            ' The callback reaches the UI asynchronously, hence the WaitFor before checking the
            ' status cell in column 4 and the cell in column 6.
            service.Callback.OnStationConnectionStatusChanged(Station("B", "10.0.0.2", True))
            WaitFor(Function() CStr(Row(frm, "B").Cells(4).Value) = ONLINE_TEXT)
            Assert.That(Row(frm, "B").Cells(4).Style.BackColor, [Is].EqualTo(Color.LightGreen))
            Assert.That(Row(frm, "B").Cells(6).Value, [Is].EqualTo(STARTED_TEXT))
            service.Callback.OnStationAdded(Station("D", "10.0.0.4", False))
            WaitFor(Function() Row(frm, "D") IsNot Nothing)
            service.Callback.OnStationStatusUpdated(Station("A", "10.0.0.1", False))
            ' An update for A arriving with no status is expected to take A's row off the grid.
            WaitFor(Function() Row(frm, "A") Is Nothing)

            frm.ForceDatabaseUpdateMenuItem.PerformClick()
            ' Checked without waiting: the menu item has to call UpdateStationList before
            ' PerformClick returns.
            Assert.That(service.Reloads, [Is].EqualTo(1))
            Report(frm, ServiceControllerStatus.Stopped)
            ' The SQL label follows the Core status, not GetDatabaseStatus: once stopped it reads
            ' "Down".
            Assert.That({frm.HostServiceStatus.Text, frm.SqlDatabaseStatus.Text}, [Is].EqualTo({"CabineTRACK Core: Stopped", "SQL: Down"}))
            ' The Core running again: its new client replaces the old one.
            Report(frm, ServiceControllerStatus.Running)
            ' Exactly one established connection shows that the old client was closed rather than
            ' left open beside the new one.
            Assert.That(CoreConnections(), [Is].EqualTo(1))
        Finally
            frm.Close()
            host.Close()
        End Try
    End Sub

    <Test>
    Public Sub TheWindowStateIsSavedAndRestored()
        Dim frm = ShowMain()
        ' Closing the form is expected to save these bounds and both check states, and a new
        ' frmMain to restore them.
        frm.Bounds = New Rectangle(40, 50, 640, 420)
        frm.KeepWindowOnTopCheck.Checked = True
        frm.MinimizeToSysTrayCheck.Checked = True
        frm.Close()
        frm = ShowMain()
        Try
            Assert.That(frm.Bounds, [Is].EqualTo(New Rectangle(40, 50, 640, 420)))
            ' TopMost has to follow KeepWindowOnTopCheck after the restore.
            Assert.That(frm.TopMost AndAlso frm.KeepWindowOnTopCheck.Checked AndAlso frm.MinimizeToSysTrayCheck.Checked)
        Finally
            ' Both checks are cleared before Close so that the saved settings leave later tests
            ' without a topmost or tray window.
            frm.KeepWindowOnTopCheck.Checked = False
            frm.MinimizeToSysTrayCheck.Checked = False
            frm.Close()
        End Try
    End Sub

    ''' <summary>Tools > Options, with this password typed in and OK pressed.</summary>
    Private Shared Sub SaveOptions(frm As frmMain, password As String)
        ' The Options dialog is modal, so PerformClick blocks. A Forms Timer still ticks inside
        ' the dialog's message loop and fills in the password from there.
        Dim filler As New Timer With {.Interval = 100}
        AddHandler filler.Tick, Sub()
                                    Dim dlg = Application.OpenForms.OfType(Of frmOptions)().FirstOrDefault()
                                    ' Keeps trying on each tick until the dialog is open. Pressing
                                    ' OK closes it and lets PerformClick return.
                                    If dlg IsNot Nothing Then dlg.PasswordBox.Text = password : dlg.OkButton.PerformClick()
                                End Sub
        filler.Start()
        frm.MnuToolsOptions.PerformClick()
        filler.Dispose()
    End Sub

    <Test>
    Public Sub OptionsWithAWrongThenTheRightPasswordKeepsOneCoreConnectionAndEachStationOnce()
        ' The database has to answer for the password check to succeed or fail.
        SqlStandIn.Start()
        Dim service As New TestCoreService
        service.Stations.AddRange({Station("A", "10.0.0.1", False), Station("B", "10.0.0.2", False)})
        Dim host = OpenCore(service)
        Dim frm = ShowMain()
        Try
            Report(frm, ServiceControllerStatus.Running)
            ' The failed connection loads the service monitor again, which reports the Core running.
            SaveOptions(frm, "wrong")
            Assert.That(DBManager.GetInstance().ConnectToDatabase(), [Is].False)
            ' After a failed connection the UI is expected to have dropped its Core client
            ' entirely.
            Assert.That(CoreConnections(), [Is].EqualTo(0))
            Report(frm, ServiceControllerStatus.Running)
            SaveOptions(frm, "cabinetrack")
            Assert.That(DBManager.GetInstance().ConnectToDatabase())

            ' Every client ever registered is called, because ones the UI has closed throw. Only a
            ' live client can add C, and a duplicate client would add it twice.
            For Each callback In service.Callbacks
                Try
                    callback.OnStationAdded(Station("C", "10.0.0.3", False))
                Catch ex As Exception ' a client that the UI closed
                End Try
            Next
            WaitFor(Function() Row(frm, "C") IsNot Nothing)
            ' Gives any late duplicate delivery time to reach the grid before the rows are
            ' counted.
            Threading.Thread.Sleep(300)
            Application.DoEvents()
            ' EquivalentTo ignores order but not duplicates, so each station must appear exactly
            ' once.
            Assert.That(frm.StationStatusGrid.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(0).Value)), [Is].EquivalentTo({"A", "B", "C"}))
            Assert.That(CoreConnections(), [Is].EqualTo(1))
        Finally
            ' Restores the password that works against the database, so later tests can still
            ' connect.
            CabineTRACK_UI.My.Settings.DbLoginPassword = "cabinetrack"
            frm.Close()
            host.Close()
        End Try
    End Sub

    <Test>
    Public Sub DoubleClickingAStationsAddressOpensItsPage()
        ' The browser executable writes the address it was given to this file. Deleting the file
        ' first means WaitFor only sees this test's run, and File.Delete does not throw when the
        ' file is absent.
        Dim log = IO.Path.Combine(IO.Path.GetTempPath(), "iexplore.log")
        IO.File.Delete(log)
        ' The browser stand-in is copied beside the tests; Mono looks for it in the working folder.
        IO.Directory.SetCurrentDirectory(TestContext.CurrentContext.TestDirectory)
        Dim frm = ShowMain()
        Dim doubleClick = Sub(index As Integer)
                              ' Makes the address cell current, just as a real double click would
                              ' before the handler runs.
                              frm.StationStatusGrid.CurrentCell = frm.StationStatusGrid.Rows(index).Cells(2)
                              GetType(frmMain).GetMethod("dataGridViewStationStatus_CellDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).
                                  Invoke(frm, {frm.StationStatusGrid, New DataGridViewCellEventArgs(2, index)})
                          End Sub
        Try
            ' Rows are added straight into the grid as name, serial and address, so no Core is
            ' needed here.
            frm.StationStatusGrid.Rows.Add("A", "SN-A", "10.0.0.9")
            ' A row with no address opens nothing.
            frm.StationStatusGrid.Rows.Add("B", "SN-B")
            ' Row B is double-clicked first, so the log's only content is expected to be A's
            ' address with "/" appended.
            doubleClick(1)
            doubleClick(0)
            WaitFor(Function() IO.File.Exists(log))
            Assert.That(IO.File.ReadAllText(log).Trim(), [Is].EqualTo("10.0.0.9/"))
        Finally
            frm.Close()
        End Try
    End Sub

End Class
