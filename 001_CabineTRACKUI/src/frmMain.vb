' Window that shows whether the CabineTRACK_Core Windows service is running, whether its SQL and
' ODBC databases are open, and one grid row per station. A ServiceMonitor watches the service, and
' each time it reports Running a new CabineTRACKCoreClient is created. The form draws that
' client's current database and station lists, then follows its StationEvent and
' DatabaseStateChanged events to keep the grid and status bar current. Every callback from these
' background sources is re-posted to the UI thread with BeginInvoke before any control is touched.
' Grid rows are found by station name in column 0, except reader status changes, which are matched
' by IP address in column 2.
Imports CabineTRACKCoreLibrary.CabineTRACKCoreClient
Imports System.ServiceProcess
Imports System.Text.RegularExpressions
Imports CabineTRACKCoreLibrary

Public Class frmMain

    ''' <summary>
    ''' Service name passed to the ServiceMonitor, and also the only serviceName that the
    ''' StatusChanged handler acts on.
    ''' </summary>
    Const CABINETRACK_CORE_SERVICE_NAME_CONST As String = "CabineTRACK_Core"

    Dim m_CabineTRACKCoreServiceMonitor As NorthernApex.Utility.ServiceMonitor
    Dim m_CabineTRACKClientServiceMonitor As NorthernApex.Utility.ServiceMonitor

    ''' <summary>
    ''' Read from settings when the field is initialised, before the constructor body runs, so the
    ''' setter's equality guard sees the saved value from the start.
    ''' </summary>
    Private m_MinimizeToSysTray As Boolean = My.Settings.MinimizeToSysTray

    ''' <summary>
    ''' Created in Load, after RestoreWindowState has run, so the MinimizeToSysTray setter must
    ''' tolerate it still being Nothing.
    ''' </summary>
    Private m_MinToSysTrayMgr As MinToSysTrayMgr

    ''' <summary>
    ''' Taken from DBManager.GetInstance each time the monitor is loaded and closed by
    ''' CloseServiceMonitor. It is used by the Options menu to test the database connection.
    ''' </summary>
    Private m_DBManager As DBManager
    Private m_lstCachedStationMasters As List(Of StationMaster)
    ''' <summary>
    ''' Nothing while the Core service is not known to be running. Code that calls it checks IsNot
    ''' Nothing first, and CloseCoreClient resets it to Nothing.
    ''' </summary>
    Private m_CabineTRACKCoreClient As CabineTRACKCoreLibrary.CabineTRACKCoreClient

    ''' <summary>
    ''' Matches one dotted quad whose four parts are each 0 to 255. It has no anchors, so callers
    ''' add ^ and $ for a whole-string match.
    ''' </summary>
    Private Const IP_ADDRESS_PATTERN_CONST As String = "(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)\.(25[0-5]|2[0-4][0-9]|[01]?[0-9][0-9]?)"


    Public Sub New()

        InitializeComponent()

        ' Applied here so TopMost holds before the first show. RestoreWindowState sets it again in
        ' Load, where the setter's equality check makes that a no-op.
        Me.KeepWindowOnTop = My.Settings.KeepWindowOnTop

    End Sub

    ''' <summary>
    ''' The order matters. Settings are restored first, then the tray checkbox is synced, then the
    ''' tray manager is built, and only then does the service monitor start raising status events.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        RestoreWindowState()
        ' RestoreWindowState assigns the same value the field already holds, so the setter returns
        ' early without touching the checkbox. This line is what brings the checkbox in line with
        ' the setting.
        Me.MinimizeToSysTrayCheck.Checked = m_MinimizeToSysTray
        m_MinToSysTrayMgr = New MinToSysTrayMgr(Me)
        ' The setter skipped the manager because it was still Nothing then, so the current flag is
        ' pushed into it here.
        m_MinToSysTrayMgr.m_MinimizeToSysTray = m_MinimizeToSysTray
        LoadServiceMonitor()

    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)

        MyBase.OnFormClosing(e)

    End Sub

    ''' <summary>
    ''' Settings are saved before the monitor and client are torn down, so the saved state does not
    ''' depend on those shutdowns succeeding.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)

        MyBase.OnFormClosed(e)

        SaveWindowState()

        CloseServiceMonitor()

    End Sub

    Protected Property KeepWindowOnTop() As Boolean
        Get
            Return Me.TopMost

        End Get
        Set(ByVal Value As Boolean)
            ' Setting the checkbox raises CheckedChanged, which calls this setter again. This
            ' early return stops that loop.
            If Value = Me.TopMost Then Return

            Me.TopMost = Value
            Me.KeepWindowOnTopCheck.Checked = Me.TopMost
        End Set
    End Property


    Protected Property MinimizeToSysTray() As Boolean
        Get
            Return m_MinimizeToSysTray

        End Get
        Set(ByVal Value As Boolean)
            ' The same guard as KeepWindowOnTop: the checkbox update below calls back into this
            ' setter through CheckedChanged.
            If Value = m_MinimizeToSysTray Then Return

            m_MinimizeToSysTray = Value
            ' Before Load creates the manager only the field changes. Load then copies the field
            ' into the manager.
            If m_MinToSysTrayMgr IsNot Nothing Then m_MinToSysTrayMgr.m_MinimizeToSysTray = m_MinimizeToSysTray

            Me.MinimizeToSysTrayCheck.Checked = Me.MinimizeToSysTray

        End Set
    End Property


    Private Sub mnuFileExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuFileExit.Click

        Me.Close()

    End Sub

    Private Sub mnuToolsEditStations_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuToolsEditStations.Click

        Dim frmStationEditor As New frmEditStations()
        Dim lstStationInfo As List(Of StationInfo)
        Dim stnInfo As StationInfo

        Try
            Dim result As DialogResult = frmStationEditor.ShowDialog()

            If frmStationEditor.IsDirty Then
                ' Apply the saved station order to the grid...
                OrderStationRows()
            End If

            ' Make sure that changes in station name and serial number make it to the UI.
            If frmStationEditor.IsDirty AndAlso m_CabineTRACKCoreClient IsNot Nothing Then

                ' The Core reads the station table again; what changed also arrives as its callbacks.
                m_CabineTRACKCoreClient.UpdateStationList()
                lstStationInfo = m_CabineTRACKCoreClient.GetStationInfo()

                ' Update UI 
                For Each stnInfo In lstStationInfo
                    UpdateDataGridView(stnInfo)
                Next
            End If

        Finally
            ' Runs whether or not the dialog or the refresh threw, so the modal form's resources
            ' are released on every path.
            If frmStationEditor IsNot Nothing Then
                frmStationEditor.Dispose()
            End If
        End Try

    End Sub

    Private Sub mnuToolsOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuToolsOptions.Click

        Dim frmOptionsDlg As New frmOptions()

        Try
            Dim result As DialogResult = frmOptionsDlg.ShowDialog()

            ' On a failed connection the service monitor is loaded again. That replaces the
            ' monitor, the Core client and m_DBManager, and resets every status label to down
            ' until new events arrive.
            If Not m_DBManager.ConnectToDatabase() Then
                LoadServiceMonitor()
            End If

        Finally
            If frmOptionsDlg IsNot Nothing Then
                frmOptionsDlg.Dispose()
            End If
        End Try

    End Sub

    Private Sub mnuHelpAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MnuHelpAbout.Click

        frmAbout.ShowAboutDialog()

    End Sub

    Private Sub chkKeepWindowOnTop_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KeepWindowOnTopCheck.CheckedChanged

        KeepWindowOnTop = Me.KeepWindowOnTopCheck.Checked

    End Sub

    Private Sub chkMinimizeToSysTray_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MinimizeToSysTrayCheck.CheckedChanged

        MinimizeToSysTray = Me.MinimizeToSysTrayCheck.Checked

    End Sub

    Private Sub ForceDatabaseUpdateToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ForceDatabaseUpdateMenuItem.Click

        ' Asks the Core to reload its station list from the database.
        If m_CabineTRACKCoreClient IsNot Nothing Then m_CabineTRACKCoreClient.UpdateStationList()

    End Sub


#Region "Station Event Handlers"

    ''' <summary>
    ''' Raised by the Core client, usually on a background thread. When called off the UI thread, it
    ''' re-queues itself with the same two arguments through BeginInvoke and returns at once, so the
    ''' dispatch below only ever runs on the UI thread.
    ''' </summary>
    Private Sub m_CabineTRACKClientService_StationEventInvoke(ByVal eEventType As CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType, ByVal stnInfo As CabineTRACKCoreLibrary.StationInfo)

        Try

            If Me.InvokeRequired Then

                Dim delg As New CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventDelegate(AddressOf m_CabineTRACKClientService_StationEventInvoke)

                Me.BeginInvoke(delg, New Object() {eEventType, stnInfo})

            Else

                ' Response events change only the online, enabled, running and reader cells.
                ' Updated and Added events rewrite the whole row. Deleted removes the row matched
                ' by name and does nothing if no row matches.
                Select Case eEventType

                    Case CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType.StationAdded

                        Const METHOD_NAME_CONST As String = "UpdateDataGridView"

                        m_Logger.Log(NorthernApex.Logger.LogLevel.Information, METHOD_NAME_CONST, stnInfo.StnMaster.ToString())
                        ' A station that the list read after a reload already shows is not added twice.
                        UpdateDataGridView(stnInfo)

                    Case CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType.StationResponse
                        UpdateStationOnlineStatus(stnInfo)

                    Case CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType.StationUpdated
                        UpdateDataGridView(stnInfo)

                    Case CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType.StationDeleted
                        RemoveDataGridViewRow(stnInfo)

                    ' Reader changes are matched by IP address, not name, and leave the online
                    ' cell in column 4 unchanged.
                    Case CabineTRACKCoreLibrary.CabineTRACKCoreClient.StationEventType.ReaderStatusChange
                        UpdateStationReaderStatus(stnInfo)

                End Select

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Called both by the client's DatabaseStateChanged event and directly from the service status
    ''' handler for the initial list. A Database value other than "ODBC" or "SQL" changes nothing.
    ''' </summary>
    Private Sub m_CabineTRACKClientService_DatabaseStateChangedInvoke(ByVal cDatabaseStatus As CabineTRACKCoreLibrary.DatabaseStatus)

        Try

            If Me.InvokeRequired Then
                Dim delg As New CabineTRACKCoreLibrary.CabineTRACKCoreClient.DatabaseStateChangedDelegate(AddressOf m_CabineTRACKClientService_DatabaseStateChangedInvoke)
                Me.BeginInvoke(delg, New Object() {cDatabaseStatus})
            Else

                Select Case cDatabaseStatus.Database

                    Case "ODBC"
                        StatusBarTextSetOpenClosed(Me.OdbcDatabaseStatus, COMMON_TEXT.ODBC, cDatabaseStatus.IsOpen)

                    Case "SQL"
                        StatusBarTextSetOpenClosed(Me.SqlDatabaseStatus, COMMON_TEXT.SQL, cDatabaseStatus.IsOpen)

                End Select

            End If
        Catch ex As Exception
        End Try

    End Sub

#End Region

#Region "ServiceMonitor"

    ''' <summary>
    ''' Also called from the Options menu after a failed connection test, so it must work when a
    ''' monitor, client and DB manager already exist.
    ''' </summary>
    Private Sub LoadServiceMonitor()

        ' A monitor and Core client loaded before are closed, so that they are replaced, not doubled.
        CloseServiceMonitor()

        ' Pending window messages, including calls already queued with BeginInvoke, are processed
        ' here before the labels are reset and the new monitor is created.
        Application.DoEvents()

        m_Logger.Log(NorthernApex.Logger.LogLevel.Debug)

        Me.ToolTip.IsBalloon = True
        Me.ToolTip.ToolTipIcon = ToolTipIcon.Warning
        Me.ToolTip.ToolTipTitle = ""

        m_DBManager = DBManager.GetInstance()

        ' Every label shows Down or Stopped until the new monitor reports Running and the client
        ' supplies real states.
        StatusBarTextSetOpenClosed(Me.SqlDatabaseStatus, COMMON_TEXT.SQL, False)
        StatusBarTextSetOpenClosed(Me.OdbcDatabaseStatus, COMMON_TEXT.ODBC, False)
        StatusBarTextSetState(Me.HostServiceStatus, COMMON_TEXT.CABINETRACK_CORE, False)

        m_CabineTRACKCoreServiceMonitor = New NorthernApex.Utility.ServiceMonitor(CABINETRACK_CORE_SERVICE_NAME_CONST)
        ' The handler is attached before Start, so any status change the monitor raises from Start
        ' already reaches the form.
        AddHandler m_CabineTRACKCoreServiceMonitor.StatusChanged, AddressOf m_CabineTRACKCoreServiceMonitor_StatusChanged
        m_CabineTRACKCoreServiceMonitor.Start()

    End Sub

    ''' <summary>
    ''' Teardown order is client, then monitor, then database manager. Each step checks for Nothing,
    ''' so this can run before anything was created, as on the first LoadServiceMonitor call.
    ''' </summary>
    Private Sub CloseServiceMonitor()

        CloseCoreClient()

        If m_CabineTRACKCoreServiceMonitor IsNot Nothing Then
            m_CabineTRACKCoreServiceMonitor.Stop()
        End If

        m_Logger.Log(NorthernApex.Logger.LogLevel.Debug)

        If m_DBManager IsNot Nothing Then
            m_DBManager.Close()
        End If

        Application.DoEvents()

    End Sub

    Private Sub CloseCoreClient()

        If m_CabineTRACKCoreClient IsNot Nothing Then

            ' The handlers are detached before Close, so events from the old client no longer
            ' reach this form once it is being shut down.
            RemoveHandler m_CabineTRACKCoreClient.StationEvent, AddressOf m_CabineTRACKClientService_StationEventInvoke
            RemoveHandler m_CabineTRACKCoreClient.DatabaseStateChanged, AddressOf m_CabineTRACKClientService_DatabaseStateChangedInvoke
            m_CabineTRACKCoreClient.Close()
            ' Cleared so that the IsNot Nothing checks in the menu handlers see no client until
            ' the service runs again.
            m_CabineTRACKCoreClient = Nothing

        End If

    End Sub


    Private Sub m_CabineTRACKCoreServiceMonitor_StatusChanged(ByVal serviceName As String, ByVal status As System.ServiceProcess.ServiceControllerStatus)

        Dim lstCachedDatabases As List(Of DatabaseStatus)
        Dim lstStationInfo As List(Of StationInfo)
        Dim dbStatus As DatabaseStatus
        Dim stnInfo As StationInfo

        ' Marshals the monitor's callback to the UI thread with the same arguments, exactly like
        ' the station event handler.
        If Me.InvokeRequired Then

            Dim delg As New NorthernApex.Utility.ServiceMonitor.StatusChangedDelegate(AddressOf m_CabineTRACKCoreServiceMonitor_StatusChanged)

            Me.BeginInvoke(delg, New Object() {serviceName, status})

        Else

            Select Case serviceName

                Case CABINETRACK_CORE_SERVICE_NAME_CONST

                    ' Any status other than Running, including pending and paused states, is shown
                    ' as stopped with both databases down. The existing client is left in place
                    ' until the next Running report replaces it.
                    If status = ServiceControllerStatus.Running Then

                        StatusBarTextSetState(Me.HostServiceStatus, COMMON_TEXT.CABINETRACK_CORE, True)

                        ' The client of a Core that has restarted is closed, so that it is replaced, not kept.
                        CloseCoreClient()
                        m_CabineTRACKCoreClient = New CabineTRACKCoreLibrary.CabineTRACKCoreClient()

                        ' Update database information to the UI...
                        lstCachedDatabases = m_CabineTRACKCoreClient.GetDatabaseStatus()
                        ' Each cached status goes through the event handler, so the initial state
                        ' and later changes draw the labels the same way.
                        If lstCachedDatabases IsNot Nothing Then
                            For Each dbStatus In lstCachedDatabases
                                m_CabineTRACKClientService_DatabaseStateChangedInvoke(dbStatus)
                            Next
                        End If

                        ' Handle client events from the CabineTRACK core service.
                        AddHandler m_CabineTRACKCoreClient.StationEvent, AddressOf m_CabineTRACKClientService_StationEventInvoke
                        AddHandler m_CabineTRACKCoreClient.DatabaseStateChanged, AddressOf m_CabineTRACKClientService_DatabaseStateChangedInvoke

                        ' Get and display stations information to the UI.
                        lstStationInfo = m_CabineTRACKCoreClient.GetStationInfo()
                        ' Stations already in the grid are updated in place by name, and unknown
                        ' ones are appended, so a service restart does not duplicate rows.
                        For Each stnInfo In lstStationInfo
                            UpdateDataGridView(stnInfo)
                        Next

                    Else

                        StatusBarTextSetState(Me.HostServiceStatus, COMMON_TEXT.CABINETRACK_CORE, False)

                        StatusBarTextSetOpenClosed(Me.SqlDatabaseStatus, COMMON_TEXT.SQL, False)
                        StatusBarTextSetOpenClosed(Me.OdbcDatabaseStatus, COMMON_TEXT.ODBC, False)

                    End If
            End Select
        End If

    End Sub

#End Region

#Region "DataGridView Functions"

    Private Sub dgvStationStatus_CellClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles StationStatusGrid.CellClick

    End Sub

    ''' <summary>
    ''' Double-clicking an IP address cell opens that address in a browser. The CurrentCell read
    ''' below is the cell just double-clicked.
    ''' </summary>
    Private Sub dataGridViewStationStatus_CellDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles StationStatusGrid.CellDoubleClick

        If e.ColumnIndex = 2 Then

            Dim strIPAddress As String = Convert.ToString(StationStatusGrid.CurrentCell.Value)

            If Regex.IsMatch(strIPAddress, "^" & IP_ADDRESS_PATTERN_CONST & "$") Then
                Process.Start("iexplore.exe", strIPAddress & "/")
            End If

        End If

    End Sub

#End Region

#Region "Station Data Grid View Methods"

    ''' <summary>
    ''' Linear search that returns the first row whose column 2 text equals the address exactly, or
    ''' Nothing. No trimming is done, unlike DetermineDataGridViewRowIndex.
    ''' </summary>
    Private Function GetStationRowByIPAddress(ByVal strIPAddress As String) As DataGridViewRow

        ' Iterate through all rows
        For Each row As DataGridViewRow In StationStatusGrid.Rows
            If CStr(row.Cells(2).Value) = strIPAddress Then
                Return row
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Linear search on column 0. Station name is the key for adding, updating, removing and
    ''' ordering rows, so two rows with the same name would leave the second one unreachable.
    ''' </summary>
    Private Function GetStationRow(ByVal strStationName As String) As DataGridViewRow

        ' Iterate through all rows
        For Each row As DataGridViewRow In StationStatusGrid.Rows
            If CStr(row.Cells(0).Value) = strStationName Then
                Return row
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Upsert by station name: an existing row is rewritten in place, otherwise a new row is added
    ''' and the configured order is applied.
    ''' </summary>
    Private Sub UpdateDataGridView(ByVal stnInfo As StationInfo)

        Dim drRow As DataGridViewRow

        drRow = GetStationRow(stnInfo.StationName)

        If drRow IsNot Nothing Then
            UpdateStationInfoDetails(drRow, stnInfo)
        Else
            AddDataGridViewRow(stnInfo)
        End If

    End Sub

    Private Sub AddDataGridViewRow(ByVal stnInfo As StationInfo)

        Dim drRow As New DataGridViewRow()

        ' CreateCells gives the detached row one cell per grid column, so the Cells(0) to Cells(7)
        ' indexes used while filling it exist before the row joins the grid.
        drRow.CreateCells(StationStatusGrid)
        Me.SuspendLayout()
        UpdateStationInfoDetails(drRow, stnInfo)
        StationStatusGrid.Rows.Add(drRow)
        ' Add appends the row at the bottom, so a station missing from StationOrder stays below
        ' the ordered ones, and a listed one moves into place.
        OrderStationRows()
        Me.ResumeLayout()

    End Sub

    Private Sub RemoveDataGridViewRow(ByVal stnInfo As StationInfo)

        Dim drRow As DataGridViewRow = GetStationRow(stnInfo.StationName)

        If drRow IsNot Nothing Then
            Me.StationStatusGrid.Rows.Remove(drRow)
        End If

    End Sub

    Private Sub UpdateStationOnlineStatus(ByVal stnInfo As StationInfo)

        Dim drRow As DataGridViewRow = GetStationRow(stnInfo.StationName)

        If drRow IsNot Nothing Then
            ' Offline stations get their enabled, running and reader cells blanked, so stale green
            ' or red states from an earlier response are not left showing.
            SetDataGridViewCellFromIpStatus(drRow, stnInfo.IsOnline)
            If stnInfo.IsOnline Then
                SetDataGridViewCellFromState(drRow, stnInfo.StnStatus)
            Else
                ClearStationStatusCells(drRow)
            End If
        End If

    End Sub

    Private Sub UpdateStationReaderStatus(ByVal stnInfo As StationInfo)

        Dim drRow As DataGridViewRow = GetStationRowByIPAddress(stnInfo.IPAddress)

        If drRow IsNot Nothing Then
            UpdateStationInfoMaster(drRow, stnInfo.StnMaster)
            SetDataGridViewCellFromState(drRow, stnInfo.StnStatus)
        End If

    End Sub

    ''' <summary>
    ''' Returns the index of the first row whose trimmed column 2 text equals the trimmed address,
    ''' or NOT_SET_CONST when no row matches.
    ''' </summary>
    Private Function DetermineDataGridViewRowIndex(ByVal strIPAddress As String) As Integer

        For nCtr As Integer = 0 To StationStatusGrid.Rows.Count - 1

            If Trim(CStr(StationStatusGrid.Rows(nCtr).Cells(2).Value)) = Trim(strIPAddress) Then

                Return nCtr

            End If
        Next

        Return NOT_SET_CONST

    End Function

    ''' <summary>
    ''' Full refresh of one row: identity columns 0 to 3 from the master, column 4 from the online
    ''' flag, and columns 5 to 7 from the status only when the station is online.
    ''' </summary>
    Private Sub UpdateStationInfoDetails(ByVal drRow As DataGridViewRow, ByVal stnInfo As StationInfo)

        UpdateStationInfoMaster(drRow, stnInfo.StnMaster)

        SetDataGridViewCellFromIpStatus(drRow, stnInfo.IsOnline)
        If stnInfo.IsOnline Then
            SetDataGridViewCellFromState(drRow, stnInfo.StnStatus)
        Else
            ClearStationStatusCells(drRow)
        End If

    End Sub

    Private Sub UpdateStationInfoMaster(ByVal drRow As DataGridViewRow, ByVal stationMaster As StationMaster)

        ' A Nothing master leaves columns 0 to 3 and the Tag unchanged, so callers can pass a
        ' partial StationInfo.
        If stationMaster Is Nothing Then Return

        Const METHOD_NAME_CONST As String = "UpdateStationInfoMaster"

        m_Logger.Log(NorthernApex.Logger.LogLevel.Debug, METHOD_NAME_CONST, stationMaster.ToString())

        Me.SuspendLayout()

        ' The Tag holds the name as well as column 0. The lookups in this form read only the cell.
        drRow.Tag = stationMaster.Name
        drRow.Cells(0).Value = stationMaster.Name
        drRow.Cells(1).Value = stationMaster.SerialNumber
        drRow.Cells(2).Value = stationMaster.IPAddress
        drRow.Cells(3).Value = stationMaster.StationNumber

        m_Logger.Log(NorthernApex.Logger.LogLevel.Debug, "Station number: {0}", CStr(drRow.Cells(3).Value))

        Me.ResumeLayout()

    End Sub

    Private Sub SetDataGridViewCellFromIpStatus(ByVal drRow As DataGridViewRow, ByVal bIsOnline As Boolean)

        Me.SuspendLayout()

        ' Set ip address status
        If bIsOnline Then
            SetDataGridViewCellAndBackColor(drRow.Cells(4), ONLINE_TEXT, Color.Black, Color.LightGreen)
        Else
            SetDataGridViewCellAndBackColor(drRow.Cells(4), OFFLINE_TEXT, Color.White, Color.Red)
        End If

        Me.ResumeLayout()

    End Sub

    Private Sub SetDataGridViewCellFromState(ByVal drRow As DataGridViewRow, ByVal stationStatus As StationStatus)

        Me.SuspendLayout()

        ' A missing status is drawn as a new StationStatus with its default flags instead of
        ' failing on a Nothing reference.
        If stationStatus Is Nothing Then stationStatus = New CabineTRACKCoreLibrary.StationStatus()

        ' Set station enabled status
        If stationStatus.IsEnabled Then
            SetDataGridViewCellAndBackColor(drRow.Cells(5), ENABLED_TEXT, Color.Black, Color.LightGreen)
        Else
            SetDataGridViewCellAndBackColor(drRow.Cells(5), DISABLED_TEXT, Color.White, Color.Red)
        End If

        ' Set station running status
        If stationStatus.IsRunning Then
            SetDataGridViewCellAndBackColor(drRow.Cells(6), STARTED_TEXT, Color.Black, Color.LightGreen)
        Else
            SetDataGridViewCellAndBackColor(drRow.Cells(6), STOPPED_TEXT, Color.White, Color.Red)
        End If

        ' Set reader status
        If stationStatus.ReaderIsOnLine Then
            SetDataGridViewCellAndBackColor(drRow.Cells(7), ONLINE_TEXT, Color.Black, Color.LightGreen)
        Else
            SetDataGridViewCellAndBackColor(drRow.Cells(7), OFFLINE_TEXT, Color.White, Color.Red)
        End If

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Blank black-on-white cells show that the state is unknown, which is different from the red
    ''' Disabled, Stopped or Offline values.
    ''' </summary>
    Private Sub ClearStationStatusCells(ByVal drRow As DataGridViewRow)

        Me.SuspendLayout()

        SetDataGridViewCellAndBackColor(drRow.Cells(5), Nothing, Color.Black, Color.White)
        SetDataGridViewCellAndBackColor(drRow.Cells(6), Nothing, Color.Black, Color.White)
        SetDataGridViewCellAndBackColor(drRow.Cells(7), Nothing, Color.Black, Color.White)

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' StationOrder is a comma-separated list of station names, and empty entries are dropped.
    ''' Listed stations move to the top in list order, while unlisted rows keep their relative order
    ''' below them. For example, rows A, B, C with order "C,A" become C, A, B. A name with no row
    ''' is skipped and does not use up an insert position.
    ''' </summary>
    Private Sub OrderStationRows()

        Me.SuspendLayout()

        Dim strStationOrder As String = My.Settings.StationOrder
        Dim nInsertIndex As Integer
        Dim lstStationOrder As List(Of String)
        Dim drRow As DataGridViewRow
        Dim nCtr As Integer
        Dim strStation As String

        lstStationOrder = New List(Of String)(strStationOrder.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
        nInsertIndex = 0

        For nCtr = 0 To lstStationOrder.Count - 1
            strStation = lstStationOrder(nCtr)
            drRow = GetStationRow(strStation)
            If drRow IsNot Nothing Then
                ' The row must leave the collection before it can be inserted again, so it is
                ' removed first and then placed at the next free top position.
                StationStatusGrid.Rows.Remove(drRow)
                ' A name listed twice moves its row a second time. For example, rows A, B, C with
                ' order "A,A" end as B, A, C. Names are not trimmed, so "C, A" looks up " A" and
                ' skips it.
                StationStatusGrid.Rows.Insert(nInsertIndex, drRow)
                nInsertIndex += 1
            End If
        Next

        StationStatusGrid.Refresh()

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' These are per-cell style values, so they override the column defaults and stay until the
    ''' same cell is written again.
    ''' </summary>
    Private Shared Sub SetDataGridViewCellAndBackColor(ByVal dgvCell As DataGridViewCell, ByVal strText As String, ByVal foreColor As Color, ByVal backColor As Color)

        dgvCell.Value = strText
        dgvCell.Style.ForeColor = foreColor
        dgvCell.Style.BackColor = backColor

    End Sub

#End Region

#Region "Status Bar Methods"

    ''' <summary>
    ''' Used for the database labels. Down adds a tooltip naming the database, and Up clears it.
    ''' Refresh repaints at once, since this also runs during load and after DoEvents.
    ''' </summary>
    Private Sub StatusBarTextSetOpenClosed(ByVal sblStatusText As ToolStripStatusLabel, ByVal strName As String, ByVal bIsOpen As Boolean)

        Me.SuspendLayout()

        If bIsOpen Then
            sblStatusText.Text = strName & ": Up"
            sblStatusText.ForeColor = Color.Black
            sblStatusText.BackColor = Color.LightGreen
            sblStatusText.ToolTipText = Nothing
            sblStatusText.Visible = True
        Else
            sblStatusText.Text = strName & ": Down"
            sblStatusText.ForeColor = Color.White
            sblStatusText.BackColor = Color.Red
            sblStatusText.ToolTipText = "The connection to the " & strName & " database is not available."
            sblStatusText.Visible = True
        End If

        Me.ResumeLayout()
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Used for the service label. The Stopped branch does not set ToolTipText, so the label keeps
    ''' whatever tooltip it had before.
    ''' </summary>
    Private Sub StatusBarTextSetState(ByVal sblStatusText As ToolStripStatusLabel, ByVal strName As String, ByVal bIsRunning As Boolean)

        Me.SuspendLayout()

        If bIsRunning Then
            sblStatusText.Text = strName & ": Running"
            sblStatusText.ForeColor = Color.Black
            sblStatusText.BackColor = Color.LightGreen
            sblStatusText.ToolTipText = Nothing
            sblStatusText.Visible = True
        Else
            sblStatusText.Text = strName & ": Stopped"
            sblStatusText.ForeColor = Color.White
            sblStatusText.BackColor = Color.Red
            sblStatusText.Visible = True
        End If

        Me.ResumeLayout()
        Me.Refresh()

    End Sub

#End Region

#Region "Save Window State Methods"

    Protected Sub SaveWindowState()

        If (Me.WindowState = FormWindowState.Maximized) Then

            ' Save the RestoreBounds bounds of the form. The RestoreBounds
            ' is a rectangle that represents what the bounds of the window would be if the
            ' windows state was restored.
            My.Settings.WindowBounds = Me.RestoreBounds
        Else
            ' Save the bounds of the form...
            My.Settings.WindowBounds = Me.Bounds
        End If

        ' These values are persisted with Save and read back by RestoreWindowState on the next
        ' start.
        My.Settings.WindowState = Me.WindowState
        My.Settings.KeepWindowOnTop = Me.KeepWindowOnTop
        My.Settings.MinimizeToSysTray = Me.MinimizeToSysTray
        My.Settings.Save()

    End Sub

    Protected Sub RestoreWindowState()

        Dim rectBounds As Rectangle = My.Settings.WindowBounds

        ' An empty rectangle means no bounds were saved yet, so the designer's size and position
        ' are kept.
        If Not rectBounds.IsEmpty Then
            Me.Bounds = My.Settings.WindowBounds
        End If

        ' The bounds are set before the state, so a window restored as maximized returns to the
        ' saved normal bounds when un-maximized.
        Me.WindowState = My.Settings.WindowState
        Me.KeepWindowOnTop = My.Settings.KeepWindowOnTop
        Me.MinimizeToSysTray = My.Settings.MinimizeToSysTray

    End Sub

#End Region

End Class
