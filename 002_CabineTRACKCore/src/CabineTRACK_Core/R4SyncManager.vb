' Runs a background worker that drains queued transactions from a shared data object, one per
' pass. ThreadMain first calls InitManager, which gets the shared instance, checks both
' connections and subscribes to two events. It then loops: it waits for the ODBC check to pass,
' counts pending records, loads one transaction, dispatches it by state to one of four Process
' methods that set a message or activity time, and writes it back. Between passes it blocks on
' mStopEvent or PauseHandle, and the event handlers set mStopEvent to end a wait early. A
' signalled PauseHandle ends the loop, and ShutdownManager then detaches the handlers.
Imports RenleTro.Logger
Imports RenleTro.Threading

Namespace CabineTRACK_Core
    Public Class R4SyncManager : Inherits ThreadManager

        ''' <summary>
        ''' The loop sleeps this long while the ODBC check fails or nothing is queued; 5 gives a
        ''' WaitAny timeout of 5 * 1000 = 5000 ms.
        ''' </summary>
        Private Const WAIT_SECONDS As Integer = 5

#Region "Declarations"
        ''' <summary>
        ''' Manual-reset, so once a handler sets it, WaitAny returns at once until it is reset. The
        ''' loop resets it only in the not-initialized and empty-queue branches.
        ''' </summary>
        Private mStopEvent As System.Threading.ManualResetEvent = New System.Threading.ManualResetEvent(False)

        Protected mCabineTRACKData As CabineTRACKData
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
            Dim nLastRcvd As Integer = -1

            ' Declared outside the loop, so it carries across passes. It is passed to
            ' LoadTransaction and then tested for Nothing before dispatch.
            Dim CurrentTransaction As CabineTRACKData.LookupCriteria = Nothing
            ' Set by the Process methods; when True, the retry count is not raised.
            Dim SkipTransaction As Boolean = False
            ' Waiting on both handles means a signalled pause cuts the wait short, and the next
            ' pass sees it at the top of the loop.
            Dim WaitPeriods() As System.Threading.WaitHandle = New System.Threading.WaitHandle() {mStopEvent, PauseHandle}
            Dim bStop As Boolean = False
            ' Every branch that reaches WaitAny first overwrites this with 0 or 5000.
            Dim nWaitTimeout As Integer = System.Threading.Timeout.Infinite

            ' A Static local keeps its value per instance across calls, so once the check
            ' succeeds, a later ThreadMain on the same object skips it.
            Static bInitialized As Boolean = False

            InitManager()
            ThreadReady(Me)

            Do
                ' A zero timeout polls without blocking; a signalled PauseHandle ends the loop
                ' rather than pausing it.
                If PauseHandle.WaitOne(0, True) Then
                    bStop = True
                Else

                    If bInitialized = False Then

                        ' Clears any earlier wake-up so a stale signal does not cut the 5 second
                        ' retry wait short.
                        mStopEvent.Reset()
                        ' Retried on each pass until it returns True; then a timeout of 0 moves
                        ' straight on to processing.
                        bInitialized = mCabineTRACKData.CheckOdbcConnection()
                        If bInitialized = False Then
                            nWaitTimeout = WAIT_SECONDS * 1000
                        Else
                            nWaitTimeout = 0
                        End If

                    Else

                        nLastRcvd = mCabineTRACKData.CountRecords()
                        ' With records pending, the timeout is 0, so the queue drains one
                        ' transaction per pass without sleeping.
                        If nLastRcvd > 0 Then

                            nWaitTimeout = 0

                            mCabineTRACKData.LoadTransaction(CurrentTransaction)

                            If CurrentTransaction IsNot Nothing Then
                                ' A transaction at 89 tries is processed once more and reaches 90;
                                ' on its next load it takes the Else branch.
                                If CurrentTransaction._retryCount < 90 Then
                                    ' A state that matches none of the cases falls through to the
                                    ' write-back without a Process call.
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

                                    If SkipTransaction = False Then
                                        CurrentTransaction._retryCount += 1
                                    End If

                                    ' The transaction is written back whether or not the step
                                    ' worked, carrying either the message in _clientAddress or the
                                    ' new _lastActivityAt.
                                    mCabineTRACKData.InsertTransaction(CurrentTransaction)
                                Else
                                    ' Past the limit, the transaction is not processed: it is
                                    ' stamped, marked with _isLoggedOn False and written back.
                                    CurrentTransaction._lastActivityAt = Now
                                    CurrentTransaction._isLoggedOn = False
                                    mCabineTRACKData.InsertTransaction(CurrentTransaction)
                                End If
                            End If

                        Else
                            ' The queue is empty, so the wake-up is cleared and
                            ' OnTransactionLogged can end the 5 second wait when new work arrives.
                            mStopEvent.Reset()
                            nWaitTimeout = WAIT_SECONDS * 1000
                        End If

                    End If

                    ' Returns on timeout or when either handle is signalled; the result is unused
                    ' because the top of the loop rechecks PauseHandle.
                    System.Threading.WaitHandle.WaitAny(WaitPeriods, nWaitTimeout)
                End If

            Loop Until bStop

            ShutdownManager()
            ThreadDone(Me)
        End Sub

        ''' <summary>
        ''' Handles the A step: bC from TryLoadTransaction decides whether the step applies, and if
        ''' it does, the audit record is fetched and inserted. On failure, the message goes into
        ''' _clientAddress; on success, only _lastActivityAt changes.
        ''' </summary>
        Private Sub ProcessCleaningSteps1(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim sMessage As String = ""
            Dim bC As Boolean = True

            ' Reset here so a value left over from an earlier transaction does not block the retry
            ' increment in ThreadMain.
            SkipTransaction = False

            If mCabineTRACKData.TryLoadTransaction(CIPTransactionLogged, bC, sMessage, SkipTransaction) Then
                If bC Then

                    Dim dataRecord As CabineTRACKData.AuditRecord = Nothing

                    ' The result is judged by whether dataRecord was filled, not by what TryGetRecord returns.
                    mCabineTRACKData.TryGetRecord(CIPTransactionLogged, dataRecord)
                    If dataRecord IsNot Nothing Then
                        If mCabineTRACKData.TryInsertRecord(dataRecord, sMessage, SkipTransaction) Then
                            CIPTransactionLogged._lastActivityAt = Now
                        Else
                            CIPTransactionLogged._clientAddress = sMessage
                        End If
                    Else
                        CIPTransactionLogged._clientAddress = "Unable to read the audit record."
                    End If
                Else
                    ' When bC is False, the step is treated as done: it is stamped and given a
                    ' fixed note.
                    CIPTransactionLogged._lastActivityAt = Now
                    CIPTransactionLogged._clientAddress = "Transaction skipped."
                End If

            Else
                CIPTransactionLogged._clientAddress = sMessage
            End If

        End Sub

        ''' <summary>
        ''' Handles the B step: fetches the audit record and updates it. Unlike the A step, it
        ''' trusts TryGetRecord's result and reports a missing record separately.
        ''' </summary>
        Private Sub ProcessCleaningSteps2(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.AuditRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            If mCabineTRACKData.TryGetRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If mCabineTRACKData.TryUpdateRecord(dataRecord, sMessage, SkipTransaction) Then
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

        ''' <summary>
        ''' Handles a chamber transition: loads a cabinet record and saves it. Both read failures
        ''' leave the same message.
        ''' </summary>
        Private Sub ProcessChamberTransition(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.CabinetRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            If mCabineTRACKData.TryLoadRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If mCabineTRACKData.SaveRecord(dataRecord, sMessage, SkipTransaction) Then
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

        ''' <summary>
        ''' Handles a flipper event: loads a page record and runs it through TryExecuteTransaction.
        ''' Failures set _clientAddress as the other steps do.
        ''' </summary>
        Private Sub ProcessFlipperEvent(ByRef CIPTransactionLogged As CabineTRACKData.LookupCriteria, ByRef SkipTransaction As Boolean)

            Dim dataRecord As CabineTRACKData.PageRecord
            Dim sMessage As String = ""

            SkipTransaction = False

            dataRecord = Nothing

            If mCabineTRACKData.TryLoadRecord(CIPTransactionLogged, dataRecord) Then
                If dataRecord IsNot Nothing Then
                    If mCabineTRACKData.TryExecuteTransaction(dataRecord, sMessage, SkipTransaction) Then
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
            mCabineTRACKData = CabineTRACKData.GetInstance()

            ' The results of both checks are discarded here; ThreadMain repeats the ODBC check
            ' until it succeeds.
            mCabineTRACKData.CheckSqlConnection()

            mCabineTRACKData.CheckOdbcConnection()

            AddHandler CabineTRACKData.OdbcConnectionStateChange, AddressOf OnOdbcConnectionStateChanged

            AddHandler CabineTRACKData.R4SyncTransactionLogged, AddressOf OnTransactionLogged
            Log(LogLevel.Info, "CIP After CIP Transaction Change Handler Added.")

        End Sub

        Protected Sub ShutdownManager()

            Log(LogLevel.Info, "CIP Stop Monitor Closing our DB connections before shutdown.")
            RemoveHandler CabineTRACKData.OdbcConnectionStateChange, AddressOf OnOdbcConnectionStateChanged
            RemoveHandler CabineTRACKData.R4SyncTransactionLogged, AddressOf OnTransactionLogged
            ' ThreadMain uses mCabineTRACKData on every pass, so the thread must be stopped before this
            ' runs.
            mCabineTRACKData = Nothing

        End Sub

        ' One of the DB Connections changed. We may need to do something
        ' Like re-establish a connection etc.
        Private Sub OnOdbcConnectionStateChanged(ConState As ConnectionState, sErrorMsg As String)

            ' Only a change to Open is ignored; any other state wakes the loop early.
            If (ConState = ConnectionState.Open) Then
            Else
                mStopEvent.Set()
            End If

        End Sub

        Private Sub OnTransactionLogged(ByVal oParam As Object)

            ' Wakes the loop so a newly logged transaction is handled without waiting out the 5
            ' second timeout.
            mStopEvent.Set()

        End Sub

#End Region

    End Class
End Namespace
