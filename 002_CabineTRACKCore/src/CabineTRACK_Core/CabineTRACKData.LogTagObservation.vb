' Records one tag-reader observation for an authenticated station and, on success, persists the
' changed daily record through a SQL transaction and then mirrors it over an ODBC client
' connection. The first phase resolves the station from the token, loads the daily record for the
' tag and edits it in memory according to the observation type, or builds an error reply. The
' second phase runs only while the reply still reports Success, sharing the edited record and the
' flipped flag with the first. Every path ends by stamping the reply with the current UTC time.
Option Explicit On

Imports System
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports System.ServiceModel
Imports CabineTRACKCoreLibrary
Imports RenleTro.CabineTRACK.Omega


Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

#Region "Interface Implementation"

    ''' <summary>
    ''' Returns either an error reply carrying the code and message of whichever check failed, or a
    ''' success reply built from the station's token and number once the SQL writes commit.
    ''' </summary>
    Public Function LogTagObservation(ByVal AuthToken As String, ByVal TagObs As RenleTro.CabineTRACK.Omega.TagObservation) As RenleTro.CabineTRACK.Omega.AuthenticationReply Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.LogTagObservation
        Dim mWatch As Stopwatch = Stopwatch.StartNew()
        Dim tClientAddress As String = GetClientIpAddress()
        ' bFlipped carries from the read phase to the write phase and decides whether the existing
        ' record is saved before re-insertion and whether an ODBC scan record is added.
        Dim LogTagObs_ReturnCode As RenleTro.CabineTRACK.Omega.AuthenticationReply, tDailyRecord As RenleTro.CabineTRACK.Omega.DailyRecord = Nothing, tStationMaster As CabineTRACKCoreLibrary.StationMaster = Nothing, bFlipped As Boolean = False
        LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply() : tDailyRecord = Nothing
        ' This first connection serves only the lookups and invalid-tag inserts; it is closed in
        ' the Finally before any writes begin on fresh connections.
        Dim tConnection As System.Data.SqlClient.SqlConnection = GetSQLConnection(CabineTRACKSQLInstance)
        Try
            If TestConnection(tConnection, "") = True Then
                tStationMaster = FindStationMaster(tConnection, AuthToken)
                ' A reader that fails this check gets the station master's own error code and
                ' message back, and nothing is read or written.
                If StationMaster.CheckBadReader(tStationMaster) = False Then
                    ' Raised as soon as the reader passes the check, before the daily record is
                    ' read or anything is written.
                    RaiseEvent ClientTransactionReceived(tStationMaster, "Tag observation saved.")

                    ' A station number of -1 on the observation is taken as unset and replaced by
                    ' the authenticated station's number, so later inserts carry a real station.
                    If TagObs.StationNumber = -1 Then TagObs.StationNumber = tStationMaster.StationNumber

                    ' The lookup uses the trimmed TID and fills tDailyRecord either with the
                    ' stored record or, on a false result, with an error code and message.
                    If Me.ReadDailyRecord(tConnection, Trim(TagObs.SerializedTID), tDailyRecord) = True Then

                        ' A new-tag entry always counts as flipped and overwrites station, date,
                        ' time and tag without comparing against what was stored.
                        If TagObs.ObsType = TagObservationType.EnterNewTag Then
                            bFlipped = True

                            tDailyRecord.StationNum = tStationMaster.StationNumber ' VerifyStationNumber
                            tDailyRecord.Scan_Date = TagObs.Timestamp ' VerifyScanDate
                            tDailyRecord.Scan_Time = TagObs.Timestamp.ToShortTimeString ' VerifyScanTime
                            tDailyRecord.tag_id = TagObs.SerializedTID ' VerifyRFIDTag
                        ElseIf tDailyRecord.tag_id <> TagObs.SerializedTID Then
                            ' A stored record for a different tag is logged as an invalid
                            ' observation and answered with TagScannedInvalidTime, so the write
                            ' phase is skipped.
                            Dim bInvalidTagSaved As Boolean = InsertTagObservationSql(tConnection, TagObs, InvalidTagReason.OutsideTimeWindow)

                            LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.TagScannedInvalidTime, "A vehicle which was parked at your station has left and returned without an invalid tag reader log.  The information has been recorded.")
                        Else
                            ' Flipped only when the stored scan is strictly earlier: a stored scan
                            ' at 08:00 and an observation at 09:15 on the same day gives a
                            ' negative CompareTo and True; equal timestamps give False.
                            bFlipped = tDailyRecord.Scan_Date.CompareTo(TagObs.Timestamp) < 0

                            tDailyRecord.StationNum = tStationMaster.StationNumber ' VerifyStationNumber
                            tDailyRecord.Scan_Date = TagObs.Timestamp ' VerifyScanDate
                            tDailyRecord.Scan_Time = TagObs.Timestamp.ToShortTimeString ' VerifyScanTime
                            ' Exit needs no field changes beyond the station, date and time set
                            ' above.
                            Select Case TagObs.ObsType
                                Case TagObservationType.Exit 'Exit
                                Case TagObservationType.EnterNewTag 'EnterNewVehicle
                                ' A visual indicator that trims to exactly "X" stays "X"; any
                                ' other value, such as "XS", is cleared, and the tag is detached
                                ' from the record.
                                Case TagObservationType.LotException
                                    If tDailyRecord.visualind.Trim() = "X" Then
                                        tDailyRecord.visualind = "X"
                                    Else
                                        tDailyRecord.visualind = ""
                                    End If
                                    tDailyRecord.tag_id = ""
                                Case TagObservationType.SweepEntered 'Sweep Tag scanned.
                                    ' The test runs on the trimmed value but appends to the stored
                                    ' one, so "X" becomes "XS" and a second sweep leaves it
                                    ' unchanged.
                                    If Not tDailyRecord.visualind.Trim().Contains("S") Then tDailyRecord.visualind &= "S"
                                Case TagObservationType.Enter
                                    ' Enter overwrites any existing indicator, including a sweep
                                    ' "S", with "X".
                                    tDailyRecord.visualind = "X"
                            End Select
                        End If
                    Else
                        ' Only the InTunnelTagExists error also logs the observation as a return
                        ' without using the tag reader; other read errors are just passed back.
                        If tDailyRecord.ErrCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.InTunnelTagExists Then
                            Dim bInvalidTagSaved As Boolean = InsertTagObservationSql(tConnection, TagObs, InvalidTagReason.ReturnWithoutUsingTagReader)
                        End If

                        ' The daily record's error code and message become the reply, which stops
                        ' the write phase unless that code equals Success.
                        LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(tDailyRecord.ErrCode, tDailyRecord.ErrMsg)
                    End If
                Else
                    LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(tStationMaster.ErrCode, tStationMaster.ErrMsg)
                End If
            Else
                ' An unreachable database is reported with DBIsNothing and the localized
                ' empty-database message.
                LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.DBIsNothing, CCL_Properties.Resources.Database_is_empty)
            End If
        Finally
            ' Closing here frees the read connection even when an exception leaves the Try early.
            If Not tConnection Is Nothing Then
                tConnection.Close()
            End If
        End Try
        ' Any error reply set above ends the method here apart from the time stamp.
        If LogTagObs_ReturnCode Is Nothing OrElse LogTagObs_ReturnCode.StatusCode = CInt(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.Success) = True Then
            Dim bVerifyRecordFeedback As Boolean = True
            ' Both branches open a fresh SQL connection and run their steps in one named
            ' transaction on a single command; the second branch also records the observation
            ' itself.
            Select Case TagObs.ObsType
                Case TagObservationType.Exit, TagObservationType.EnterNewTag
                    Dim tConnectionSql As System.Data.SqlClient.SqlConnection
                    tConnectionSql = GetSQLConnection(CabineTRACKSQLInstance)
                    Try
                        If TestConnection(tConnectionSql, "") = True Then
                            ' Every step below uses tCommand, so all of them commit or roll back
                            ' together.
                            Dim tTransaction As SqlTransaction = tConnectionSql.BeginTransaction("UpdateInsertDailyRecordTransactio")
                            Dim tCommand As SqlCommand = tConnectionSql.CreateCommand()
                            tCommand.Transaction = tTransaction

                            ' When not flipped the save is skipped and the flag stays True, so the
                            ' insert still runs.
                            If (bFlipped = True) Then
                                bVerifyRecordFeedback = SaveDailyRecord(tCommand, tDailyRecord)
                            End If

                            ' Each step runs only if every earlier one returned True; the first
                            ' False skips the rest and leads to the rollback below.
                            If bVerifyRecordFeedback = True Then bVerifyRecordFeedback = InsertDailyRecord(tCommand, tDailyRecord)
                            If bVerifyRecordFeedback = True Then bVerifyRecordFeedback = UpdateSpaceAvailable(tCommand, tDailyRecord)

                            If bVerifyRecordFeedback = True Then
                                Try
                                    tTransaction.Commit()
                                Catch ex As Exception
                                    ' A failed commit clears the flag and attempts a rollback, and
                                    ' errors from both are logged as critical.
                                    Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex.Message)
                                    Try
                                        bVerifyRecordFeedback = False
                                        tTransaction.Rollback()
                                    Catch ex2 As Exception
                                        Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex2.Message)
                                        gLogger.Close()
                                    End Try
                                    gLogger.Close()
                                End Try
                            Else
                                Try
                                    ' Undoes whatever steps succeeded before one returned False.
                                    tTransaction.Rollback()
                                Catch ex As Exception
                                    Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex.Message)
                                    gLogger.Close()
                                End Try
                            End If
                        Else
                            ' Clearing the flag skips the ODBC mirror, and the DBIsNothing reply
                            ' is kept because its status is no longer Success.
                            bVerifyRecordFeedback = False
                            LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.DBIsNothing, CCL_Properties.Resources.Database_is_empty)
                        End If
                    Finally
                        If Not tConnectionSql Is Nothing Then
                            tConnectionSql.Close()
                        End If
                    End Try

                    ' The ODBC mirror runs only after a successful commit.
                    If bVerifyRecordFeedback = True Then
                        Dim tConnectionOdbc As System.Data.Odbc.OdbcConnection
                        tConnectionOdbc = GetODBCConnection(OdbcConnectionType.Client)
                        Try
                            ' The test result is not checked, and the results of the ODBC calls
                            ' below do not feed into the reply, so the outcome depends only on the
                            ' SQL phase.
                            Dim bOdbcConnected As Boolean = TestConnection(tConnectionOdbc, "")
                            If bFlipped = True Then
                                InsertScanRecord(tConnectionOdbc, tDailyRecord)
                            End If
                            InsertTaggedScanRecord(tConnectionOdbc, tDailyRecord)
                            SaveDailyRecord(tConnectionOdbc, tDailyRecord)
                        Finally
                            If Not tConnectionOdbc Is Nothing Then
                                tConnectionOdbc.Close()
                            End If
                        End Try
                    End If

                ' Same sequence as above with the observation itself inserted as a fourth step of
                ' the transaction.
                Case TagObservationType.LotException, TagObservationType.SweepEntered, TagObservationType.Enter
                    Dim tConnectionSql As System.Data.SqlClient.SqlConnection
                    tConnectionSql = GetSQLConnection(CabineTRACKSQLInstance)
                    Try
                        If TestConnection(tConnectionSql, "") = True Then
                            Dim tTransaction As SqlTransaction = tConnectionSql.BeginTransaction("UpdateInsertDailyRecordTransactio")
                            Dim tCommand As SqlCommand = tConnectionSql.CreateCommand()
                            tCommand.Transaction = tTransaction

                            If (bFlipped = True) Then
                                bVerifyRecordFeedback = SaveDailyRecord(tCommand, tDailyRecord)
                            End If

                            If bVerifyRecordFeedback = True Then bVerifyRecordFeedback = InsertDailyRecord(tCommand, tDailyRecord)
                            If bVerifyRecordFeedback = True Then bVerifyRecordFeedback = UpdateSpaceAvailable(tCommand, tDailyRecord)
                            ' Runs last, so an observation row is only committed together with the
                            ' daily record and space update it belongs to.
                            If bVerifyRecordFeedback = True Then bVerifyRecordFeedback = InsertTagObservation(tCommand, tDailyRecord, TagObs)

                            If bVerifyRecordFeedback = True Then
                                Try
                                    tTransaction.Commit()
                                Catch ex As Exception
                                    Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex.Message)
                                    Try
                                        bVerifyRecordFeedback = False
                                        tTransaction.Rollback()
                                    Catch ex2 As Exception
                                        Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex2.Message)
                                        gLogger.Close()
                                    End Try
                                    gLogger.Close()
                                End Try
                            Else
                                Try
                                    tTransaction.Rollback()
                                Catch ex As Exception
                                    Log(RenleTro.Logger.LogLevel.Critical, "ERROR:{0}", ex.Message)
                                    gLogger.Close()
                                End Try
                            End If
                        Else
                            bVerifyRecordFeedback = False
                            LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.DBIsNothing, CCL_Properties.Resources.Database_is_empty)
                        End If
                    Finally
                        If Not tConnectionSql Is Nothing Then
                            tConnectionSql.Close()
                        End If
                    End Try

                    If bVerifyRecordFeedback = True Then
                        Dim tConnectionOdbc As System.Data.Odbc.OdbcConnection
                        tConnectionOdbc = GetODBCConnection(OdbcConnectionType.Client)
                        Try
                            Dim bOdbcConnected As Boolean = TestConnection(tConnectionOdbc, "")
                            If bFlipped = True Then
                                InsertScanRecord(tConnectionOdbc, tDailyRecord)
                            End If
                            InsertTaggedScanRecord(tConnectionOdbc, tDailyRecord)
                            SaveDailyRecord(tConnectionOdbc, tDailyRecord)
                            ' The observation is mirrored after the tagged scan record and the
                            ' daily record.
                            InsertTagObservationOdbc(tConnectionOdbc, tDailyRecord, TagObs)
                        Finally
                            If Not tConnectionOdbc Is Nothing Then
                                tConnectionOdbc.Close()
                            End If
                        End Try
                    End If
            End Select

            ' A type handled by neither Case leaves the flag True and therefore also gets the
            ' success reply without any writes.
            If bVerifyRecordFeedback = True Then
                LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(tStationMaster.AuthToken, tStationMaster.StationNumber)
            ElseIf LogTagObs_ReturnCode.StatusCode = CInt(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.Success) Then
                ' Reached when any SQL step, the commit or the rollback path cleared the flag; a
                ' connection that could not be opened keeps its own error reply.
                LogTagObs_ReturnCode = New RenleTro.CabineTRACK.Omega.AuthenticationReply(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.DltError, "Tag import unsuccessful.")
            End If
        End If
        mWatch.Stop()
        ' Stamped on every reply, success or error, after all connections are closed.
        LogTagObs_ReturnCode.CurrentTime = DateTime.UtcNow
        Return LogTagObs_ReturnCode
    End Function

#End Region

End Class
End Namespace
