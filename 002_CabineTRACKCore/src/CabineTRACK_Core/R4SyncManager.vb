Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace CabineTRACK_Core
    Public Class R4SyncManager : Inherits ThreadManager

        ''' <summary>
        ''' Used both as the pause between connection attempts and as the idle poll when the queue
        ''' is empty; 5 seconds gives a WaitAny timeout of 5 * 1000 = 5000 ms.
        ''' </summary>
        Private Const WAIT_SECONDS As Integer = 5

#Region "Declarations"
        Private mStopEvent As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)

        Protected DbManager As CabineTRACKData
#End Region

#Region "Properties"
        Public Overrides ReadOnly Property Name As String
            Get
                Return "R4 Sync Thread"
            End Get
        End Property
#End Region

#Region "Events"
        Protected Overrides Sub ThreadMain()
            Dim z As Boolean
            Dim bz As Boolean
            Dim nSignaled As Integer
            Dim nLastRcvd As Integer = -1

            Dim CurrentTransaction As CabineTRACKData.LookupCriteria = Nothing
            Dim SkipTransaction As Boolean = False
            ' mStopEvent lets the connection and transaction events end a sleep early. When
            ' PauseHandle is signalled, the next pass leaves the loop.
            Dim WaitPeriods() As System.Threading.WaitHandle = New System.Threading.WaitHandle() {mStopEvent, PauseHandle}
            Dim bStop As Boolean = False
            Dim nWaitTimeout As Integer = System.Threading.Timeout.Infinite

            ' Static locals in an instance method live as long as this instance. A later run of
            ' ThreadMain on the same manager does not repeat the connection check once it has
            ' succeeded.
            Static zDateFound As DateTime = DateTime.MinValue
            Static bInitialized As Boolean = False

            InitManager()
            ThreadReady(Me)

            Do
                ' A zero timeout only tests the handle without blocking. Stopping is decided here
                ' at the top of each pass, never in the middle of a transaction.
                If PauseHandle.WaitOne(0, True) Then
                    bStop = True
                Else

                    If bInitialized = False Then

                        ' Cleared before the check so that an earlier signal does not cut short
                        ' the retry wait chosen below.
                        z = mStopEvent.Reset()
                        zDateFound = Now
                        bInitialized = DbManager.CheckOdbcConnection()
                        ' Until the ODBC connection is confirmed, it is retried every 5 seconds.
                        ' Once confirmed, a zero timeout starts work on the next pass at once.
                        If bInitialized = False Then
                            nWaitTimeout = WAIT_SECONDS * 1000
                        Else
                            nWaitTimeout = 0
                        End If

                    Else

                        nLastRcvd = DbManager.CountRecords()
                        ' While records are queued, the wait is zero. The queue drains one
                        ' transaction per pass, and the stop check still runs between
                        ' transactions.
                        If nLastRcvd > 0 Then

                            nWaitTimeout = 0

                            bz = DbManager.LoadTransaction(CurrentTransaction)

                            If CurrentTransaction IsNot Nothing Then
                                ' A transaction at 90 or more retries is not run again. It is
                                ' stamped, marked not logged on and written back.
                                If CurrentTransaction._retryCount < 90 Then
                                    Select Case CurrentTransaction._state
                                        Case CabineTRACKData.CIPTransactionTypeConstants.CIP_A_Step
                                            ProcessCleaningSteps1(CurrentTransaction, SkipTransaction)
                                        Case CabineTRACKData.CIPTransactionTypeConstants.CIP_B_Step
                                            ProcessCleaningSteps2(CurrentTransaction, SkipTransaction)
                                        Case CabineTRACKData.CIPTransactionTypeConstants.CIPChamberTransition
                                            ProcessChamberTransition(CurrentTransaction, SkipTransaction)
                                        Case CabineTRACKData.CIPTransactionTypeConstants.FlipperEvent
                                            ProcessFlipperEvent(CurrentTransaction, SkipTransaction)
                                    End Select

                                    ' The count is skipped only when the handler sets
                                    ' SkipTransaction. It also rises after a successful attempt,
                                    ' because the handler's outcome is not checked here.
                                    If SkipTransaction = False Then
                                        CurrentTransaction._retryCount += 1
                                    End If

                                    ' Written back after every attempt, whether it succeeded or
                                    ' failed. This keeps the retry count and the message in
                                    ' _clientAddress.
                                    bz = DbManager.InsertTransaction(CurrentTransaction)
                                Else
                                    CurrentTransaction._lastActivityAt = Now
                                    CurrentTransaction._isLoggedOn = False
                                    bz = DbManager.InsertTransaction(CurrentTransaction)
                                End If
                            End If

                        Else
                            ' An empty queue sleeps up to 5 seconds. A TransactionLogged event or
                            ' a dropped connection sets mStopEvent and wakes the loop sooner.
                            mStopEvent.Reset()
                            nWaitTimeout = WAIT_SECONDS * 1000
                        End If

                    End If

                    nSignaled = System.Threading.WaitHandle.WaitAny(WaitPeriods, nWaitTimeout)
                End If

            Loop Until bStop

            ShutdownManager()
            ThreadDone(Me)
        End Sub

        ''' <summary>
        ''' When bC comes back False, nothing is inserted and the transaction is stamped as skipped.
        ''' </summary>
        Private Sub ProcessCleaningSteps1(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim sMessage As String = ""
            Dim bC As Boolean = True

            SkipTransaction = False

            If DbManager.TryLoadTransaction(CIPTransactionLogged, bC, sMessage, SkipTransaction) Then
                If bC Then

                    Dim dataRecord As CabineTRACKData.AuditRecord = Nothing

                    ' The result is judged by whether dataRecord was filled, not by bFound.
                    Dim bFound As Boolean = DbManager.TryGetRecord(CIPTransactionLogged, dataRecord)
                    If dataRecord IsNot Nothing Then
                        If DbManager.TryInsertRecord(dataRecord, sMessage, SkipTransaction) Then
                            ' _lastActivityAt moves only on success. On failure the message goes
                            ' into _clientAddress instead.
                            CIPTransactionLogged._lastActivityAt = Now
                        Else
                            CIPTransactionLogged._clientAddress = sMessage
                        End If
                    Else
                        CIPTransactionLogged._clientAddress = "Unable to read the audit record."
                    End If
                Else
                    CIPTransactionLogged._lastActivityAt = Now
                    CIPTransactionLogged._clientAddress = "Transaction skipped."
                End If

            Else
                CIPTransactionLogged._clientAddress = sMessage
            End If

        End Sub

        Private Sub ProcessCleaningSteps2(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.AuditRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            ' A failed read and a missing record are reported with different messages.
            If DbManager.TryGetRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If DbManager.TryUpdateRecord(dataRecord, sMessage, SkipTransaction) Then
                        CIPTransactionLogged._lastActivityAt = Now
                    Else
                        CIPTransactionLogged._clientAddress = sMessage
                    End If
                Else
                    CIPTransactionLogged._clientAddress = "Audit record not found."
                End If
            Else
                CIPTransactionLogged._clientAddress = "Unable to read the audit record."
            End If

        End Sub

        Private Sub ProcessChamberTransition(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.CabinetRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            ' A failed load and an empty record both give the same message.
            If DbManager.TryLoadRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If DbManager.SaveRecord(dataRecord, sMessage, SkipTransaction) Then
                        CIPTransactionLogged._lastActivityAt = Now
                    Else
                        CIPTransactionLogged._clientAddress = sMessage
                    End If
                Else
                    CIPTransactionLogged._clientAddress = "Unable to read the cabinet record."
                End If
            Else
                CIPTransactionLogged._clientAddress = "Unable to read the cabinet record."
            End If

        End Sub

        Private Sub ProcessFlipperEvent(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.PageRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            If DbManager.TryLoadRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If DbManager.TryExecuteTransaction(dataRecord, sMessage, SkipTransaction) Then
                        CIPTransactionLogged._lastActivityAt = Now
                    Else
                        CIPTransactionLogged._clientAddress = sMessage
                    End If
                Else
                    CIPTransactionLogged._clientAddress = "Unable to read the page record."
                End If
            Else
                CIPTransactionLogged._clientAddress = "Unable to read the page record."
            End If

        End Sub

#End Region

#Region "Database Functionality"
        ''' <summary>
        ''' The events are shared by the type, so ShutdownManager removes the handlers again. Both
        ''' handlers only set mStopEvent, which wakes the worker loop.
        ''' </summary>
        Protected Sub InitManager()
            DbManager = CabineTRACKData.GetInstance()

            DbManager.CheckSqlConnection()

            DbManager.CheckOdbcConnection()

            AddHandler CabineTRACKData.OdbcConnectionStateChange, AddressOf shCIPOdbc_OnConnectionStateChanged

            AddHandler CabineTRACKData.R4SyncTransactionLogged, AddressOf shCIPResultsThread_Stopped
            Log(LogLevel.Info, "CIP After CIP Transaction Change Handler Added.")

        End Sub

        Protected Sub ShutdownManager()

            Log(LogLevel.Info, "CIP Stop Monitor Closing our DB connections before shutdown.")
            RemoveHandler CabineTRACKData.OdbcConnectionStateChange, AddressOf shCIPOdbc_OnConnectionStateChanged
            RemoveHandler CabineTRACKData.R4SyncTransactionLogged, AddressOf shCIPResultsThread_Stopped
            ' ThreadMain uses DbManager on every pass, so the thread must be stopped before this
            ' runs.
            DbManager = Nothing

        End Sub

        ' One of the DB Connections changed. We may need to do something
        ' Like re-establish a connection etc.
        Private Sub shCIPOdbc_OnConnectionStateChanged(ConState As ConnectionState, sErrorMsg As String)

            ' Any state other than Open wakes the loop so it re-evaluates without waiting out the
            ' timeout.
            If (ConState = ConnectionState.Open) Then
            Else
                mStopEvent.Set()
            End If

        End Sub

        Private Sub shCIPResultsThread_Stopped(ByVal oParam As Object)

            Dim bSet As Boolean = mStopEvent.Set()

        End Sub

#End Region

    End Class
End Namespace
