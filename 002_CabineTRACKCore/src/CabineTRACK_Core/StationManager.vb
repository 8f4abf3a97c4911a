' Keeps an in-memory list of stations loaded from the database and tracks each station's online,
' enabled, running and reader status, raising events when stations are added, modified, removed or
' change state. A worker thread first polls IsCoreThreadShutdown once a second until it reports
' True or a shutdown is requested. It then loops on three signals: a request to reload the list, a
' 45-second timer tick that triggers the idle-station check, and the shutdown request. Client
' notifications from CabineTRACKData arrive through the handlers at the bottom, find the station
' by serial number, and update it; if the serial number is unknown, they signal a list reload
' instead. Access to the station list is serialized by locking the list object itself.
Imports CabineTRACKCoreLibrary
Imports RenleTro.Logger

Namespace CabineTRACK_Core
''' <summary>
''' Runs on its own thread through ThreadManager; ThreadMain is the thread body, and ShutdownManager
''' followed by ThreadShutdown must be its last steps.
''' </summary>
Public Class StationManager
    Inherits RenleTro.Threading.ThreadManager

    Public Sub New()
        MyBase.New
    End Sub

    ''' <summary>
    ''' Every event passes the affected StationInfo. Some events are raised while the station list
    ''' lock is held, so handlers run under that lock on either the manager thread or a
    ''' CabineTRACKData callback thread.
    ''' </summary>
    Public Delegate Sub StationConnectionStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationStatusChangedDelegate(ByVal StnInfo As StationInfo)
    Public Delegate Sub StationUpdateDelegate(ByVal StnInfo As StationInfo)

    Public Event StationAdded As StationUpdateDelegate
    Public Event StationModified As StationUpdateDelegate
    Public Event StationRemoved As StationUpdateDelegate
    Public Event StationConnectionStatusChanged As StationConnectionStatusChangedDelegate
    Public Event StationStatusChanged As StationStatusChangedDelegate

    Private Const cUpdateStationListTimeout As Integer = 50000
    ''' <summary>
    ''' Used both as the timer interval and as the idle cutoff, so a station counts as idle once its
    ''' last transmission is 45 s or more in the past.
    ''' </summary>
    Private Const cCheckForIdleStationsTimeout As Integer = 45000      ' 45 seconds

    Protected mShutdownInProgress As Boolean
    Protected mDBMgr As DBManager
    Private mAppCfg As HostConfig
    ''' <summary>
    ''' Guarded by SyncLock on this list. Entries are matched by IP address during reloads and by
    ''' serial number for client notifications.
    ''' </summary>
    Protected mStnInfoList As New List(Of StationInfo)
    ''' <summary>
    ''' Manual-reset events stay set until ThreadMain resets them, so several Set calls before the
    ''' thread wakes collapse into a single pass.
    ''' </summary>
    Protected mUpdateStationList As New System.Threading.ManualResetEvent(False)
    Protected mCheckForIdleStationsEvent As New System.Threading.ManualResetEvent(False)
    Protected mCheckForIdleStationsTimer As System.Timers.Timer

    ''' <summary>
    ''' Builds a new list holding the same StationInfo objects, so adding to or removing from the
    ''' result does not change the manager's list, but edits to an entry are shared.
    ''' </summary>
    Public Function GetStationList() As List(Of StationInfo)
        GetStationList = New List(Of StationInfo)
        GetStationList.AddRange(Me.mStnInfoList)
    End Function

    ''' <summary>
    ''' Only signals the worker thread; the reload happens later, in ResetAllStations on that
    ''' thread.
    ''' </summary>
    Public Sub UpdateStationList()
        Me.mUpdateStationList.Set()
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "CabineTRACK Core Station Manager"
        End Get
    End Property

    Protected Overrides Sub ThreadMain()
        Dim Shutdown As Boolean = False
        Dim ShutdownReported As Boolean = False
        Me.InitManager()

        ' Wait for all of the other core managers to shutdown (or time out)
        While Not ShutdownReported And Not Shutdown
            ShutdownReported = Me.IsCoreThreadShutdown
            If Not ShutdownReported Then
                ' A shutdown request during this wait sets Shutdown, so the main loop below is
                ' skipped and the thread goes straight to ShutdownManager.
                If Me.ThreadShutdownRequestedEvent.WaitOne(1000, True) Then
                    Shutdown = True
                End If
            End If
        End While

        ' Used only to block in WaitAny until any of the three is set; the loop then re-polls them
        ' in a fixed priority order.
        Dim waitHandles As System.Threading.WaitHandle() = {Me.mUpdateStationList, Me.mCheckForIdleStationsEvent, Me.ThreadShutdownRequestedEvent}

        While Not Shutdown
            ' Polling with a zero timeout gives list reloads priority over idle checks, and idle
            ' checks priority over shutdown. Each event is reset before its work runs, so a Set
            ' that arrives during the work is not lost and causes another pass.
            If Me.mUpdateStationList.WaitOne(0, False) Then
                ' Explicit request to update the list of stations
                Me.mUpdateStationList.Reset()
                Me.ResetAllStations()
            ElseIf Me.mCheckForIdleStationsEvent.WaitOne(0, False) Then
                ' Check for Idle stations because it's been 'Check for Idle Stations Timeout' (45 second default)
                Me.mCheckForIdleStationsEvent.Reset()
                Me.CheckForIdleStations()
            Else
                If Me.ThreadShutdownRequestedEvent.WaitOne(0, False) Then
                    Shutdown = True
                    Exit While
                End If
                ' The index returned by WaitAny is ignored because the next iteration re-polls
                ' every event in priority order.
                System.Threading.WaitHandle.WaitAny(waitHandles)
            End If
        End While

        ' This is the last thing the service manager thread should
        ' do.  Call this when the manager shutdown is complete and
        ' before the thread exits.
        Me.ShutdownManager()
        Me.ThreadShutdown()
    End Sub

    ''' <summary>
    ''' The client handlers and the idle timer are attached only after the station list has loaded,
    ''' so notifications never see an unpopulated list. Returns False when loading fails, in which
    ''' case nothing is attached.
    ''' </summary>
    Protected Function InitManager() As Boolean
        InitManager = True

        ' Create a new DB Manager instance locally
        mDBMgr = New DBManager
        cLogger.Log(LogLevel.ALERT, "Core Station Manager started Init......")
        If Me.InitializeAllStations() = False Then
            mDBMgr = Nothing
            InitManager = False
        Else
            AddHandler CabineTRACKData.ClientStatusUpdated, AddressOf OnClientStatusUpdated
            AddHandler CabineTRACKData.ClientTransactionReceived, AddressOf OnClientTransactionReceived
            AddHandler CabineTRACKData.ClientConnectionChange, AddressOf OnClientConnectionChange
            AddHandler CabineTRACKData.ClientStationNumberChange, AddressOf OnClientStationNumberChange
            AddHandler CabineTRACKData.UnAuthorizedClientConnect, AddressOf OnUnAuthorizedClientConnect

            ' Setup a timer specifically to check for idle stations
            Me.mCheckForIdleStationsTimer = New System.Timers.Timer(cCheckForIdleStationsTimeout)
            ' AutoReset makes the timer fire every 45 s on a thread-pool thread until it is
            ' disposed in ShutdownManager.
            Me.mCheckForIdleStationsTimer.AutoReset = True
            Me.mCheckForIdleStationsTimer.Enabled = True
            AddHandler Me.mCheckForIdleStationsTimer.Elapsed, AddressOf OnCheckForIdleStationsTimerElapsed
            InitManager = True
        End If

    End Function

    ''' <summary>
    ''' Detaches the client handlers and stops the timer before emptying the list, so no callback
    ''' can modify stations while they are being removed.
    ''' </summary>
    Protected Sub ShutdownManager()
        Me.mShutdownInProgress = True
        RemoveHandler CabineTRACKData.ClientStatusUpdated, AddressOf OnClientStatusUpdated
        RemoveHandler CabineTRACKData.ClientTransactionReceived, AddressOf OnClientTransactionReceived
        RemoveHandler CabineTRACKData.ClientConnectionChange, AddressOf OnClientConnectionChange
        RemoveHandler CabineTRACKData.ClientStationNumberChange, AddressOf OnClientStationNumberChange
        RemoveHandler CabineTRACKData.UnAuthorizedClientConnect, AddressOf OnUnAuthorizedClientConnect
        If Me.mCheckForIdleStationsTimer IsNot Nothing Then Me.mCheckForIdleStationsTimer.Dispose()
        ' CloseAllStations only logs each station; RemoveAllStations then raises StationRemoved
        ' for every entry.
        Me.CloseAllStations()  ' Close all existing stations
        Me.RemoveAllStations()
        cLogger.Log(LogLevel.ALERT, "Core Station Manager exiting......")
        mDBMgr = Nothing
    End Sub

    ''' <summary>
    ''' Connects to the database and replaces the whole list with its stations, raising StationAdded
    ''' for each one. Returns False if the database has no stations or any step throws; an empty
    ''' station table therefore makes InitManager fail.
    ''' </summary>
    Protected Function InitializeAllStations() As Boolean

        InitializeAllStations = True

        Try

            mDBMgr.Connect()

            ' Get a list of all stations in the DB
            Dim StnMasters As List(Of StationMaster) = mDBMgr.GetStationList
            If StnMasters.Count > 0 Then
                ' Add the stations
                SyncLock Me.mStnInfoList
                    Me.mStnInfoList.Clear()
                    For Each Stn As StationMaster In StnMasters
                        Dim StnInfo As New StationInfo(Stn)
                        Me.mStnInfoList.Add(StnInfo)
                        RaiseEvent StationAdded(StnInfo)
                    Next
                End SyncLock
                InitializeAllStations = True
                Exit Function
            End If

            InitializeAllStations = False

        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.InitializeAllStations: Exception: {0}", ex)
            InitializeAllStations = False
        End Try

    End Function

    Protected Sub ResetAllStations()

        Try

            ' Get a list of all Station Masters
            SyncLock Me.mStnInfoList
                ' The database read happens inside the lock, so the list cannot change between the
                ' read and the comparison.
                Dim DBStns As List(Of StationMaster) = mDBMgr.GetStationList
                Dim RemovedStns As New List(Of StationInfo)

                ' First pass through the *current* list of stations and update them or mark them for removal
                For Each Stn As StationInfo In Me.mStnInfoList
                    Dim Found As Boolean = False
                    For Each T As StationMaster In DBStns
                        If String.Compare(T.IPAddress, Stn.StnMaster.IPAddress, True) = 0 Then
                            ' Relies on the StationMaster inequality operator; only Name and
                            ' StationNumber are copied across, and the existing StnMaster object
                            ' is kept.
                            If T <> Stn.StnMaster Then
                                ' The station information has changed so update the current station object
                                Stn.StnMaster.Name = T.Name
                                Stn.StnMaster.StationNumber = T.StationNumber
                                RaiseEvent StationModified(Stn)
                            End If
                            Found = True
                            Exit For
                        End If
                    Next
                    If Not Found Then
                        ' Stations to remove are collected first, because removing from the list
                        ' while For Each enumerates it would throw.
                        RemovedStns.Add(Stn)
                    End If
                Next

                ' Remove any stations that have been removed from the DB
                For Each Stn As StationInfo In RemovedStns
                    Me.mStnInfoList.Remove(Stn)
                    RaiseEvent StationRemoved(Stn)
                Next

                ' Look for any new stations in the DB to add. (N^2)
                For Each Stn As StationMaster In DBStns
                    Dim Found As Boolean = False
                    For Each T As StationInfo In Me.mStnInfoList
                        If String.Compare(Stn.IPAddress, T.StnMaster.IPAddress, True) = 0 Then
                            Found = True
                            Exit For
                        End If
                    Next
                    If Not Found Then
                        Dim StnInfo As New StationInfo(Stn)
                        Me.mStnInfoList.Add(StnInfo)
                        RaiseEvent StationAdded(StnInfo)
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.ResetAllStations: Exception: {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Only writes a debug log line per station; connections and other resources are left as they
    ''' are.
    ''' </summary>
    Protected Sub CloseAllStations()
        Try
            SyncLock Me.mStnInfoList
                For Each S As StationInfo In Me.mStnInfoList
                    cLogger.Log(LogLevel.DEBUG, "Closing Station #{0}", S.StnMaster.Name)
                Next
            End SyncLock
        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.CloseAllStations: Exception: {0}", ex)
        End Try
    End Sub

    Protected Sub RemoveAllStations()

        SyncLock Me.mStnInfoList
            ' Removes from the front until the list is empty. StationRemoved is raised before each
            ' entry is taken out, so handlers see the station while it is still in the list.
            While Me.mStnInfoList.Count > 0
                RaiseEvent StationRemoved(Me.mStnInfoList(0))
                Me.mStnInfoList.RemoveAt(0)
            End While
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns the first entry whose serial number matches without regard to case, or Nothing when
    ''' none matches or an exception occurs. Returning inside SyncLock still releases the lock.
    ''' </summary>
    Protected Function LookupStationBySerialNumber(ByVal SerialNumber As String) As StationInfo

        Try

            SyncLock Me.mStnInfoList
                For Each I As StationInfo In Me.mStnInfoList
                    If String.Compare(I.StnMaster.SerialNumber, SerialNumber, True) = 0 Then
                        Return I
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.LookupStationBySerialNumber: Exception: {0}", ex)
        End Try

        Return Nothing

    End Function

    Protected Function LookupStationByIPAddress(ByVal IPAdrs As String) As StationInfo
        Try
            Try
                ' Converts the address to IPAddress's canonical text, so "0:0:0:0:0:0:0:1" becomes
                ' "::1". Unparsable input becomes the text of IPAddress.None, so it only matches a
                ' station stored with that address. Stored addresses are compared as they are, so
                ' they must already be in canonical form to match.
                IPAdrs = System.Net.IPAddress.Parse(IPAdrs).ToString
            Catch ex As Exception
                IPAdrs = System.Net.IPAddress.None.ToString
            End Try

            SyncLock Me.mStnInfoList
                For Each I As StationInfo In Me.mStnInfoList
                    If String.Compare(I.StnMaster.IPAddress, IPAdrs, True) = 0 Then
                        Return I
                    End If
                Next
            End SyncLock
        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.LookupStationByIPAddress: Exception: {0}", ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies a computed status change to the matching station: it stores NewStatus, logs each
    ''' changed flag, and then raises events. One event can raise both StationStatusChanged and
    ''' StationConnectionStatusChanged. Nothing happens if the serial number is unknown.
    ''' </summary>
    Protected Sub OnStationStatusEvent(ByVal StnStatusEvent As CabineTRACKCoreLibrary.StationStatusEvent)

        If StnStatusEvent Is Nothing Then Exit Sub  ' Just so we don't have to check for Nothing in every If... below

        Try

            Dim StnInfo As StationInfo = Me.LookupStationBySerialNumber(StnStatusEvent.StnMaster.SerialNumber)

            If Not StnInfo Is Nothing Then
                ' Replaces the status object with the event's NewStatus instance rather than
                ' copying values into the existing one.
                StnInfo.StnStatus = StnStatusEvent.NewStatus

                ' Log the status event
                Me.LogStationStatusEvent(StnStatusEvent)

                ' Raise specific update events
                If StnStatusEvent.IsEnabledChanged Or StnStatusEvent.IsRunningChanged Or StnStatusEvent.ReaderOnLineChanged Then
                    RaiseEvent StationStatusChanged(StnInfo)
                End If

                ' Now check to see if the IsOnline status has changed
                If StnStatusEvent.IsOnLineChanged Then
                    RaiseEvent StationConnectionStatusChanged(StnInfo)
                End If
            End If

        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.OnStationStatusEvent: Exception: {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Marks every online station as offline when its LastTxTime is at or before the UTC cutoff; a
    ''' station whose last transmission was exactly 45 s ago qualifies. SendReadSiteMaster is called
    ''' with the station's IP address. The offline status then goes through OnStationStatusUpdate,
    ''' so it is logged as a lost connection and raises StationConnectionStatusChanged like any
    ''' other change.
    ''' </summary>
    Protected Sub CheckForIdleStations()

        Try

            ' Get the current time.
            Dim nowTime As Date = Date.UtcNow
            ' Get the cutoff time as current time - idle timeout
            Dim cursorDate As Date = nowTime.AddMilliseconds(-cCheckForIdleStationsTimeout)

            ' The nested lookup in OnStationStatusEvent takes this same lock again; Monitor locks
            ' are re-entrant on one thread, so this does not block.
            SyncLock Me.mStnInfoList
                For Each stnInfo As StationInfo In Me.mStnInfoList
                    If stnInfo.IsOnLine Then
                        If stnInfo.LastTxTime.CompareTo(cursorDate) <= 0 Then
                            mDBMgr.SendReadSiteMaster(stnInfo.IPAddress)
                            ' Turn off the online flag and allow the main core manager to reconnect
                            Dim newStnStatus As StationStatus = New CabineTRACKCoreLibrary.StationStatus
                            ' Copies the current status so that only IsOnLine differs, which makes
                            ' the change detection report just an online change.
                            newStnStatus.CopyValuesFrom(stnInfo.StnStatus)
                            newStnStatus.IsOnLine = False
                            Me.OnStationStatusUpdate(stnInfo, newStnStatus)
                        End If
                    End If
                Next
            End SyncLock

        Catch ex As Exception
            cLogger.Log(LogLevel.SEVERE, "StationManager.ResetAllStations: Exception: {0}", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Writes one ALERT line per changed flag, in the order online, enabled, running, reader; flags
    ''' that did not change are not logged.
    ''' </summary>
    Protected Sub LogStationStatusEvent(ByVal StnStatusEvent As StationStatusEvent)

        Dim msg As String

        ' Now check to see if the IsOnline status has changed
        If StnStatusEvent.IsOnLineChanged Then
            If StnStatusEvent.NewStatus.IsOnLine Then
                msg = String.Format("Connection established to {0}", StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format("Lost connection to {0}", StnStatusEvent.StnMaster.Name)
            End If
            cLogger.Log(LogLevel.ALERT, msg)
        End If

        ' Check the Is Enabled status
        If StnStatusEvent.IsEnabledChanged Then

            If StnStatusEvent.NewStatus.IsEnabled Then
                msg = String.Format("Station {0} enabled.", StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format("Station {0} disabled.", StnStatusEvent.StnMaster.Name)
            End If
            cLogger.Log(LogLevel.ALERT, msg)

        End If

        ' Check the Is Running status
        If StnStatusEvent.IsRunningChanged Then

            If StnStatusEvent.NewStatus.IsRunning Then
                msg = String.Format("Station {0} is running.", StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format("Station {0} has stopped.", StnStatusEvent.StnMaster.Name)
            End If
            cLogger.Log(LogLevel.ALERT, msg)

        End If

        ' Check the reader online status
        If StnStatusEvent.ReaderOnLineChanged Then

            If StnStatusEvent.NewStatus.ReaderIsOnLine Then
                msg = String.Format("Station {0} reader is online.", StnStatusEvent.StnMaster.Name)
            Else
                msg = String.Format("Station {0} reader is offline.", StnStatusEvent.StnMaster.Name)
            End If
            cLogger.Log(LogLevel.ALERT, msg)

        End If

    End Sub

    ''' <summary>
    ''' The change event must be created from the old status before the new values are copied in;
    ''' reversing these steps would compare the new status with itself and no change would ever be
    ''' reported. A Nothing status is ignored.
    ''' </summary>
    Protected Sub OnStationStatusUpdate(ByVal StnInfo As StationInfo, ByVal NewStnStatus As StationStatus)

        If NewStnStatus Is Nothing Then Exit Sub  ' Just so we don't have to check for Nothing in every If... below

        Dim StnStatusEvent As StationStatusEvent = StationStatusEvent.CreateStatusEvent(StnInfo.StnMaster, StnInfo.StnStatus, NewStnStatus)

        ' Copy the new status to the station info
        StnInfo.StnStatus.CopyValuesFrom(NewStnStatus)

        ' Only process the status event if something has changed
        If StnStatusEvent.HasStatusChanged Then
            Me.OnStationStatusEvent(StnStatusEvent)
        End If

    End Sub

    ''' <summary>
    ''' Called by CabineTRACKData on its own thread. It replaces the station's StnMaster with the
    ''' incoming one, passes "Scanner offline" to ClearMsg, and applies the new status. An unknown
    ''' serial number triggers a reload in case the station was added to the database.
    ''' </summary>
    Private Sub OnClientStatusUpdated(ByVal StnMaster As StationMaster, ByVal StnStatus As StationStatus)

        Dim StnInfo As StationInfo = Me.LookupStationBySerialNumber(StnMaster.SerialNumber)

        If Not StnInfo Is Nothing Then
            StnInfo.StnMaster = StnMaster
            StnInfo.ClearMsg("Scanner offline")
            ' Raise an event to update the UI or any listeners
            Me.OnStationStatusUpdate(StnInfo, StnStatus)
        Else
            Me.mUpdateStationList.Set()
        End If

    End Sub

    ''' <summary>
    ''' Replaces StnMaster and passes the transaction text to ClearMsg. It does not touch the status
    ''' object and raises no event.
    ''' </summary>
    Private Sub OnClientTransactionReceived(ByVal StnMaster As StationMaster, ByVal TxData As String)

        Dim StnInfo As StationInfo = Me.LookupStationBySerialNumber(StnMaster.SerialNumber)

        If Not StnInfo Is Nothing Then
            ' Log receipt of the active transaction in the station info's status object
            StnInfo.ClearMsg(TxData)
            StnInfo.StnMaster = StnMaster
        Else
            Me.mUpdateStationList.Set()
        End If

    End Sub

    ''' <summary>
    ''' Sets IsOnLine directly instead of going through OnStationStatusUpdate, so no log line is
    ''' written and StationConnectionStatusChanged is raised even when the flag already had that
    ''' value. Connecting calls PurgeMsgs, and disconnecting calls ClearMsgs.
    ''' </summary>
    Private Sub OnClientConnectionChange(ByVal StnMaster As StationMaster, ByVal IsConnected As Boolean)

        Dim StnInfo As StationInfo = Me.LookupStationBySerialNumber(StnMaster.SerialNumber)

        If Not StnInfo Is Nothing Then
            StnInfo.StnMaster = StnMaster
            If IsConnected Then
                StnInfo.PurgeMsgs()
                StnInfo.StnStatus.IsOnLine = True
                RaiseEvent StationConnectionStatusChanged(StnInfo)
            Else
                StnInfo.ClearMsgs()
                StnInfo.StnStatus.IsOnLine = False
                RaiseEvent StationConnectionStatusChanged(StnInfo)
            End If
        Else
            Me.mUpdateStationList.Set()
        End If

    End Sub

    ''' <summary>
    ''' Has an empty body, so unauthorized connections cause no change here.
    ''' </summary>
    Private Sub OnUnAuthorizedClientConnect(ByVal StnMaster As StationMaster)
    End Sub

    ''' <summary>
    ''' Runs on a timer thread and only sets the event, so the idle check itself runs on the manager
    ''' thread, one at a time with list reloads.
    ''' </summary>
    Private Sub OnCheckForIdleStationsTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)

        Me.mCheckForIdleStationsEvent.Set()   'Set the wait event to check for idle stations

    End Sub

    ''' <summary>
    ''' Replaces StnMaster, records the new station number through ClearMsg, and raises
    ''' StationModified. An unknown serial number triggers a list reload.
    ''' </summary>
    Private Sub OnClientStationNumberChange(ByVal StnMaster As StationMaster)

        Dim StnInfo As StationInfo = Me.LookupStationBySerialNumber(StnMaster.SerialNumber)

        If Not StnInfo Is Nothing Then
            StnInfo.StnMaster = StnMaster
            StnInfo.ClearMsg(String.Format("Station number changed to {0}.", StnMaster.StationNumber))
            RaiseEvent StationModified(StnInfo)
        Else
            Me.mUpdateStationList.Set()
        End If

    End Sub

End Class
End Namespace
