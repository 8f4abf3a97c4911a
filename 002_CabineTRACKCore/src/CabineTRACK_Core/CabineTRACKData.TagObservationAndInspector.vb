' Handles tag observation inserts and inspector lookups for the data service. On Access servers,
' the ODBC insert writes one scan row per observation. When that insert fails or is skipped, it
' logs the failure and saves the daily record with an invalid-tag status. GetInspectorRecord opens
' a SQL Server connection, tests it and resolves the auth token to a StationMaster. It then raises
' ClientTransactionReceived and loads the inspector through TryFindInspector and ReadInspection.
' Each failure along that path becomes an error response, and the elapsed time is logged on every
' return.
Imports RenleTro.CabineTRACK.Omega
Imports RenleTro.CabineTRACK.Omega.CabineTRACKData
Imports CabineTRACKCoreLibrary
Imports System.Data.Odbc

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData
    Implements ICabineTRACKData


    ''' <summary>
    ''' Executes the scan accept command against the database(s) for the scan accept operation
    ''' </summary>
    Private Function InsertTagObservationOdbc(ByVal cn As Odbc.OdbcConnection, ByVal currDailyRecord As DailyRecord, ByVal CabineTRACKTagObservation As TagObservation) As Boolean
        ' Stays False unless the server is Access and the insert affects exactly one row.
        Dim success As Boolean = False
        Dim errormessage As String = ""   'errormessage is a record that will be logged at the end of logic according to message logging rules.

        ' Only Access is handled here, so for any other server type no command runs and the
        ' failure path below always executes.
        If (DB.GetServerType(cn) = Database.DatabaseServerType.ACCESS) Then
            Try
                Using cmd As OdbcCommand = cn.CreateCommand
                    cmd.CommandText = Me.GetInsertScanstatement(Database.DatabaseServerType.ACCESS)

                    ' ODBC binds parameters by position, not by name, so the order of these Add
                    ' calls must match the placeholders in the statement from
                    ' GetInsertScanstatement.
                    cmd.Parameters.Add(New OdbcParameter("Bar_Code", currDailyRecord.Bar_Code))
                    cmd.Parameters.Add(New OdbcParameter("Scan_Date", currDailyRecord.Scan_Date))
                    cmd.Parameters.Add(New OdbcParameter("ScanStation", currDailyRecord.Scan_Time))
                    cmd.Parameters.Add(New OdbcParameter("", CStr(CabineTRACKTagObservation.TagID)))
                    cmd.Parameters.Add(New OdbcParameter("StationNum", currDailyRecord.StationNum))
                    cmd.Parameters.Add(New OdbcParameter("ReadReasonCd", CabineTRACKTagObservation.ReasonCode))
                    cmd.Parameters.Add(New OdbcParameter("Bar_Code2", currDailyRecord.Bar_Code2))
                    cmd.Parameters.Add(New OdbcParameter("AllMemory", CabineTRACKTagObservation.SerializedTID))

                    ' Zero or several affected rows both count as failure, just like an exception.
                    success = cmd.ExecuteNonQuery() = 1
                End Using
            Catch ex As Exception
                ' This logs the exception only; the failure block below still logs the insert
                ' error and saves the daily record.
                Log(3170, CabineTRACKCoreLibrary.LogMessages(3174), ex)
            End Try
        End If
        If Not success Then
            If errormessage Is Nothing Then
                errormessage = String.Format(CabineTRACKCoreLibrary.LogMessages(3182), currDailyRecord.Bar_Code,
                                   currDailyRecord.Scan_Date.ToString(),
                                   currDailyRecord.Scan_Time,
                                   CabineTRACKTagObservation.TagID, currDailyRecord.StationNum.ToString(),
                                   CabineTRACKTagObservation.ReasonCode.ToString(),
                                   "",
                                   "",
                                   currDailyRecord.Bar_Code2,
                                   currDailyRecord.tag_id)
            End If
            ' Logged under the DB insert error code whether the cause was an exception, a wrong
            ' row count or an unsupported server type.
            Log(LogMessageCodes.DBINSERTERROR, errormessage, vbNullString)
            ' Keeps the scan on record with status InvalidTagOnDBInsert, so a failed insert is not
            ' silently lost.
            SaveDailyRecord(currDailyRecord, ScanStatus.InvalidTagOnDBInsert)
        End If
        Return success


    End Function

    ''' <summary>
    ''' Records an invalid tag observation in the SQL Server database.
    ''' </summary>
    Private Function InsertTagObservationSql(ByVal cn As SqlClient.SqlConnection, ByVal CabineTRACKTagObservation As TagObservation, ByVal reason As InvalidTagReason) As Boolean
        Dim success As Boolean = False
        Try
            Using cmd As SqlClient.SqlCommand = cn.CreateCommand
                cmd.CommandText = ""
                cmd.Parameters.AddWithValue("", CabineTRACKTagObservation.Timestamp)
                cmd.Parameters.AddWithValue("", CStr(CabineTRACKTagObservation.ReaderID))
                cmd.Parameters.Add(New SqlClient.SqlParameter("", CabineTRACKTagObservation.SerializedTID))
                cmd.Parameters.AddWithValue("", CabineTRACKTagObservation.StationNumber)
                cmd.Parameters.AddWithValue("", reason)
                ' As in the ODBC path, success means exactly one affected row.
                success = cmd.ExecuteNonQuery() = 1
            End Using
        Catch ex As Exception
            success = False
            ' Only the exception message is logged and the caller just sees False.
            Log(RenleTro.Logger.LogLevel.Error, "", ex.Message)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Loads an entire Inspector Record tree
    ''' </summary>
    Private Function TryFindInspector(cn As SqlClient.SqlConnection, ByVal InspectorCode As String, ByRef inspector As InspectdrRecord) As Boolean
        Dim bOK As Boolean = False
        ' Cleared first so a failed read never leaves a record from an earlier call;
        ' ReadInspection fills it through ByRef.
        inspector = Nothing

        ' The select statement text comes from SCPMESSAGES(27), and the result of ReadInspection
        ' is passed straight back.
        bOK = ReadInspection(cn, CabineTRACKCoreLibrary.SCPMESSAGES(27), InspectorCode, inspector)

        Return bOK
    End Function


    ''' <summary>
    ''' Selects the relevant inspector record from the database(s).
    ''' </summary>
    ''' <param name="InspectorCode">The employee number of the inspector being requested.</param>
    ''' <param name="InspectorRecord">An inbound InspectdrRecord class which will be filled with the contents of the DB row for the inspector</param>
    Private Function TryFindInspectorOdbc(ByVal InspectorCode As String, ByRef InspectorRecord As InspectdrRecord) As Boolean
        Dim bOK As Boolean = False
        InspectorRecord = Nothing

        ' The Using block closes the ODBC connection as soon as the read finishes.
        Using cn As OdbcConnection = DB.GetODBCConnection(Config.ConnectStringODBC)
            ' Gives the connection 30 seconds to open before it fails.
            cn.ConnectionTimeout = 30
            bOK = ReadInspection(cn, DB.GetInspectorByInspectorCodeSelectStatement(Database.DatabaseServerType.ACCESS), InspectorCode, InspectorRecord)
        End Using

        Return bOK
    End Function


    ''' <summary>
    ''' Selects the relavent inspector record from the database(s).
    ''' </summary>
    ''' <param name="InspectorCode">The employee number of the inspector being requested.</param>
    Public Function GetInspectorRecord(ByVal AuthToken As String, ByVal InspectorCode As String) As InspectdrRecord Implements ICabineTRACKData.GetInspectorRecord
        ' Times the whole request; the time is logged once at the end, whichever branch produced
        ' rVal.
        Dim sw As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew
        Dim sAuthUser As String = GetClientIpAddress()
        Dim CabineTRACKuser As StationMaster = Nothing
        ' Starts as an empty record so the StationMaster error branch can copy ErrCode and ErrMsg
        ' onto it.
        Dim rVal As InspectdrRecord = New InspectdrRecord

        Using cn As SqlClient.SqlConnection = DB.GetSQLServerCnn(Config.ConnectStringSQLServer)
            ' A failed connection test is reported as INVALIDAUTHUSER, and no token lookup
            ' happens.
            If TestConnection(cn, "") Then
                ' An unknown token yields Nothing, which maps to INVALIDAUTHTOKEN.
                CabineTRACKuser = FindStationMaster(cn, AuthToken)
                If CabineTRACKuser Is Nothing Then
                    rVal = CreateCabineTRACKDataResponse(ErrorCode.INVALIDAUTHTOKEN, LogMessages(806))
                ElseIf CabineTRACKuser.HasError Then
                    rVal.ErrCode = CabineTRACKuser.ErrCode
                    rVal.ErrMsg = CabineTRACKuser.ErrMsg
                Else
                    ' The transaction event is raised only after the token is validated and before
                    ' the inspector is read.
                    RaiseEvent ClientTransactionReceived(CabineTRACKuser, LogMessages(70))
                    ' TryFindInspector sets rVal to Nothing before reading, so on False it is
                    ' replaced with an INSPECTORCODENOTFOUND response.
                    If TryFindInspector(cn, InspectorCode, rVal) Then
                    Else
                        rVal = CreateCabineTRACKDataResponse(ErrorCode.INSPECTORCODENOTFOUND, SCPMESSAGES(29))
                    End If

                    ' Covers a lookup that reports True but leaves no record, returning
                    ' CODENOTFOUND instead of Nothing.
                    If rVal Is Nothing Then
                        rVal = CreateCabineTRACKDataResponse(ErrorCode.CODENOTFOUND, LogMessages(95))
                    End If
                End If
            Else
                rVal = CreateCabineTRACKDataResponse(ErrorCode.INVALIDAUTHUSER, LogMessages(3307))
            End If
        End Using

        LogTimedMessage(sw)
        Return rVal
    End Function
End Class
End Namespace
