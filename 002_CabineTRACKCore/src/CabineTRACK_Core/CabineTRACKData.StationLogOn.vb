' Handles station session requests: logging a station on to a numbered station, logging it off,
' disconnecting it, and returning the rework reason code table. Each public method opens its own
' SQL Server connection, checks it with TestConnection, and resolves the caller's StationMaster
' from the auth token. It goes on only when that lookup returns a record that has not failed.
' Replies start as an error and are replaced along the way, and the shared events tell listeners
' about station number, connection and transaction changes. Station lookups go through ReadStation
' from either a SqlConnection or an OdbcConnection.
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports CabineTRACKCoreLibrary

Namespace CabineTRACK_Core
Partial Public Class CabineTRACKData : Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData

    ''' <summary>
    ''' Shared, so handlers attach to the class rather than to one instance, and a raise from any
    ''' instance reaches every subscriber; StationDisconnect raises it with False.
    ''' </summary>
    Public Shared Event ClientConnectionChange As ClientConnectionChangeDelegate

    ''' <summary>
    ''' Runs the caller's SQL with a single inspector code parameter and maps at most one row into
    ''' an InspectdrRecord. No Open is called here, so the caller must pass a connection that is
    ''' already open, as ExecuteReader requires.
    ''' </summary>
    Private Function ReadInspection(ByVal Connection As IDbConnection, ByVal ShopUserSQL As String, ByVal InspectorCode As String, ByRef Record As RenleTro.CabineTRACK.Omega.InspectdrRecord) As Boolean
        Record = Nothing
        Dim result As Boolean = False
        Try
            Using command As IDbCommand = Connection.CreateCommand()
                command.CommandText = ShopUserSQL
                If (TypeOf Connection Is SqlConnection) Then
                    ' Both providers get the same parameter name, value and size 255; only the
                    ' factory that builds the parameter differs by connection type.
                    command.Parameters.Add(DataHandle.CreateSqlParameter(s_InspectorCodeParameter, InspectorCode, 255, True))
                ElseIf (TypeOf Connection Is OdbcConnection) Then
                    command.Parameters.Add(CreateParameter(s_InspectorCodeParameter, InspectorCode, 255, True))
                End If
                Using datareader As IDataReader = command.ExecuteReader()
                    ' True means the query ran, not that a row was found. With no matching row
                    ' this returns True and Record stays Nothing, so callers must check both.
                    result = True
                    ' Only the first row is read; any further rows from the query are ignored.
                    If (datareader.Read()) Then
                        Record = New RenleTro.CabineTRACK.Omega.InspectdrRecord
                        With Record
                            ' The column names are fixed here, so the supplied SQL must return
                            ' valid_insp_code, valid_shop_user and valid_stn, or the lookup throws
                            ' and the catch below takes over.
                            .insp_code = RenleTro.NTypeManipulation.ToStringOrEmpty(datareader("valid_insp_code"), "", False)
                            .shop_user = RenleTro.NTypeManipulation.ToStringOrEmpty(datareader("valid_shop_user"), "", False)
                            .valid_stn = RenleTro.NTypeManipulation.ToStringOrEmpty(datareader("valid_stn"), "", False)
                        End With
                    End If
                End Using
            End Using
        Catch Error_ As Exception
            ' On failure Record is not Nothing but an error-carrying record, so the Boolean result
            ' is what tells a failure apart from a found row.
            Record = RenleTro.CabineTRACK.Omega.InspectdrRecord.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseData, RenleTro.NError.UNABLE_TO_PERFORM_TRANSACTION)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Resolves the token, then loads the requested station. Only when that load succeeds does it
    ''' stamp the number onto the StationMaster and verify the serial. If the token yields no record
    ''' at all, the initial unreported error is returned. Example: token valid, station 12 found,
    ''' serial check fails gives station 12's data carrying ex_DatabaseTransaction and
    ''' M_CANNOT_LOG_ON_STATION, and ClientStationNumberChange still fires with StationNumber 12.
    ''' </summary>
    Public Function StationLogOn(ByVal AuthToken As String, ByVal StationNumber As Integer) As RenleTro.CabineTRACK.Omega.Station Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.StationLogOn
        Dim ServiceTime As Stopwatch = Stopwatch.StartNew()
        Dim ClientAddress As String = GetClientIpAddress()
        Dim ReturnValue As RenleTro.CabineTRACK.Omega.Station = RenleTro.CabineTRACK.Omega.Station.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_Unreported, RenleTro.CabineTRACK.Omega.CabineTRACKData.M_ModuleName)
        Dim Record As StationMaster = Nothing
        ' Each request builds its own connection from the configured string, and Using disposes it
        ' on every exit path, so no connection is shared between calls.
        Using DBConn As SqlConnection = New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
            If (TestConnection(DBConn, "")) Then
                Record = FindStationMaster(DBConn, AuthToken)
                If (Not Record Is Nothing) Then
                    If (Record.Failed) Then
                        ReturnValue = RenleTro.CabineTRACK.Omega.Station.Create(Record.ErrCode, Record.ErrMsg)
                    Else
                        ' FindStation returns an error Station rather than Nothing when
                        ' TryFindStation reports False, which lets the Failed check below run
                        ' without a null test.
                        ReturnValue = FindStation(DBConn, StationNumber)
                        If (Not ReturnValue.Failed) Then
                            ' Set before VerifyStationSerial so that the verification and the
                            ' event both see the requested number rather than the one stored with
                            ' the token.
                            Record.StationNumber = StationNumber
                            If (Not VerifyStationSerial(DBConn, Record)) Then
                                ReturnValue.ErrCode = RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseTransaction
                                ReturnValue.ErrMsg = M_CANNOT_LOG_ON_STATION
                            End If
                            RaiseEvent ClientStationNumberChange(Record)
                        End If
                    End If
                End If
            Else
                ReturnValue = RenleTro.CabineTRACK.Omega.Station.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseConnection, s_StringEmpty)
            End If
        End Using
        ServiceTime.Stop()
        ' Stamped on every path, errors included, with the server's local time after the
        ' connection has been disposed.
        ReturnValue.CurrentTime = Date.Now
        Return ReturnValue
    End Function


    ''' <summary>
    ''' Gates the log-off on IsSerialNumberRegistered. The event fires whether that check passes or
    ''' not; on failure the record keeps its previous station number.
    ''' </summary>
    Public Function StationLogOff(ByVal AuthToken As String) As RenleTro.CabineTRACK.Omega.AuthenticationReply Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.StationLogOff
        Dim ServiceTime As Stopwatch = Stopwatch.StartNew()
        Dim ClientAddress As String = GetClientIpAddress()
        Dim ReturnValue As RenleTro.CabineTRACK.Omega.AuthenticationReply = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_Unreported, RenleTro.CabineTRACK.Omega.CabineTRACKData.M_ModuleName)
        Dim Record As StationMaster = Nothing
        Using DBConn As SqlConnection = New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
            If (TestConnection(DBConn, "")) Then
                Record = FindStationMaster(DBConn, AuthToken)
                If (Not Record Is Nothing) Then
                    If (Record.Failed) Then
                        ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(Record.ErrCode, Record.ErrMsg)
                    Else
                        If (IsSerialNumberRegistered(DBConn, Record)) Then
                            ' The log-off cleared the stored number; the reply and the event carry it.
                            Record.StationNumber = 0
                            ' Success reply carries the caller's token and the station number now
                            ' 0.
                            ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(Record.AuthToken, Record.StationNumber)
                        Else
                            ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseTransaction, M_CANNOT_COMMUNICATE_WITH_STATION)
                        End If
                        RaiseEvent ClientStationNumberChange(Record)
                    End If
                End If
            Else
                ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseConnection, s_StringEmpty)
            End If
        End Using
        ServiceTime.Stop()
        ReturnValue.CurrentTime = Date.Now
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Clears the station's auth token through ResetStationAuthToken. A null StationMaster leaves
    ''' the initial unreported error, and a failed lookup returns that record's own error.
    ''' </summary>
    Public Function StationDisconnect(ByVal AuthToken As String) As RenleTro.CabineTRACK.Omega.AuthenticationReply Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.StationDisconnect
        Dim ServiceTime As Stopwatch = Stopwatch.StartNew()
        Dim ClientAddress As String = GetClientIpAddress()
        Dim ReturnValue As RenleTro.CabineTRACK.Omega.AuthenticationReply = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_Unreported, RenleTro.CabineTRACK.Omega.CabineTRACKData.M_ModuleName)
        Dim Record As StationMaster = Nothing
        Using DBConn As SqlConnection = New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
            If (TestConnection(DBConn, "")) Then
                Record = FindStationMaster(DBConn, AuthToken)
                If (Record Is Nothing) Then

                Else
                    If (Record.Failed) Then
                        ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(Record.ErrCode, Record.ErrMsg)
                    Else
                        If (ResetStationAuthToken(DBConn, Record)) Then
                            ' Success reply has an empty token string but keeps the record's
                            ' station number.
                            ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create("", Record.StationNumber)
                        Else
                            ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseTransaction, M_CANNOT_COMMUNICATE_WITH_STATION)
                        End If
                        ' Raised with False (offline) even when the token reset failed, after either reply
                        ' has been built.
                        RaiseEvent ClientConnectionChange(Record, False)
                    End If
                End If
            Else
                ReturnValue = RenleTro.CabineTRACK.Omega.AuthenticationReply.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseConnection, s_StringEmpty)
            End If
        End Using
        ServiceTime.Stop()
        ReturnValue.CurrentTime = Date.Now
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Unlike the other handlers this starts from ex_DatabaseCommand and never sets CurrentTime.
    ''' ClientTransactionReceived is raised before the query runs, so listeners see the request even
    ''' if reading the table fails.
    ''' </summary>
    Public Function GetWhyReasonCodeTable(ByVal AuthToken As String) As RenleTro.CabineTRACK.Omega.WhyReworkResult Implements RenleTro.CabineTRACK.Omega.ICabineTRACKData.GetWhyReasonCodeTable
        Dim ServiceTime As Stopwatch = Stopwatch.StartNew()
        Dim ReturnValue As RenleTro.CabineTRACK.Omega.WhyReworkResult = RenleTro.CabineTRACK.Omega.WhyReworkResult.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseCommand, M_WHY_REASON_TABLE)
        Dim ClientAddress As String = GetClientIpAddress()
        Dim Record As StationMaster = Nothing
        Using DBConn As SqlConnection = New SqlConnection(Holders.ConnectionStrings.BuildSqlConnectionString())
            If (TestConnection(DBConn, "")) Then
                Record = FindStationMaster(DBConn, AuthToken)
                If (Record Is Nothing) Then

                Else
                    If (Record.Failed) Then
                        ReturnValue = RenleTro.CabineTRACK.Omega.WhyReworkResult.Create(Record.ErrCode, Record.ErrMsg)
                    Else
                        RaiseEvent ClientTransactionReceived(Record, M_WHY_REASON_TABLE)
                        ' Rows are gathered into a local list and only attached once reading ends,
                        ' so an exception mid-read returns an error with no partial records.
                        Dim DBWhyList As List(Of RenleTro.CabineTRACK.Omega.WhyReworkRecord) = New List(Of RenleTro.CabineTRACK.Omega.WhyReworkRecord)
                        Try
                            Using command As SqlCommand = DBConn.CreateCommand()
                                command.CommandText = S_READ_WHY_LIST
                                Using datareader As SqlDataReader = command.ExecuteReader
                                    While (datareader.Read)
                                        Dim RECORDY As RenleTro.CabineTRACK.Omega.WhyReworkRecord = New RenleTro.CabineTRACK.Omega.WhyReworkRecord
                                        With RECORDY
                                            ' Only the reason code is forced to upper case; the
                                            ' description is kept as stored.
                                            .Why = RenleTro.NTypeManipulation.ToStringOrEmpty(datareader(S_READ_WHY_LIST_WHY), VbStrConv.Uppercase)
                                            .Description = RenleTro.NTypeManipulation.ToStringOrEmpty(datareader(S_READ_WHY_LIST_DESCRIPTION))
                                        End With
                                        DBWhyList.Add(RECORDY)
                                    End While
                                End Using
                            End Using
                            ReturnValue = RenleTro.CabineTRACK.Omega.WhyReworkResult.Create()
                            ReturnValue.Records = DBWhyList.ToArray
                        Catch Error_ As Exception
                            ' The exception's own message becomes the reply text, unlike
                            ' ReadInspection, which substitutes a fixed message.
                            ReturnValue = RenleTro.CabineTRACK.Omega.WhyReworkResult.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseData, Error_.Message)
                        End Try
                    End If
                End If
            Else
                ReturnValue = RenleTro.CabineTRACK.Omega.WhyReworkResult.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseConnection, s_StringEmpty)
            End If
        End Using
        ServiceTime.Stop()
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Converts TryFindStation's Boolean into a Station. On False it becomes a data error; on True
    ''' it is whatever ReadStation filled in.
    ''' </summary>
    Private Function FindStation(ByVal Connection As SqlConnection, ByVal StationNumber As Integer) As RenleTro.CabineTRACK.Omega.Station
        Dim ReturnValue As RenleTro.CabineTRACK.Omega.Station = Nothing
        If TryFindStation(Connection, StationNumber, ReturnValue) Then

        Else
            ReturnValue = RenleTro.CabineTRACK.Omega.Station.Create(RenleTro.CabineTRACK.Omega.CabineTRACKData.ErrorCode.ex_DatabaseData, RenleTro.NError.UNABLE_TO_PERFORM_TRANSACTION)
        End If
        Return ReturnValue
    End Function

    Private Function TryFindStation(ByVal Connection As SqlConnection, ByVal StationNumber As Integer, ByRef ReturnData As RenleTro.CabineTRACK.Omega.Station) As Boolean
        Dim ReturnValue As Boolean = False
        ReturnData = Nothing
        ' Shares DBQUERY_READ_STATION_TEXT and ReadStation with the ODBC variant, so both paths
        ' return the same Station shape.
        ReturnValue = ReadStation(Connection, DBQUERY_READ_STATION_TEXT, StationNumber, ReturnData)
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Ignores any caller connection and builds its own ODBC connection from the ODBC connection
    ''' string, disposed on return. It does not call Open itself.
    ''' </summary>
    Private Function TryFindStationOdbc(ByVal StationNumber As Integer, ByRef ReturnData As RenleTro.CabineTRACK.Omega.Station) As Boolean
        Dim ReturnValue As Boolean = False
        ReturnData = Nothing
        Using Connection As OdbcConnection = New OdbcConnection(Holders.ConnectionStrings.BuildOdbcConnectionString())
            ' Gives the ODBC connection 30 seconds to connect before the attempt fails.
            Connection.ConnectionTimeout = 30
            ReturnValue = ReadStation(Connection, DBQUERY_READ_STATION_TEXT, StationNumber, ReturnData)
        End Using
        Return ReturnValue
    End Function

End Class
End Namespace
